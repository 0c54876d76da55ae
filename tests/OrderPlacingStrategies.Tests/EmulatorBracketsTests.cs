using TradingPlatform.BusinessLayer;

namespace OrderPlacingStrategies.Tests;

public class EmulatorBracketsTests
{
    [Fact]
    public void AdvancedBrackets_OnTheShippedEmulator_EntryWithTickOffsetsFills_AndGetsItsBracketAtTheOffsetsPrices()
    {
        _ = TradingMarket.Connection;

        // The Emulator as shipped (its EmulatorVendor/SnapShot.xml beside the assembly): ES with a 0.25 tick. The
        // emulator's engine prices an offset bracket from the fill price by the symbol's first tick.
        var info = EmulatorVendor.EmulatorVendor.GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = "Emulator " + Guid.NewGuid().ToString("N");
        info.Settings = new List<SettingItem> { new SettingItemInteger("TimerChange", 50) };
        var connection = Core.Instance.Connections.CreateConnection(info);
        try
        {
            Assert.True(connection.Connect().Success);
            var symbol = connection.BusinessObjects.GetSymbol("ES");
            QuoteHandler onQuote = (_, _) => { };
            symbol.NewQuote += onQuote;
            TradingMarket.WaitFor(() => !double.IsNaN(symbol.Ask) && symbol.Ask > 0, "the generated books");

            var request = new PlaceOrderRequestParameters
            {
                Symbol = symbol, Account = connection.BusinessObjects.GetAccount("Emulator"), Side = Side.Buy,
                OrderTypeId = connection.OrderTypes.First(t => t.Behavior == OrderTypeBehavior.Market).Id, Quantity = 1, TimeInForce = TimeInForce.GTC,
                StopLoss = SlTpHolder.CreateSL(4, PriceMeasurement.Offset),
                TakeProfit = SlTpHolder.CreateTP(8, PriceMeasurement.Offset)
            };
            var strategy = TradingMarket.CreateStrategy("Advanced SL/TP");
            var run = TradingMarket.Run(strategy, request);

            TradingMarket.WaitFor(() => connection.BusinessObjects.Positions.Length == 1 && connection.BusinessObjects.Trades.Length == 1
                && connection.BusinessObjects.Orders.Length == 2 && connection.BusinessObjects.Orders.All(o => o.Side == Side.Sell), "the fill and its bracket");
            var openPrice = connection.BusinessObjects.Positions.Single().OpenPrice;
            Assert.Equal(new[] { (Side.Sell, openPrice - 4 * 0.25), (Side.Sell, openPrice + 8 * 0.25) },
                connection.BusinessObjects.Orders.Select(o => (o.Side, o.OrderType.Behavior == OrderTypeBehavior.Stop ? o.TriggerPrice : o.Price)).OrderBy(o => o.Item2));

            strategy.Cancel();
            Assert.True(run.Wait(TimeSpan.FromSeconds(60)));
            symbol.NewQuote -= onQuote;
        }
        finally
        {
            Core.Instance.Connections.RemoveConnection(connection);
        }
    }
}
