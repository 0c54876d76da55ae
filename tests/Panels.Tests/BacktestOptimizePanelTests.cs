using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using BacktestOptimizePanel;
using ConsoleStartup;
using SimulationEnvironmentControls.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

/// <summary>A strategy of this assembly the backtest panel picks and the backtest console runs: it logs its symbol and period.</summary>
public class BacktestProbeStrategy : Strategy
{
    public BacktestProbeStrategy()
    {
        this.Name = "Backtest probe";
        this.Settings = new List<SettingItem> { new SettingItemSymbol("Symbol"), new SettingItemAccount("Account"), new SettingItemInteger("Period", 5) };
    }

    protected override void OnRun()
        => this.Log($"probe run on {(this.Settings.GetItemByName("Symbol")?.Value as Symbol)?.Name} with period {this.Settings.GetItemByName("Period")?.Value}");
}

[Collection(nameof(SimulationPanelsTests))]
public class BacktestOptimizePanelTests
{
    private static T Field<T>(object o, string name) => (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(o);
    private static void WaitFor(Func<bool> condition, string what, int seconds = 60) => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(seconds)), "Timed out waiting for " + what);

    private static BacktestOptimizePanel.BacktestOptimizePanel OpenOnProbe()
    {
        Core.Instance.Initialize();
        return TablePanelHost.Open<BacktestOptimizePanel.BacktestOptimizePanel>("BacktestOptimizePanel", new PluginParameters("StrategyKey", typeof(BacktestProbeStrategy).FullName));
    }

    /// <summary>
    /// As the user fills in a symbol's form: 007's simulation items start with defaults that are not among their
    /// selectors' choices (fee measurement None, history type Last...), and such a selector can't be read back (the
    /// panel copies its environment on start). Each unset selector takes its first choice.
    /// </summary>
    private static void ChooseEveryUnsetOption(SymbolItem row)
    {
        var settings = row.Settings;
        foreach (var selector in Flatten(settings).OfType<SettingItemSelectorLocalized>().Where(s => s.Value == null && s.Items.Count > 0))
            selector.Value = selector.Items[0];
        row.Settings = settings;
    }

    private static IEnumerable<SettingItem> Flatten(IEnumerable<SettingItem> items)
        => items.SelectMany(i => i.Value is IList<SettingItem> inner ? new[] { i }.Concat(Flatten(inner)) : new[] { i });

    [Fact]
    public void The_host_opens_the_panel_on_a_strategy_whose_settings_and_results_it_shows()
    {
        var panel = OpenOnProbe();

        Assert.Equal(typeof(BacktestProbeStrategy), panel.CurrentStrategyInfo.Type);
        var settings = Field<StrategySettingsBactestingWrapper>(panel, "strategySettings").Settings;
        Assert.Equal(5, settings.GetItemByName("Period")?.Value);
        // the empty-strategy notice is hidden and the panel saves the strategy it shows
        Assert.Contains(((Headless)(object)panel.Window.Browser).Updates, u => u.Id == "noFoundBlock" && u.Value == "false");
        Assert.Contains(panel.Settings, s => s.Name == "SelectedStrategy" && ((string)s.Value).Contains(nameof(BacktestProbeStrategy)));
        panel.Dispose();
    }

    [Fact]
    public void Start_without_symbols_is_refused_with_the_environment_error_and_makes_no_result()
    {
        var panel = OpenOnProbe();
        var holder = Field<BacktestResultsHolder>(panel, "backtestResultsHolder");
        int before = holder.Results.Count();
        lock (Headless.Messages)
            Headless.Messages.Clear();

        Headless.Raise(panel.Window.Browser, "start_backtesttext");

        WaitFor(() => { lock (Headless.Messages) return Headless.Messages.Contains("Incorrect environment settings:"); }, "the refusal", 10);
        Assert.Equal(before, holder.Results.Count());
        panel.Dispose();
    }

    [Fact]
    public void A_debug_backtest_runs_the_strategy_in_the_console_on_the_cached_history_and_its_result_is_saved()
    {
        var panel = OpenOnProbe();
        var source = SimulationSourceVendor.CreateSymbol("BT");
        var environment = Field<BacktestingEnvironment>(panel, "backtestingEnvironment");
        var row = environment.AddSymbol();
        row.Symbol = source;
        ChooseEveryUnsetOption(row);
        environment.From = SimulationSourceVendor.Start;
        environment.To = SimulationSourceVendor.Start.AddMinutes(10);
        using var console = BacktestConsole.Start(out int port);
        BacktestResult result = null;
        try
        {
            // the host hands a running console to the panel (as the IDE extension does), which shows the debug start
            panel.ExistedConsoleStartupOptions = new ConsoleStartupOptions { SocketAddress = "127.0.0.1", SocketPort = port };
            Headless.Raise(panel.Window.Browser, "start_debug_backtesttext");

            var holder = Field<BacktestResultsHolder>(panel, "backtestResultsHolder");
            result = holder.Results.Last();
            WaitFor(() => result.State == BacktestingState.Finished, "the run to finish: " + result.State + console.Output);
            WaitFor(() => result.Logs.Any(l => l.Event == $"probe run on {source.Name} with period 5"), "the strategy's log: " + string.Join(" | ", result.Logs.Select(l => l.Event)), 10);
            Assert.Equal(1f, result.interaction.CurrentProgressValuePercent);
            foreach (var file in new[] { "metadata.xml", "strategySettings.xml", "backtestingEnvironment.xml", "snapshot.xml", "metrics.xml" })
                Assert.True(File.Exists(Path.Combine(result.folderToSave, file)), file);

            // stopping the finished run (its Stop stays enabled) saves its final state and closes the console's
            // connection; the strategy's results, reloaded as a new panel reloads them, list it, finished, with its log
            result.interaction.Stop();
            Assert.DoesNotContain(Core.Instance.Connections.All, c => c.VendorName == "ConsoleConnectVendor");
            var reloaded = new BacktestResultsHolder();
            reloaded.Laod(panel.CurrentStrategyInfo);
            var again = reloaded.Results.Single(r => r.Metadata.Id == result.Metadata.Id);
            Assert.Equal(BacktestingState.Finished, again.State);
            Assert.Contains(again.Logs, l => l.Event == $"probe run on {source.Name} with period 5");
            reloaded.Dispose();
        }
        finally
        {
            result?.interaction.Stop();
            panel.Dispose();
            if (result != null && Directory.Exists(result.folderToSave))
                Directory.Delete(result.folderToSave, true);
        }
    }

    [Fact]
    public void Optimize_starts_a_backtest_per_bruteforce_candidate_with_its_value_in_the_strategy_settings_and_stop_ends_it()
    {
        var panel = OpenOnProbe();
        var browser = panel.Window.Browser;
        var environment = Field<BacktestingEnvironment>(panel, "backtestingEnvironment");
        var row = environment.AddSymbol();
        row.Symbol = SimulationSourceVendor.CreateSymbol("OP");
        ChooseEveryUnsetOption(row);
        environment.From = SimulationSourceVendor.Start;
        environment.To = SimulationSourceVendor.Start.AddMinutes(10);
        Field<OptimizationValues>(panel, "optimizationValues").Values.Add(new OptimizationValueItem { Key = "Period", Min = 1, Max = 3, Increment = 1 });
        Field<OptimizationTargetFunction>(panel, "optimizationTargetFunction").TargetItems.Add(new OptimizationTargetItem { Key = "Net P/L", Weight = 1 });
        var manager = Field<OptimizationManager>(panel, "optimizationManager");
        var holder = Field<BacktestResultsHolder>(panel, "backtestResultsHolder");
        BacktestResult[] runs = Array.Empty<BacktestResult>();
        // the holder also lists the saved results it loaded (their optimization id reads back as "", not null)
        var earlier = holder.Results.ToArray();
        try
        {
            Headless.Raise(browser, "start_optimizationtext");

            // the brute force gives Period 1, 2 and 3, one backtest each (three run at once by default), tagged with
            // one optimization id. Each run's console would be started by the console client, which here has no
            // Console.StarterNew.exe to start, so the runs end there and the optimization waits for their results.
            WaitFor(() => (runs = holder.Results.Except(earlier).Where(r => !string.IsNullOrEmpty(r.Metadata.OptimizationId)).ToArray()).Length == 3, "three runs");
            Assert.Equal(new[] { 1, 2, 3 }, runs.Select(r => (int)r.StrategySettings.GetItemByName("Period").Value).Order());
            Assert.Single(runs.Select(r => r.Metadata.OptimizationId).Distinct());
            Assert.Equal(OptimizationState.Processing, manager.State);
        }
        finally
        {
            Headless.Raise(browser, "stop_optimizationtext");
            WaitFor(() => manager.State == OptimizationState.Ready, "the optimization to stop", 10);
            panel.Dispose();
            foreach (var run in runs.Where(r => Directory.Exists(r.folderToSave)))
                Directory.Delete(run.folderToSave, true);
        }
    }

    // A parameter whose Min is off its step's grid (1 to 4 by 5): each drawn value rounded to the step is 0 or 5, and
    // the random algorithms hand out a value within the parameter's range instead.
    [Fact]
    public void Random_optimization_algorithms_hand_out_values_within_the_parameters_range()
    {
        var values = new[] { new OptimizationValueItem { Key = "Period", Min = 1, Max = 4, Increment = 5 } };
        var swarm = new ParticleSwarmOptimizationAlgorithmMetadata { Settings = new List<SettingItem> { new SettingItemInteger("numParticles", 5), new SettingItemInteger("numOfIterations", 1) } };
        foreach (var (algorithm, metadata) in new (OptimizationAlgorithmBase, OptimizationAlgorithmMetadata)[]
                 { (new ParticleSwarmOptimizationAlgorithm(), swarm), (new MonteCarloOptimizationAlgorithm(), new MonteCarloOptimizationAlgorithmMetadata()), (new LasVegasOptimizationAlgorithm(), new LasVegasOptimizationAlgorithmMetadata()) })
        {
            algorithm.Initialize(metadata, values, CancellationToken.None, null);
            for (int i = 0; i < 5; i++)
                Assert.InRange(algorithm.GetParamtersForTargetCalucation(CancellationToken.None).Item2.Single().Value, 1, 4);
        }
    }

    // Saved optimization settings (as an optimization to resume keeps them) naming an algorithm no longer offered load with
    // the current algorithm and the saved parallelism.
    [Fact]
    public void Optimization_settings_naming_an_unknown_algorithm_load_with_the_current_one()
    {
        var settings = new OptimizationSettings
        {
            Settings = new List<SettingItem> { new SettingItemString("AlgorithmName", "Simulated annealing"), new SettingItemInteger("DegreeOfParallelism", 5), new SettingItemGroup("AlgorithmSettings", new List<SettingItem>()) }
        };

        Assert.Equal("Bruteforce", settings.CurrentOptimizationAlgorithm.Name);
        Assert.Equal(5, settings.DegreeOfParallelism);
    }

    /// <summary>The backtest console (Console.StarterNew of this output folder) as a child process on 127.0.0.1.</summary>
    private sealed class BacktestConsole : IDisposable
    {
        private readonly StringBuilder output = new();
        private Process process;

        public string Output { get { lock (this.output) return this.output.ToString(); } }

        public static BacktestConsole Start(out int port)
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            var console = new BacktestConsole();
            var info = new ProcessStartInfo("dotnet") { RedirectStandardOutput = true, RedirectStandardError = true, WorkingDirectory = AppContext.BaseDirectory };
            foreach (var arg in new[] { Path.Combine(AppContext.BaseDirectory, "Console.StarterNew.dll"), "--address", "127.0.0.1", "--port", port.ToString() })
                info.ArgumentList.Add(arg);
            console.process = Process.Start(info)!;
            console.process.OutputDataReceived += (_, e) => { lock (console.output) console.output.AppendLine(e.Data); };
            console.process.ErrorDataReceived += (_, e) => { lock (console.output) console.output.AppendLine(e.Data); };
            console.process.BeginOutputReadLine();
            console.process.BeginErrorReadLine();
            WaitFor(() => console.Output.Contains("Waiting for a connection...") || console.process.HasExited, "the console to listen");
            Assert.False(console.process.HasExited, console.Output);
            return console;
        }

        public void Dispose()
        {
            if (!this.process.WaitForExit(20000))
                this.process.Kill(true);
            this.process.Dispose();
        }
    }
}
