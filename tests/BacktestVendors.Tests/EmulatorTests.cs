using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;

namespace BacktestVendors.Tests;

public sealed class EmulatorTests
{
    [Fact]
    public void Emulator_ConnectsOnItsSnapshotFile_GeneratesBooksAroundTheDayBar_AndFillsAMarketOrder()
    {
        History.InitializeCore();

        // The vendor's data file beside its assembly: the snapshot with the symbol's day bar its random books start from.
        var snapshot = History.Snapshot();
        var messageSymbol = snapshot.SymbolMessages[0];
        (messageSymbol.MinLot, messageSymbol.MaxLot, messageSymbol.LotStep) = (1, 10, 1);
        snapshot.DayBars.Add(new DayBar { SymbolId = History.SymbolId, Bid = 99.75, Ask = 100 });
        var folder = Path.Combine(Path.GetDirectoryName(typeof(EmulatorVendor.EmulatorVendor).Assembly.Location)!, "EmulatorVendor");
        Serializer.SerializeXML(Path.Combine(folder, "SnapShot.xml"), new List<IXElementSerialization> { snapshot });

        var info = EmulatorVendor.EmulatorVendor.GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = "Emulator " + Guid.NewGuid().ToString("N");
        info.Settings = new List<SettingItem> { new SettingItemInteger("TimerChange", 10) };
        var connection = Core.Instance.Connections.CreateConnection(info);
        try
        {
            var result = connection.Connect();
            Assert.True(result.Success, result.Message);
            var symbol = connection.BusinessObjects.GetSymbol(History.SymbolId);
            var quotes = 0;
            QuoteHandler onQuote = (_, _) => Interlocked.Increment(ref quotes);
            symbol.NewQuote += onQuote;
            History.WaitFor(() => Volatile.Read(ref quotes) > 0, "a generated quote");
            Assert.True(symbol.Ask > symbol.Bid, $"{symbol.Bid} / {symbol.Ask}");

            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = symbol, Account = connection.BusinessObjects.GetAccount(History.AccountId), Side = Side.Sell,
                OrderTypeId = TradingEmulator.DataChangeUtilities.낷(), Quantity = 3, TimeInForce = TimeInForce.GTC
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            History.WaitFor(() => connection.BusinessObjects.Positions.Length == 1 && connection.BusinessObjects.Positions[0].Quantity == 3, "the fills on the generated books");
            var position = connection.BusinessObjects.Positions.Single();
            Assert.Equal((Side.Sell, 3d), (position.Side, position.Quantity));
            // A generated book's price: the books walk from the day bar's mid (99.875) by at most 20 price steps a book.
            Assert.InRange(position.OpenPrice, 99, 101);
            symbol.NewQuote -= onQuote;
        }
        finally
        {
            Core.Instance.Connections.RemoveConnection(connection);
            Directory.Delete(folder, true);
            History.RemoveEmptyVendorFolder("Emulator");
        }
    }
}
