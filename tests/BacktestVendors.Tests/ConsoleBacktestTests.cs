using ConsoleStartup;
using EmulatorBasedHelper;
using EmulatorBasedHelper.CustomRequests;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage;
using TradingPlatform.BusinessLayer.Utils.UserTradesLocalStorage;

namespace BacktestVendors.Tests;

public sealed class ConsoleBacktestTests
{
    [Fact]
    public void StartBacktesting_RunsTheStrategyInTheConsole_ItsResultComesBack_AndTheSavedResultOpensAsAnAccount()
    {
        History.InitializeCore();
        var quotes = History.WriteQuotesFile((0, 100, 99.5), (1, 101, 100.5), (2, 102, 101.5));
        var resultFolder = Path.Combine(Path.GetTempPath(), "backtest-" + Guid.NewGuid().ToString("N"));
        // the console as the README starts it: from its own build folder, the strategy's assembly put beside it
        var folder = ConsoleProcess.CopyOwnFolderWith(typeof(BuyOnStartStrategy).Assembly);
        using var console = ConsoleProcess.StartListening(out int port, folder);

        var backtest = Core.Instance.Connections.CreateConnection(Core.Instance.Connections.CreateTechnicalConnectionInfo("BuyOnStart backtesting", "ConsoleConnectVendor", new List<SettingItem>
        {
            new SettingItemString("StrategyKey", $"{typeof(BuyOnStartStrategy).FullName}|{typeof(BuyOnStartStrategy).Assembly.GetName().Name}"),
            new SettingItemObject("StrategySettings", new List<SettingItem> { new SettingItemInteger("Quantity", 2) }),
            new SettingItemDateTime("fromDateTime", History.Start),
            new SettingItemDateTime("toDateTime", History.Start.AddMinutes(1)),
            new SettingItemDateTime("quoteGenerationStartDateTime", History.Start),
            new SettingItemObject("HistoryPlayerSpeed", new SetHistoryPlayerSpeedRequest { HistoryPlayerSpeed = HistoryPlayerSpeed.Fast }),
            new SettingItemObject("SnapshotStream", History.Snapshot()),
            new SettingItemString("quotesCachePath", quotes),
            new SettingItemObject("SymbolParams", History.SymbolParams()),
            new SettingItemBoolean("IsQuickBacktesting", true),
            new SettingItemObject("CONSOLE_START_PARAMETERS", new ConsoleStartupOptions { SocketAddress = "127.0.0.1", SocketPort = port })
        }));
        Connection saved = null;
        try
        {
            // The client waits for the console's start response; a console that never answers fails the test.
            var connecting = Task.Run(backtest.Connect);
            Assert.True(connecting.Wait(TimeSpan.FromSeconds(60)), "No start response: " + console.Output);
            Assert.True(connecting.Result.Success, connecting.Result.Message + console.Output);

            // At the end of the history the console sends the result: the account's symbols, accounts and positions.
            History.WaitFor(() => backtest.BusinessObjects.Positions.Length == 1, "the backtest's result", 60);
            var position = backtest.BusinessObjects.Positions.Single();
            Assert.Equal((History.SymbolId, Side.Buy, 2d, 100d), (position.Symbol.Id, position.Side, position.Quantity, position.OpenPrice));
            var trades = Core.Instance.GetTrades(new TradesHistoryRequestParameters { From = History.Start, To = History.Start.AddMinutes(1) }, backtest.Id);
            var trade = Assert.Single(trades);
            Assert.Equal((Side.Buy, 100d, 2d), (trade.Side, trade.Price, trade.Quantity));
            // the fee of 1 a lot comes back in the trade's net P/L
            Assert.Equal(-2d, trade.NetPnl?.Value);

            // The result saved as the platform saves it, opened by the saved-result vendor.
            Serializer.SerializeXML(Path.Combine(resultFolder, "snapshot.xml"), new List<IXElementSerialization> { SnapshotData.Create(backtest) });
            // The trades and orders history storages: files of the SQLite storage part, which is not in this folder (the
            // console could not load System.Data.SQLite), so the vendor reads them through the core's in-memory storage.
            File.WriteAllBytes(Path.Combine(resultFolder, "user-trades.db"), Array.Empty<byte>());
            File.WriteAllBytes(Path.Combine(resultFolder, "orders-history.db"), Array.Empty<byte>());

            saved = Core.Instance.Connections.CreateConnection(Core.Instance.Connections.CreateTechnicalConnectionInfo("Backtesting result", "BacktestResultVendor", new List<SettingItem>
            {
                new SettingItemString("DataDirectoryPath", resultFolder),
                new SettingItemObject("HistorySource", backtest.BusinessObjects.Symbols.ToDictionary(s => s.Id))
            }));
            var opened = saved.Connect();
            Assert.True(opened.Success, opened.Message);
            var savedPosition = saved.BusinessObjects.Positions.Single();
            Assert.Equal((History.SymbolId, Side.Buy, 2d, 100d), (savedPosition.Symbol.Id, savedPosition.Side, savedPosition.Quantity, savedPosition.OpenPrice));
        }
        finally
        {
            if (saved != null)
                Core.Instance.Connections.RemoveConnection(saved);
            // Disconnecting asks the console to stop: it disconnects its Market Replay connection and exits.
            Core.Instance.Connections.RemoveConnection(backtest);
            console.Process.WaitForExit(30000);
            History.RemoveEmptyVendorFolder("Market Replay");
            File.Delete(quotes);
            if (Directory.Exists(resultFolder))
                Directory.Delete(resultFolder, true);
            Directory.Delete(folder, true);
        }
    }
}
