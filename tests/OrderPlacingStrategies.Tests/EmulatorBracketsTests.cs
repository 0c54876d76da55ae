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
            // The bracket works only until a book reaches one of its prices (a book moves up to 20 ticks), often the next
            // book 50 ms on, so its orders are read as the core adds them, not from the working orders.
            var bracket = new List<Order>();
            Action<Order> onOrderAdded = o => { if (o.ConnectionId == connection.Id && o.OrderType.Behavior != OrderTypeBehavior.Market) lock (bracket) bracket.Add(o); };
            Core.Instance.OrderAdded += onOrderAdded;
            var strategy = TradingMarket.CreateStrategy("Advanced SL/TP");
            var run = TradingMarket.Run(strategy, request);

            TradingMarket.WaitFor(() => { lock (bracket) return bracket.Count == 2 && connection.BusinessObjects.Trades.Any(t => t.Side == Side.Buy); }, "the fill and its bracket");
            var fillPrice = connection.BusinessObjects.Trades.Single(t => t.Side == Side.Buy).Price;
            Assert.Equal(new[] { (Side.Sell, fillPrice - 4 * 0.25), (Side.Sell, fillPrice + 8 * 0.25) },
                bracket.Select(o => (o.Side, o.OrderType.Behavior == OrderTypeBehavior.Stop ? o.TriggerPrice : o.Price)).OrderBy(o => o.Item2));

            strategy.Cancel();
            Assert.True(run.Wait(TimeSpan.FromSeconds(60)));
            Core.Instance.OrderAdded -= onOrderAdded;
            symbol.NewQuote -= onQuote;
        }
        finally
        {
            Core.Instance.Connections.RemoveConnection(connection);
        }
    }
}
