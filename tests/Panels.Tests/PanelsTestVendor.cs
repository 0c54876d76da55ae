using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Panels.Tests;

/// <summary>The tests' broker: one account, the symbols and quotes the tests push, market orders kept and filled at once.</summary>
public class PanelsTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels test vendor";
    public const string ACCOUNT_ID = "PANELS-ACCOUNT";

    public readonly List<PlaceOrderRequestParameters> Placed = new();
    private int lastId;

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => new List<MessageAccount> { new() { AccountId = ACCOUNT_ID, AccountName = ACCOUNT_ID, Balance = 100000 } };

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        => new List<OrderType> { new MarketOrderType(TimeInForce.Day, TimeInForce.GTC) };

    /// <summary>The feed's headlines (the news panel's tests); a subscription's id, once subscribed.</summary>
    public readonly List<MessageNewsHeadline> News = new();
    public string NewsSubscribeId;

    public override IEnumerable<MessageNewsHeadline> GetNews(GetNewsRequestParameters parameters)
    {
        lock (this.News)
            return this.News.Where(n => n.CreationDate >= parameters.From && n.CreationDate <= parameters.To).ToList();
    }

    public override string GetNewsArticleContent(GetNewsArticleContentRequestParameters parameters)
        => $"<p>{parameters.ArticleId} <a href=\"http://127.0.0.1/{parameters.ArticleId}\">source</a></p>";

    public override void SubscribeNewsUpdates(SubscribeNewsRequestParameters parameters) => this.NewsSubscribeId = parameters.SubscribeId;

    public void PushNews(MessageNewsHeadline headline) => this.PushMessage(headline);

    public void AddSymbol(string id, double bid, double ask)
    {
        this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.0001, LotSize = 100000, LotStep = 0.01, MinLot = 0.01, MaxLot = 100, HistoryType = HistoryType.BidAsk });
        this.PushMessage(new Quote(id, bid, 1, ask, 1, DateTime.UtcNow));
    }

    public void PushBook(string id, (double price, double size)[] bids, (double price, double size)[] asks)
    {
        var dom = new DOMQuote(id, DateTime.UtcNow);
        dom.Bids.AddRange(bids.Select((b, i) => new Level2Quote(QuotePriceType.Bid, id, "b" + i, b.price, b.size, DateTime.UtcNow)));
        dom.Asks.AddRange(asks.Select((a, i) => new Level2Quote(QuotePriceType.Ask, id, "a" + i, a.price, a.size, DateTime.UtcNow)));
        this.PushMessage(dom);
    }

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        lock (this.Placed)
            this.Placed.Add(parameters);
        string id = "P" + Interlocked.Increment(ref this.lastId);
        this.PushMessage(new MessageOpenOrder(parameters.SymbolId)
        {
            OrderId = id, AccountId = parameters.AccountId, OrderTypeId = parameters.OrderTypeId, Side = parameters.Side,
            TotalQuantity = parameters.Quantity, TimeInForce = parameters.TimeInForce, Status = OrderStatus.Opened, LastUpdateTime = DateTime.UtcNow
        });
        return TradingOperationResult.CreateSuccess(parameters.RequestId, id);
    }
}

/// <summary>One connection of the test vendor for the whole run (the core is a singleton).</summary>
public static class TestMarket
{
    private static readonly Lazy<Connection> connection = new(() =>
    {
        Core.Instance.Initialize();
        var info = new ConnectionInfo { Name = "Panels tests", VendorName = PanelsTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var result = Core.Instance.Connections.CreateConnection(info);
        result.Connect();
        Assert.True(result.Connected);
        return result;
    });

    public static Connection Connection => connection.Value;

    public static PanelsTestVendor Vendor => (PanelsTestVendor)Connection.Vendor;

    public static Symbol AddSymbol(string prefix, double bid, double ask)
    {
        string id = prefix + Guid.NewGuid().ToString("N")[..8];
        Vendor.AddSymbol(id, bid, ask);
        return Connection.BusinessObjects.GetSymbol(id) ?? throw new InvalidOperationException("symbol " + id + " not created");
    }
}
