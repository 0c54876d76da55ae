using EmulatorBasedHelper;
using EmulatorBasedHelper.CustomRequests;
using TradingPlatform.BusinessLayer;

namespace BacktestVendors.Tests;

public sealed class TradingSimulatorTests
{
    [Fact]
    public void TradingSimulator_TradesOnTheQuotesOfARealSymbol_AndFillsAMarketOrderOnItsNextBook()
    {
        History.InitializeCore();

        // The real symbol: a replay of stored books, one book per step.
        var quotes = History.WriteQuotesFile((0, 100, 99.5), (1, 100.25, 99.75), (2, 100.5, 100));
        var source = Core.Instance.Connections.CreateConnection(Core.Instance.Connections.CreateTechnicalConnectionInfo("Market Replay " + Guid.NewGuid().ToString("N"), "Market Replay", new List<SettingItem>
        {
            new SettingItemObject("SnapshotStream", History.Snapshot()),
            new SettingItemString("quotesCachePath", quotes),
            new SettingItemObject("SymbolParams", History.SymbolParams()),
            new SettingItemObject("HistoryPlayerSpeed", new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.OnTick })
        }));
        Connection simulator = null;
        try
        {
            Assert.True(source.Connect().Success);
            var realSymbol = source.BusinessObjects.GetSymbol(History.SymbolId);

            simulator = Core.Instance.Connections.CreateConnection(Core.Instance.Connections.CreateTechnicalConnectionInfo("Trading Simulator " + Guid.NewGuid().ToString("N"), "Trading Simulator", new List<SettingItem>
            {
                new SettingItemObject("SnapshotStream", History.Snapshot()),
                new SettingItemObject("SymbolParams", History.SymbolParams()),
                new SettingItemObject("Symbols", new Dictionary<string, Symbol> { [History.SymbolId] = realSymbol })
            }));
            var result = simulator.Connect();
            Assert.True(result.Success, result.Message);
            var symbol = simulator.BusinessObjects.GetSymbol(History.SymbolId);
            var account = simulator.BusinessObjects.GetAccount(History.AccountId);
            QuoteHandler onQuote = (_, _) => { };
            symbol.NewQuote += onQuote;

            source.SendCustomRequest(new HistoryPlayerStepRequest());
            History.WaitFor(() => symbol.Ask == 100, $"the real symbol's first book on the simulated symbol ({realSymbol.Bid}/{realSymbol.Ask}, {symbol.Bid}/{symbol.Ask})");

            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = symbol, Account = account, Side = Side.Buy, OrderTypeId = TradingEmulator.DataChangeUtilities.낷(), Quantity = 1, TimeInForce = TimeInForce.GTC
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            source.SendCustomRequest(new HistoryPlayerStepRequest());
            History.WaitFor(() => simulator.BusinessObjects.Positions.Length == 1, "the fill");
            var position = simulator.BusinessObjects.Positions.Single();
            Assert.Equal((Side.Buy, 1d), (position.Side, position.Quantity));
            Assert.Contains(position.OpenPrice, new[] { 100d, 100.25 });
            Assert.Empty(realSymbol.Connection.BusinessObjects.Positions);
            symbol.NewQuote -= onQuote;

            // The simulator's saved state (its temp folder) goes with the connection.
            simulator.SendCustomRequest(new RequestParametersTradingSimulatorRemoveCache());
        }
        finally
        {
            if (simulator != null)
                Core.Instance.Connections.RemoveConnection(simulator);
            Core.Instance.Connections.RemoveConnection(source);
            File.Delete(quotes);
            History.RemoveEmptyVendorFolder("Trading Simulator");
            History.RemoveEmptyVendorFolder("Market Replay");
        }
    }
}
