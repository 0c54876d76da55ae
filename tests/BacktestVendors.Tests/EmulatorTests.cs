using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer;

namespace BacktestVendors.Tests;

public sealed class EmulatorTests
{
    [Fact]
    public void Emulator_ConnectsOnItsShippedSnapshot_GeneratesBooksAroundTheDayBar_AndFillsAMarketOrder()
    {
        History.InitializeCore();

        // The vendor reads EmulatorVendor/SnapShot.xml beside its assembly, which the build copies there: its ES day bar
        // is 5020 / 5020.25 with a 0.25 tick, so each book's best prices lie within 20 ticks plus 20 ticks of the last mid.
        var info = EmulatorVendor.EmulatorVendor.GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = "Emulator " + Guid.NewGuid().ToString("N");
        info.Settings = new List<SettingItem> { new SettingItemInteger("TimerChange", 50) };
        var connection = Core.Instance.Connections.CreateConnection(info);
        try
        {
            var result = connection.Connect();
            Assert.True(result.Success, result.Message);
            Assert.Equal(new[] { "AAPL", "ES", "EUR/USD" }, connection.BusinessObjects.Symbols.Select(s => s.Id).Order());
            var symbol = connection.BusinessObjects.GetSymbol("ES");
            Assert.Equal(0.25, symbol.VariableTickList?.FirstOrDefault()?.TickSize);
            var quotes = new ConcurrentQueue<(double Bid, double Ask)>();
            QuoteHandler onQuote = (_, quote) => quotes.Enqueue((quote.Bid, quote.Ask));
            symbol.NewQuote += onQuote;
            History.WaitFor(() => quotes.Select(q => q.Bid).Distinct().Count() > 5, "generated books that move");
            // the generator steps prices by the first tick of the snapshot's tick list (none carried, it stepped by
            // 0.00001 and quoted 5020.12476…)
            Assert.All(quotes.SelectMany(q => new[] { q.Bid, q.Ask }), price => Assert.Equal(0, Math.Abs(price / 0.25 - Math.Round(price / 0.25)), 9));
            var first = quotes.First();
            Assert.True(first.Ask > first.Bid, $"{first.Bid} / {first.Ask}");
            Assert.InRange(first.Bid, 5020.125 - 10.25, 5020.125 + 10.25);
            Assert.InRange(first.Ask, 5020.125 - 10.25, 5020.125 + 10.25);

            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = symbol, Account = connection.BusinessObjects.GetAccount("Emulator"), Side = Side.Sell,
                OrderTypeId = TradingEmulator.DataChangeUtilities.낷(), Quantity = 3, TimeInForce = TimeInForce.GTC
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            History.WaitFor(() => connection.BusinessObjects.Positions.Length == 1 && connection.BusinessObjects.Positions[0].Quantity == 3, "the fills on the generated books");
            var position = connection.BusinessObjects.Positions.Single();
            Assert.Equal((Side.Sell, 3d), (position.Side, position.Quantity));
            var seen = quotes.Count;
            History.WaitFor(() => quotes.Count > seen, "a book after the fill");
            Assert.InRange(position.OpenPrice, quotes.Min(q => q.Bid), quotes.Max(q => q.Ask));
            symbol.NewQuote -= onQuote;
        }
        finally
        {
            Core.Instance.Connections.RemoveConnection(connection);
            History.RemoveEmptyVendorFolder("Emulator");
        }
    }
}
