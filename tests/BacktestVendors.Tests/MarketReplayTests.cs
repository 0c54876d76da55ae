using EmulatorBasedHelper;
using EmulatorBasedHelper.CustomRequests;
using TradingPlatform.BusinessLayer;

namespace BacktestVendors.Tests;

public sealed class MarketReplayTests
{
    [Fact]
    public void ReplaysTheStoredBooksStepByStep_FillsAMarketOrder_AndServesTheQuotesBeforeTheStartAsTickHistory()
    {
        History.InitializeCore();
        var quotes = History.WriteQuotesFile((0, 99.5, 99), (10, 100, 99.5), (11, 101, 100.5));
        var info = Core.Instance.Connections.CreateTechnicalConnectionInfo("Market Replay " + Guid.NewGuid().ToString("N"), "Market Replay", new List<SettingItem>
        {
            new SettingItemObject("SnapshotStream", History.Snapshot()),
            new SettingItemString("quotesCachePath", quotes),
            new SettingItemObject("SymbolParams", History.SymbolParams()),
            new SettingItemDateTime("quoteGenerationStartDateTime", History.Start.AddSeconds(10)),
            new SettingItemObject("HistoryPlayerSpeed", new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.OnTick })
        });
        var connection = Core.Instance.Connections.CreateConnection(info);
        try
        {
            var result = connection.Connect();
            Assert.True(result.Success, result.Message);
            var symbol = connection.BusinessObjects.GetSymbol(History.SymbolId);
            var account = connection.BusinessObjects.GetAccount(History.AccountId);

            // The book before the start time is not replayed: it is history of the replay's start.
            var ticks = symbol.GetHistory(new HistoryRequestParameters
            {
                Aggregation = new HistoryAggregationTick(HistoryType.BidAsk), FromTime = History.Start.AddMinutes(-1), ToTime = History.Start.AddSeconds(10)
            });
            var tick = Assert.IsType<HistoryItemTick>(Assert.Single(ticks));
            Assert.Equal((99.5, 99d), (tick.Ask, tick.Bid));

            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = symbol, Account = account, Side = Side.Buy, OrderTypeId = TradingEmulator.DataChangeUtilities.낷(), Quantity = 2, TimeInForce = TimeInForce.GTC
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            Assert.Empty(connection.BusinessObjects.Positions);

            connection.SendCustomRequest(new HistoryPlayerStepRequest());
            History.WaitFor(() => connection.BusinessObjects.Positions.Length == 1, "the fill on the first replayed book");
            var position = connection.BusinessObjects.Positions.Single();
            Assert.Equal((Side.Buy, 2d, 100d), (position.Side, position.Quantity, position.OpenPrice));
            Assert.Equal(History.Start.AddSeconds(10), connection.Vendor.ServerTime);
        }
        finally
        {
            connection.Disconnect();
            Core.Instance.Connections.RemoveConnection(connection);
            File.Delete(quotes);
            History.RemoveEmptyVendorFolder("Market Replay");
        }
    }
}
