using System.Collections.Concurrent;
using CryptoComVendor.Protocol.V2;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace CryptoComVendor.Tests;

public class CryptoComStreamTests : IDisposable
{
    private readonly CryptoComServer.CryptoComServer server = new();
    private readonly ConcurrentQueue<Message> messages = new();

    private ClientSettings Settings => new ClientSettings { RestUrl = server.Url, MarketWebsocketUrl = server.WsUrl };

    public void Dispose() => server.Dispose();

    private T Wait<T>(Func<T, bool> match) where T : Message
    {
        for (int i = 0; i < 600; i++, Thread.Sleep(100))
            if (messages.OfType<T>().FirstOrDefault(match) is T found)
                return found;
        throw new TimeoutException(typeof(T).Name);
    }

    [Fact]
    public void LiveConnectionStreamsQuotesTradesAndBook()
    {
        var trading = new TradingCompositeVendor(new DerivativeTradingClient(new DerivativePrivateApi("key1", "secret1", Settings)));
        trading.Connect(new ConnectRequestParameters());
        Order(trading, Side.Sell, 101, 1);
        Order(trading, Side.Buy, 99, 0.5);

        var live = new CompositeVendor(new DerivativeMarketDataClient(new DerivativePublicApi(Settings)));
        live.NewMessage += (_, e) => messages.Enqueue(e.Message);
        Assert.Equal(ConnectionState.Connected, live.Connect(new ConnectRequestParameters()).State);
        foreach (var type in new[] { SubscribeQuoteType.Quote, SubscribeQuoteType.Last, SubscribeQuoteType.Level2 })
            live.SubscribeSymbol(new SubscribeQuotesParameters { SymbolId = "BTC_USDT", SubscribeType = type });

        var quote = Wait<Quote>(q => q.Bid == 99);
        Assert.Equal((99, 0.5, 101, 1.0), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));

        Order(trading, Side.Buy, 101, 0.25);
        var last = Wait<Last>(_ => true);
        Assert.Equal((101, 0.25, AggressorFlag.Buy, "BTC_USDT"), (last.Price, last.Size, last.AggressorFlag, last.SymbolId));
        var book = Wait<DOMQuote>(d => d.Asks.Count == 1 && d.Asks[0].Size == 0.75);
        Assert.Equal(99, book.Bids.Single().Price);
        Assert.True(server.HeartbeatsAnswered > 0);
        live.Disconnect();
    }

    [Fact]
    public void UnsubscribedTradesStopWhileTheBookStreams()
    {
        var vendor = new TradingCompositeVendor(new DerivativeTradingClient(new DerivativePrivateApi("key1", "secret1", Settings)));
        vendor.NewMessage += (_, e) => messages.Enqueue(e.Message);
        vendor.Connect(new ConnectRequestParameters());
        Order(vendor, Side.Sell, 101, 1);
        var last = new SubscribeQuotesParameters { SymbolId = "BTC_USDT", SubscribeType = SubscribeQuoteType.Last };
        vendor.SubscribeSymbol(last);
        vendor.SubscribeSymbol(new SubscribeQuotesParameters { SymbolId = "BTC_USDT", SubscribeType = SubscribeQuoteType.Level2 });
        Wait<DOMQuote>(_ => true);
        vendor.UnSubscribeSymbol(last);
        Thread.Sleep(700);
        Order(vendor, Side.Buy, 101, 0.5);
        Wait<DOMQuote>(d => d.Asks.Count == 1 && d.Asks[0].Size == 0.5);
        Assert.Empty(messages.OfType<Last>());
    }

    private static void Order(Vendor vendor, Side side, double price, double quantity) =>
        Assert.Equal(TradingOperationResultStatus.Success, vendor.PlaceOrder(new PlaceOrderRequestParameters
            { SymbolId = "BTC_USDT", Side = side, OrderTypeId = a.o.낗(), TimeInForce = TimeInForce.GTC, Price = price, Quantity = quantity }).Status);
}
