using System.Collections.Concurrent;
using CryptoComVendor.Protocol.V2;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace CryptoComVendor.Tests;

/// <summary>
/// The live derivatives market: the part's derivatives vendor (DerivativeMarketDataClient) in the composite; the book
/// (bid 99, ask 101) and a trade at 101 are made by an account of the replacement exchange.
/// </summary>
public class CryptoComDerivativesTests : IDisposable
{
    private readonly CryptoComServer.CryptoComServer server = new();
    private readonly ConcurrentQueue<Message> messages = new();
    private readonly List<Vendor> vendors = new();

    public void Dispose()
    {
        vendors.ForEach(v => v.Disconnect());
        server.Dispose();
    }

    private ClientSettings Settings => new ClientSettings { RestUrl = server.Url, MarketWebsocketUrl = server.WsUrl };

    private TradingCompositeVendor trading;

    private void Order(Side side, double price, double quantity) => trading.PlaceOrder(new PlaceOrderRequestParameters
        { SymbolId = "BTC_USDT", Side = side, OrderTypeId = a.o.낗(), TimeInForce = TimeInForce.GTC, Price = price, Quantity = quantity });

    private CompositeVendor Connect()
    {
        trading = new TradingCompositeVendor(new DerivativeTradingClient(new DerivativePrivateApi("key1", "secret1", Settings)));
        vendors.Add(trading);
        trading.Connect(new ConnectRequestParameters());
        Order(Side.Sell, 101, 1);
        Order(Side.Buy, 99, 0.5);
        Order(Side.Buy, 101, 0.25);

        // WebSocket4Net now and then never opens a loopback socket; the connection is then made once more.
        for (int attempt = 0; ; attempt++)
        {
            var live = new CompositeVendor(new DerivativeMarketDataClient(new DerivativePublicApi(Settings)));
            vendors.Add(live);
            live.NewMessage += (_, e) => messages.Enqueue(e.Message);
            var result = live.Connect(new ConnectRequestParameters());
            if (attempt > 0 || result.Message != global::CryptoComVendor.API.Connection.Constants.CannotConnectMessage)
            {
                Assert.Equal(ConnectionState.Connected, result.State);
                return live;
            }
            live.Disconnect();
            vendors.Remove(live);
        }
    }

    private T Wait<T>(Func<T, bool> match) where T : Message
    {
        for (int i = 0; i < 600; i++, Thread.Sleep(100))
            if (messages.OfType<T>().FirstOrDefault(match) is T found)
                return found;
        throw new TimeoutException(typeof(T).Name);
    }

    private static void Subscribe(Vendor vendor, string symbolId, SubscribeQuoteType type) =>
        vendor.SubscribeSymbol(new SubscribeQuotesParameters { SymbolId = symbolId, SubscribeType = type });

    // The perpetual's mark price (mark channel) reaches the core as Mark.
    [Fact]
    public void PerpetualStreamsItsMarkPrice()
    {
        var vendor = Connect();

        Subscribe(vendor, "BTC_USDT", SubscribeQuoteType.Mark);

        Assert.Equal(100, Wait<Mark>(m => m.SymbolId == "BTC_USDT").Price);
    }

    // Each perpetual has an index twin whose last price is the index price (index channel).
    [Fact]
    public void IndexSymbolStreamsTheIndexPriceAsLast()
    {
        var vendor = Connect();
        var symbols = vendor.GetSymbols(CancellationToken.None);
        var index = Assert.Single(symbols, s => s.SymbolType == SymbolType.Indexes);
        Assert.Equal((SymbolType.Swap, SymbolType.Futures), (symbols.Single(s => s.Id == "BTC_USDT").SymbolType, symbols.Single(s => s.Id == "ETH_USDT").SymbolType));

        Subscribe(vendor, index.Id, SubscribeQuoteType.Last);

        Assert.Equal(101, Wait<Last>(l => l.SymbolId == index.Id).Price);
    }

    // A perpetual's funding rate (funding channel, with its first subscription) updates the symbol's funding info.
    [Fact]
    public void FundingRateUpdatesTheSymbol()
    {
        var vendor = Connect();

        Subscribe(vendor, "BTC_USDT", SubscribeQuoteType.Quote);

        var symbol = Wait<MessageSymbol>(s => s.Id == "BTC_USDT");
        Assert.Equal((100 - 101) / 101.0, (double)symbol.SymbolAdditionalInfo.Single(i => i.Id == VendorStrings.FundingRateId()).Value, 9);
    }

    // The ticker gives the day bar, its change worked out from the day's change fraction (opened at 101, last 99).
    [Fact]
    public void TickerGivesTheDayBarWithItsChange()
    {
        var vendor = Connect();
        Subscribe(vendor, "BTC_USDT", SubscribeQuoteType.Quote);

        Order(Side.Sell, 99, 0.5);

        var dayBar = Wait<DayBar>(d => d.SymbolId == "BTC_USDT" && d.Last == 99);
        Assert.Equal((0.75, Math.Round(-2 / 101.0 * 100, 9), Math.Round(-2 / 101.0 * 99, 9)), (dayBar.Volume, Math.Round(dayBar.ChangePercentage, 9), Math.Round(dayBar.Change, 9)));
    }
}
