using System.Reflection;
using SimulationEnvironmentControls.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Panels.Tests;

/// <summary>A feed with history: symbols on an exchange in USD, one-minute bars (the same for every price stream) from Start.</summary>
public class SimulationSourceVendor : Vendor
{
    public const string VENDOR_NAME = "Simulation source test vendor";
    public static readonly DateTime Start = new(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public void AddSymbol(string id) => this.PushMessage(new MessageSymbol(id)
    {
        Name = id, ExchangeId = "SIMX", QuotingCurrencyAssetID = "USD", TickSize = 0.25, LotSize = 1, MinLot = 1, LotStep = 1, MaxLot = 1000, HistoryType = HistoryType.Last
    });

    public void PushQuote(string id, double bid, double ask) => this.PushMessage(new Quote(id, bid, 1, ask, 1, DateTime.UtcNow));

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters request)
        => request.Aggregation is not HistoryAggregationTime
            ? new List<IHistoryItem>()
            : Enumerable.Range(0, 30).Select(i => (IHistoryItem)new HistoryItemBar
            {
                TicksLeft = Start.AddMinutes(i).Ticks, Open = 100 + i, High = 101 + i, Low = 99.5 + i, Close = 100.5 + i, Volume = 8
            }).Where(b => b.TicksLeft >= request.FromTime.Ticks && b.TicksLeft <= request.ToTime.Ticks).ToList();

    private static readonly Lazy<Connection> connection = new(() =>
    {
        _ = TestMarket.Connection;
        var info = new ConnectionInfo { Name = "Simulation source", VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var result = Core.Instance.Connections.CreateConnection(info);
        result.Connect();
        return result;
    });

    public static Symbol CreateSymbol(string prefix)
    {
        string id = prefix + Guid.NewGuid().ToString("N")[..6];
        ((SimulationSourceVendor)connection.Value.Vendor).AddSymbol(id);
        return connection.Value.BusinessObjects.GetSymbol(id);
    }

    public static SimulationSourceVendor Feed => (SimulationSourceVendor)connection.Value.Vendor;
}

/// <summary>The simulation panels add connections with accounts of their own, which other panels would take as their
/// default account: these tests run alone, after the others.</summary>
[CollectionDefinition(nameof(SimulationPanelsTests), DisableParallelization = true)]
public class SimulationPanelsCollection
{
}

[Collection(nameof(SimulationPanelsTests))]
public class SimulationPanelsTests
{
    private static object Shared(Type panel, string field) => panel.GetField(field, BindingFlags.NonPublic | BindingFlags.Static)!.GetValue(null)!;
    private static object Get(object o, string property) => o.GetType().GetProperty(property)!.GetValue(o);
    private static void WaitFor(Func<bool> condition, string what) => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(30)), "Timed out waiting for " + what);

    [Fact]
    public void Market_replay_panel_starts_the_replay_its_time_moves_pause_holds_it_and_a_step_moves_it()
    {
        var source = SimulationSourceVendor.CreateSymbol("MR");
        var panel = PanelTests.Open<MarketReplayPanel.MarketReplayPanel>("MarketReplayPanel");
        var browser = panel.Window.Browser;
        var player = Shared(typeof(MarketReplayPanel.MarketReplayPanel), "historyPlayer");
        // every Market Replay panel listens to the one shared player from its constructor on; those the host test made
        // and never put in a window (no controls) are dropped, as a closed panel drops itself on Dispose
        var stateChanged = player.GetType().GetField("StateChanged", BindingFlags.NonPublic | BindingFlags.Instance)!;
        stateChanged.SetValue(player, ((Action)stateChanged.GetValue(player))!.GetInvocationList().Where(h => h.Target == panel).Cast<Action>().Aggregate((a, b) => a + b));

        Headless.Raise(browser, "add_symbol_to_enviromenttext");
        var row = Assert.Single((SymbolItem[])Get(player, "SymbolItems"));
        row.Symbol = source;
        player.GetType().GetProperty("From")!.SetValue(player, SimulationSourceVendor.Start);
        player.GetType().GetProperty("To")!.SetValue(player, SimulationSourceVendor.Start.AddMinutes(29));
        try
        {
            Headless.Raise(browser, "starttext");
            WaitFor(() => Get(player, "State").ToString() == "Running", "the replay to run");
            var replay = Core.Instance.Connections.All.Single(c => c.Id == "Market Replay" && c.Connected);
            Assert.NotNull(replay.BusinessObjects.GetSymbol(row.UniqueId));

            // the timer plays the cached bars: the panel's progress (the vendor's custom messages) moves on
            WaitFor(() => ((EmulatorBasedHelper.CustomMessages.CustomMessageEmulatorProgress)Get(player, "CurrentProgressValue")).LastQuoteTime >= SimulationSourceVendor.Start.AddMinutes(1), "the replay's time to move");

            Headless.Raise(browser, "pausetext");
            // the pause reaches the replay's thread in its own time (a quote it has taken still plays): the time holds then
            var paused = default(DateTime?);
            WaitFor(() => { var before = replay.Vendor.ServerTime; Thread.Sleep(600); return (paused = replay.Vendor.ServerTime) == before; }, "the pause to hold the time");
            Thread.Sleep(600);
            Assert.Equal(paused, replay.Vendor.ServerTime);

            // each step plays one quote (a bar's book and trade quotes share times, so a few steps move the time on)
            for (int i = 0; i < 200 && replay.Vendor.ServerTime == paused; i++, Thread.Sleep(300))
                Headless.Raise(browser, "forwardtext");
            Assert.True(replay.Vendor.ServerTime > paused);
        }
        finally
        {
            Headless.Raise(browser, "stoptext");
            WaitFor(() => Get(player, "State").ToString() == "Stopped" && !Core.Instance.Connections.All.Any(c => c.Id == "Market Replay"), "the replay to stop");
            player.GetType().GetMethod("RemoveSymbol")!.Invoke(player, new object[] { row });
        }
    }

    [Fact]
    public void Market_replay_panel_shows_the_editable_settings_while_stopped()
    {
        var panel = PanelTests.Open<MarketReplayPanel.MarketReplayPanel>("MarketReplayPanel");
        object View(string field) => typeof(MarketReplayPanel.MarketReplayPanel).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel)!;

        Assert.Equal("Stopped", Get(Shared(typeof(MarketReplayPanel.MarketReplayPanel), "historyPlayer"), "State").ToString());
        Assert.True((bool)Get(View("enviromentEditableViewController"), "Visible"));
        Assert.False((bool)Get(View("enviromentLockedViewController"), "Visible"));
    }

    [Fact]
    public void Trading_simulator_start_is_refused_by_the_licence_and_behind_it_the_simulator_takes_the_panels_symbol()
    {
        var source = SimulationSourceVendor.CreateSymbol("TS");
        var panel = PanelTests.Open<TradingSimulatorPanel.TradingSimulatorPanel>("TradingSimulatorPanel");
        var browser = panel.Window.Browser;
        var simulator = Shared(typeof(TradingSimulatorPanel.TradingSimulatorPanel), "tradingSimulator");

        Headless.Raise(browser, "addtext");
        var row = ((SymbolItem[])Get(simulator, "SymbolItems")).Last();
        row.Symbol = source;
        try
        {
            // no licence package: a real symbol of a feed is counted against it and the start is refused
            Headless.Raise(browser, "starttext");
            Thread.Sleep(300);
            Assert.DoesNotContain(Core.Instance.Connections.All, c => c.Id == "Trading Simulator");

            simulator.GetType().GetMethod("Start")!.Invoke(simulator, null);
            var connection = Core.Instance.Connections.All.Single(c => c.Id == "Trading Simulator");
            Assert.True(connection.Connected, connection.LastConnectionResult?.Message);
            var simulated = connection.BusinessObjects.GetSymbol(row.UniqueId);
            QuoteHandler onQuote = (_, _) => { };
            simulated.NewQuote += onQuote;
            SimulationSourceVendor.Feed.PushQuote(source.Id, 99.75, 100.25);
            WaitFor(() => simulated.Ask == 100.25, "the feed's quote on the simulated symbol");
            simulated.NewQuote -= onQuote;
        }
        finally
        {
            Headless.Raise(browser, "stoptext");
            Assert.DoesNotContain(Core.Instance.Connections.All, c => c.Id == "Trading Simulator");
            simulator.GetType().GetMethod("RemoveSymbol")!.Invoke(simulator, new object[] { row });
        }
    }

    [Fact]
    public void Trading_simulator_stops_when_its_feed_drops_and_starts_again_when_it_reconnects()
    {
        var source = SimulationSourceVendor.CreateSymbol("TR");
        var panel = PanelTests.Open<TradingSimulatorPanel.TradingSimulatorPanel>("TradingSimulatorPanel");
        var simulator = Shared(typeof(TradingSimulatorPanel.TradingSimulatorPanel), "tradingSimulator");
        Headless.Raise(panel.Window.Browser, "addtext");
        var row = ((SymbolItem[])Get(simulator, "SymbolItems")).Last();
        row.Symbol = source;
        bool Simulating() => Core.Instance.Connections.All.Any(c => c.Id == "Trading Simulator" && c.Connected);
        try
        {
            simulator.GetType().GetMethod("Start")!.Invoke(simulator, null);
            Assert.True(Simulating());

            source.Connection.Disconnect();
            Assert.False(Simulating());
            source.Connection.Connect();
            WaitFor(Simulating, "the simulator's restart on the feed's reconnect");
        }
        finally
        {
            if (!source.Connection.Connected)
                source.Connection.Connect();
            Headless.Raise(panel.Window.Browser, "stoptext");
            simulator.GetType().GetMethod("RemoveSymbol")!.Invoke(simulator, new object[] { row });
        }
    }
}
