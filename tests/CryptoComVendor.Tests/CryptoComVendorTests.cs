using CryptoComVendor.Protocol.V2;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace CryptoComVendor.Tests;

public class CryptoComVendorTests : IDisposable
{
    private readonly CryptoComServer.CryptoComServer server = new();

    private ClientSettings Settings => new ClientSettings { RestUrl = server.Url, MarketWebsocketUrl = server.WsUrl };

    public void Dispose() => server.Dispose();

    [Fact]
    public void ConnectsAndListsSymbols()
    {
        var vendor = new CompositeVendor(new SpotMarketDataClient(new SpotPublicApi(Settings), false));
        Assert.Equal(ConnectionState.Connected, vendor.Connect(new ConnectRequestParameters()).State);
        var symbols = vendor.GetSymbols(CancellationToken.None);
        Assert.Equal(new[] { "BTC_USDT", "ETH_USDT" }, symbols.Select(s => s.Id).OrderBy(s => s));
        Assert.Equal(new[] { "BTC", "ETH", "USDT" }, vendor.GetAssets(CancellationToken.None).Select(a => a.Id).OrderBy(a => a));
    }

    [Fact]
    public void LoadsHourBars()
    {
        var vendor = new CompositeVendor(new DerivativeMarketDataClient(new DerivativePublicApi(Settings)));
        vendor.Connect(new ConnectRequestParameters());
        var from = new DateTime(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);
        var bars = vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "ETH_USDT", Aggregation = new HistoryAggregationTime(Period.HOUR1), FromTime = from, ToTime = from.AddHours(3)
        });
        Assert.Equal(3, bars.Count);
        Assert.Equal(from.Ticks, bars[0].TicksLeft);
    }

    // the spot vendor's history, asked as the count of bars ending at the request's end
    [Fact]
    public void LoadsSpotBarsEndingAtTheRequestEnd()
    {
        var vendor = new CompositeVendor(new SpotMarketDataClient(new SpotPublicApi(Settings), false));
        vendor.Connect(new ConnectRequestParameters());
        var from = new DateTime(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);
        var bars = vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "BTC_USDT", Aggregation = new HistoryAggregationTime(Period.HOUR1), FromTime = from, ToTime = from.AddHours(3)
        });
        Assert.Equal(new[] { from, from.AddHours(1), from.AddHours(2) }, bars.Select(b => new DateTime(b.TicksLeft, DateTimeKind.Utc)));
    }

    // spot history longer than the exchange gives in one call (300 bars) comes in several calls, back to the request's start
    [Fact]
    public void LoadsSpotBarsOfALongRangeInSeveralCalls()
    {
        var vendor = new CompositeVendor(new SpotMarketDataClient(new SpotPublicApi(Settings), false));
        vendor.Connect(new ConnectRequestParameters());
        var from = new DateTime(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);
        var bars = vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "BTC_USDT", Aggregation = new HistoryAggregationTime(Period.HOUR1), FromTime = from, ToTime = from.AddHours(400)
        });
        Assert.Equal(Enumerable.Range(0, 400).Select(h => from.AddHours(h)), bars.Select(b => new DateTime(b.TicksLeft, DateTimeKind.Utc)).OrderBy(t => t));
    }

    [Fact]
    public void PlacesSignedOrderThroughTradingComposite()
    {
        var vendor = new TradingCompositeVendor(new SpotTradingClient(new SpotPrivateApi("key1", "secret1", Settings), false));
        vendor.Connect(new ConnectRequestParameters());
        var placed = vendor.PlaceOrder(new PlaceOrderRequestParameters { SymbolId = "BTC_USDT", Side = Side.Buy, OrderTypeId = OrderType.Limit, TimeInForce = TimeInForce.GTC, Price = 40000, Quantity = 0.5 });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        Assert.Equal("BUY", (string)server.Orders[placed.OrderId]["side"]);

        var unknown = vendor.PlaceOrder(new PlaceOrderRequestParameters { SymbolId = "XRP_USDT", Side = Side.Buy, Quantity = 1 });
        Assert.Equal(TradingOperationResultStatus.Failure, unknown.Status);
    }

    // the simulated connection lists the exchange's order types (nothing handed them on)
    [Fact]
    public void TradingConnectionListsTheFourOrderTypes()
    {
        var vendor = new TradingCompositeVendor(new SpotTradingClient(new SpotPrivateApi("key1", "secret1", Settings), false));
        var types = vendor.GetAllowedOrderTypes(CancellationToken.None);
        Assert.Equal(new[] { OrderTypeBehavior.Market, OrderTypeBehavior.Limit, OrderTypeBehavior.Stop, OrderTypeBehavior.StopLimit }, types.Select(t => t.Behavior));
    }

    [Fact]
    public void WrongSecretIsRefused()
    {
        var vendor = new TradingCompositeVendor(new SpotTradingClient(new SpotPrivateApi("key1", "other", Settings), false));
        vendor.Connect(new ConnectRequestParameters());
        var placed = vendor.PlaceOrder(new PlaceOrderRequestParameters { SymbolId = "BTC_USDT", Side = Side.Sell, OrderTypeId = OrderType.Limit, TimeInForce = TimeInForce.GTC, Price = 1, Quantity = 1 });
        Assert.Equal(TradingOperationResultStatus.Failure, placed.Status);
        Assert.Contains("bad signature", placed.Message);
    }
}
