using BellaVioServer;
using TradingPlatform.BusinessLayer;

namespace BellaVio.Tests;

/// <summary>
/// The trading side through the core (Core.Instance.Connections → connection → Connect), against its own back-end.
/// Order type ids are the vendor's hidden strings (markers): "{넑}" limit, "{냟}" market.
/// </summary>
[Collection(BackEndCollection.Name)]
public sealed class TradingTests : IAsyncLifetime
{
    private const string Key = "trader-7", Password = "pw-7", Symbol = "CME:ESH7", Limit = "{넑}", Market = "{냟}";
    private readonly BackEnd server = new(Key, Password);
    private Connection connection;

    public Task InitializeAsync()
    {
        server.Definitions[Symbol] = new Definition { Exchange = "CME", BaseSymbol = "ESH7", Group = "ES", Description = "E-mini S&P 500 Future", MaturityMonth = "March", MaturityYear = "2027", Expiration = new DateTime(2027, 3, 19) };
        server.Quotes[Symbol] = new Newtonsoft.Json.Linq.JObject { ["EXCH_SYM"] = Symbol, ["BID"] = 5000.25, ["ASK"] = 5000.5 };
        TradingSetup.Serve(server, Key);
        Core.Instance.Initialize();
        connection = BehindGuardBellaVio.CreateConnection(Key, Password, server.Port);
        var connected = connection.Connect();
        Assert.True(connected.Success, connected.Message);
        return Task.CompletedTask;
    }

    public async Task DisposeAsync()
    {
        connection.Disconnect();
        await server.DisposeAsync();
    }

    [Fact]
    public void Connect_ListsTheLoginsAccountWithItsBalance()
    {
        var account = Assert.Single(connection.BusinessObjects.Accounts);
        Assert.Equal((Key, Key + "{내}USD", TradingSetup.Cash), (account.Id, account.Name, account.Balance));
    }

    [Fact]
    public void LimitOrder_PlacedAndCancelledThroughTheCore()
    {
        var placed = Place(Side.Buy, Limit, 2, 4990.25);
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        var kept = Assert.Single(server.Orders.Values);
        Assert.Equal(("1", "2", 4990.25, 2d, "0"), (kept.Side, kept.OrderType, kept.Price, kept.Quantity, kept.Status));
        var order = WaitFor(() => Core.Instance.GetOrderById(kept.OrderId, connection.Id));
        Assert.Equal((4990.25, 2d, Side.Buy, Limit), (order.Price, order.TotalQuantity, order.Side, order.OrderTypeId));

        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });

        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        Assert.Equal("4", kept.Status);
        WaitFor(() => Core.Instance.GetOrderById(kept.OrderId, connection.Id) == null ? "gone" : null);
    }

    [Fact]
    public void MarketOrder_FillsAtTheAsk_TradePositionAndBalanceReported()
    {
        Assert.Equal(TradingOperationResultStatus.Success, Place(Side.Buy, Market, 2).Status);

        var trade = WaitFor(() => connection.BusinessObjects.Trades.SingleOrDefault());
        Assert.Equal((5000.5, 2d, Side.Buy, Symbol), (trade.Price, trade.Quantity, trade.Side, trade.Symbol.Id));
        var position = WaitFor(() => connection.BusinessObjects.Positions.SingleOrDefault());
        Assert.Equal((5000.5, 2d, Side.Buy), (position.OpenPrice, position.Quantity, position.Side));
        WaitFor(() => connection.BusinessObjects.Accounts[0].Balance == TradingSetup.Cash - 5 ? "charged" : null);
        Assert.DoesNotContain(Core.Instance.Orders, o => o.ConnectionId == connection.Id);
    }

    [Fact]
    public void PositionOpenedInTheAfternoon_CarriesItsOpenTime()
    {
        var opened = new DateTime(2025, 3, 3, 15, 30, 0, DateTimeKind.Utc);
        server.LotOpenTime = () => opened;
        Place(Side.Buy, Market, 1);

        Assert.Equal(opened, WaitFor(() => connection.BusinessObjects.Positions.SingleOrDefault()).OpenTime);
    }

    [Fact]
    public void LimitOrderCrossingTheQuote_FillsAtOnce()
    {
        Assert.Equal(TradingOperationResultStatus.Success, Place(Side.Sell, Limit, 1, 5000).Status);

        var trade = WaitFor(() => connection.BusinessObjects.Trades.SingleOrDefault());
        Assert.Equal((5000.25, 1d, Side.Sell), (trade.Price, trade.Quantity, trade.Side));
        Assert.Equal("2", Assert.Single(server.Orders.Values).Status);
    }

    [Fact]
    public void ClosingFill_BooksItsRealisedPnLIntoTheBalance()
    {
        Place(Side.Buy, Market, 2);
        WaitFor(() => connection.BusinessObjects.Positions.SingleOrDefault());
        Place(Side.Sell, Market, 2);

        // bought at the ask, sold at the bid: 2 x one tick of 12.5 lost, and 4 x 2.5 commission
        WaitFor(() => connection.BusinessObjects.Accounts[0].Balance == TradingSetup.Cash - 25 - 10 ? "booked" : null);
    }

    [Fact]
    public async Task CancelOfAnOrderFilledMeanwhile_IsRefusedWithTheBackEndsReason()
    {
        Place(Side.Sell, Limit, 1, 5010);
        var kept = Assert.Single(server.Orders.Values);
        var order = WaitFor(() => Core.Instance.GetOrderById(kept.OrderId, connection.Id));
        await server.Fill(kept.OrderId, 5010);

        var refused = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });

        Assert.Equal(TradingOperationResultStatus.Failure, refused.Status);
        Assert.Contains($"order {kept.OrderId} is already done", refused.Message);
        var position = WaitFor(() => connection.BusinessObjects.Positions.SingleOrDefault());
        Assert.Equal((Side.Sell, 1d), (position.Side, position.Quantity));
    }

    private TradingOperationResult Place(Side side, string orderType, double quantity, double price = double.NaN) => Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
    {
        Symbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = Symbol }, connection.Id) ?? connection.BusinessObjects.GetSymbol(Symbol),
        Account = connection.BusinessObjects.Accounts[0], Side = side, OrderTypeId = orderType, Quantity = quantity, Price = price, TimeInForce = TimeInForce.Day
    });

    private static T WaitFor<T>(Func<T> value) where T : class
    {
        T result = null;
        Assert.True(SpinWait.SpinUntil(() => (result = value()) != null, TimeSpan.FromSeconds(60)), "timed out");
        return result;
    }
}
