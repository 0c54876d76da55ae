using System.Diagnostics.Metrics;
using System.Reflection;
using StrategyManagerPanel.TableItems;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace Panels.Tests;

/// <summary>A strategy for the strategies manager: logs its start and stop, counts its runs on its own meter (the
/// panel listens to "Strategy.&lt;key&gt;.&lt;id&gt;") and reports one metric of its own.</summary>
public sealed class ManagedTestStrategy : Strategy
{
    private Meter meter;

    public ManagedTestStrategy() => this.Name = "Managed test";

    protected override void OnRun()
    {
        this.meter ??= new Meter($"Strategy.{this.Key}.{this.Id}");
        this.meter.CreateCounter<long>("runs", description: "Runs").Add(1);
        this.Log("started");
    }

    protected override void OnStop() => this.Log("stopped");

    protected override List<StrategyMetric> OnGetMetrics() => [new() { Name = "Orders", FormattedValue = "0" }];
}

/// <summary>A strategy whose start fails.</summary>
public sealed class FailingTestStrategy : Strategy
{
    public FailingTestStrategy() => this.Name = "Failing test";

    protected override void OnRun() => throw new InvalidOperationException("no symbol chosen");
}

/// <summary>037's host in the program: records the commands a panel sends (opening another panel) and answers the rest
/// as the headless application does.</summary>
public class CommandRecorder : DispatchProxy
{
    public IApplication Inner;
    public readonly List<ApplicationCommand> Commands = new();

    protected override object Invoke(MethodInfo targetMethod, object[] args)
    {
        if (targetMethod.Name == nameof(IApplication.SendCommand))
        {
            lock (this.Commands)
                this.Commands.Add((ApplicationCommand)args[0]);
            return null;
        }
        return targetMethod.Invoke(this.Inner, args);
    }
}

public class StrategyManagerPanelTests : IDisposable
{
    private readonly StrategyManagerPanel.StrategyManagerPanel panel;

    public StrategyManagerPanelTests()
    {
        _ = TestMarket.Connection;   // the core is initialized
        this.panel = TablePanelHost.Open<StrategyManagerPanel.StrategyManagerPanel>("StrategyManagerPanel");
    }

    public void Dispose()
    {
        foreach (var strategy in Core.Instance.Strategies.Created.Where(s => s is ManagedTestStrategy or FailingTestStrategy))
        {
            strategy.Stop();
            Core.Instance.Strategies.DeleteStrategy(strategy);
        }
        this.panel.Dispose();
    }

    private static StrategyInfo Info<T>() => Core.Instance.Strategies.All.Single(i => i.Type == typeof(T));

    private TableRow Row(Strategy strategy) => this.panel.Table.RowsArray.SingleOrDefault(r => (r.item as StrategyTableItem)?.StrategyWrapper.Strategy == strategy);

    private void Click(TableRow row, int column)
        => ((Table.ButtonClickedItemHandler)typeof(Table).GetField("buttonClickedItemHandler", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(this.panel.Table)!)(row.item, column);

    private Table Field(string name) => (Table)typeof(StrategyManagerPanel.StrategyManagerPanel).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(this.panel)!;

    // a row the table is still adding may have no item yet (read as no value)
    private static List<object> Column(Table table, int column) => table.RowsArray.Select(r => r?.item?.GetCellValue(column).value).ToList();

    private Strategy RunByButton(StrategyInfo info)
    {
        var strategy = Core.Instance.Strategies.CreateStrategy(info);
        this.Click(this.Row(strategy), StrategyTableItem.ACTION_COLUMN_ID);
        Assert.True(SpinWait.SpinUntil(() => strategy.State != StrategyState.NotStarted && strategy.State != StrategyState.Launching, 60000));
        return strategy;
    }

    [Fact]
    public void Add_strategy_opens_the_strategies_lookup_and_its_choice_becomes_a_row()
    {
        var recorder = DispatchProxy.Create<IApplication, CommandRecorder>();
        var headless = Application.Instance;
        ((CommandRecorder)(object)recorder).Inner = headless;
        var instance = typeof(Application).GetProperty(nameof(Application.Instance))!;
        instance.SetValue(null, recorder);
        try
        {
            var add = typeof(StrategyManagerPanel.StrategyManagerPanel).GetField("addStrategyToolbarItem", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(this.panel)!;
            ((Action<ToolBarRendererBaseItem>)typeof(ToolBarRendererBaseItem).GetField("OnMouseClick", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(add)!)((ToolBarRendererBaseItem)add);
        }
        finally
        {
            instance.SetValue(null, headless);
        }

        var open = Assert.IsType<ApplicationCommandOpenPlugin>(Assert.Single(((CommandRecorder)(object)recorder).Commands));
        Assert.Equal("StrategiesLookupPlugin", open.Name);
        // the lookup hands the chosen strategy to the callback it was opened with
        ((Action<StrategyInfo>)open.Parameters.GetParam("CALLBACK"))(Info<ManagedTestStrategy>());

        TableRow row = null;
        Assert.True(SpinWait.SpinUntil(() => (row = Core.Instance.Strategies.Created.OfType<ManagedTestStrategy>().Select(this.Row).FirstOrDefault(r => r != null)) != null, 60000));
        Assert.Equal("Managed test", row.item.GetCellValue(StrategyTableItem.NAME_COLUMN_ID).value);
        Assert.Equal("Run", row.item.GetCellValue(StrategyTableItem.ACTION_COLUMN_ID).value);
    }

    [Fact]
    public void The_action_button_runs_and_stops_the_strategy_and_the_row_shows_its_state()
    {
        var strategy = this.RunByButton(Info<ManagedTestStrategy>());
        var row = this.Row(strategy);

        Assert.Equal(StrategyState.Running, strategy.State);
        Assert.Equal(StrategyState.Running, row.item.GetCellValue(StrategyTableItem.STATUS_COLUMN_ID).value);
        Assert.Equal("Stop", row.item.GetCellValue(StrategyTableItem.ACTION_COLUMN_ID).value);

        this.Click(row, StrategyTableItem.ACTION_COLUMN_ID);
        Assert.True(SpinWait.SpinUntil(() => strategy.State == StrategyState.Stopped, 60000));
        Assert.Equal(StrategyState.Stopped, row.item.GetCellValue(StrategyTableItem.STATUS_COLUMN_ID).value);
    }

    [Fact]
    public void The_selected_strategy_shows_its_logs_and_its_metrics_with_those_of_its_meter()
    {
        var strategy = this.RunByButton(Info<ManagedTestStrategy>());

        this.panel.Table.SelectRow(this.Row(strategy).item.ItemId);
        var logs = this.Field("logTable");
        Assert.True(SpinWait.SpinUntil(() => Column(logs, LogTableItem.MESSAGE_COLUMN_INDEX).Contains("started"), 60000));

        // the selection fills the metrics in the background; the panel's timer rebuilds them on every second tick
        var metrics = this.Field("metricsTable");
        List<(object, object)> Metrics() => metrics.RowsArray.Select(r => (r.item.GetCellValue(0).value, r.item.GetCellValue(1).value)).ToList();
        Assert.True(SpinWait.SpinUntil(() => Metrics().Count == 2, 60000));
        this.panel.OnAsyncTimer();
        this.panel.OnAsyncTimer();
        Assert.Equal([("Orders", "0"), ("Runs", "1")], Metrics());

        // a new line of the selected strategy comes in as it is written
        this.Click(this.Row(strategy), StrategyTableItem.ACTION_COLUMN_ID);
        Assert.True(SpinWait.SpinUntil(() => Column(logs, LogTableItem.MESSAGE_COLUMN_INDEX).Contains("stopped"), 60000));
    }

    [Fact]
    public void The_remove_button_deletes_a_stopped_strategy_but_not_a_running_one()
    {
        var strategy = this.RunByButton(Info<ManagedTestStrategy>());

        this.Click(this.Row(strategy), StrategyTableItem.REMOVE_COLUMN_ID);
        Thread.Sleep(200);
        Assert.Contains(strategy, Core.Instance.Strategies.Created);

        strategy.Stop();
        this.Click(this.Row(strategy), StrategyTableItem.REMOVE_COLUMN_ID);   // confirmed: Yes
        Assert.True(SpinWait.SpinUntil(() => this.Row(strategy) == null, 60000));
        Assert.DoesNotContain(strategy, Core.Instance.Strategies.Created);
    }

    [Fact]
    public void Instances_of_one_strategy_are_numbered_and_a_freed_number_is_given_again()
    {
        var created = Enumerable.Range(0, 3).Select(_ => Core.Instance.Strategies.CreateStrategy(Info<ManagedTestStrategy>())).ToList();
        Assert.Equal(["Managed test", "Managed test (2)", "Managed test (3)"], created.Select(s => this.Row(s).item.GetCellValue(0).value));

        Core.Instance.Strategies.DeleteStrategy(created[1]);
        var next = Core.Instance.Strategies.CreateStrategy(Info<ManagedTestStrategy>());
        Assert.Equal("Managed test (2)", this.Row(next).item.GetCellValue(0).value);
    }

    [Fact]
    public void A_strategy_whose_start_fails_is_stopped_and_its_error_shows_in_its_logs()
    {
        var strategy = Core.Instance.Strategies.CreateStrategy(Info<FailingTestStrategy>());
        this.panel.Table.SelectRow(this.Row(strategy).item.ItemId);

        this.Click(this.Row(strategy), StrategyTableItem.ACTION_COLUMN_ID);

        Assert.True(SpinWait.SpinUntil(() => strategy.State == StrategyState.Stopped, 60000));
        Assert.Equal("Run", this.Row(strategy).item.GetCellValue(StrategyTableItem.ACTION_COLUMN_ID).value);
        Assert.True(SpinWait.SpinUntil(() => Column(this.Field("logTable"), LogTableItem.MESSAGE_COLUMN_INDEX).Contains("no symbol chosen"), 60000));
    }

    [Fact]
    public void The_view_popup_shows_and_hides_the_logs_and_metrics_tables()
    {
        var popup = PanelTests.Open<StrategyManagerPanel.AdditionalScreens.StrategyManagerModePopupScreen>("StrategyManagerModePopupScreen", new PluginParameters("PARAMETER", this.panel));
        var browser = (Headless)(object)popup.Window.Browser;
        Assert.Contains(browser.Updates, u => u.Id.StartsWith("logs") && u.Action == HtmlAction.SetChecked && u.Value == "True");

        Headless.Raise(popup.Window.Browser, browser.Handlers.Keys.Single(k => k.Id.StartsWith("logs") && k.Event == "change").Id, "change", false);

        Assert.False(this.panel.IsLogsTableVisible);
        Assert.True(this.panel.IsMetricsTableVisible);
    }

    [Fact]
    public void A_panel_opened_later_lists_the_strategies_created_before()
    {
        var strategy = Core.Instance.Strategies.CreateStrategy(Info<ManagedTestStrategy>());

        var other = TablePanelHost.Open<StrategyManagerPanel.StrategyManagerPanel>("StrategyManagerPanel");

        var row = Assert.Single(other.Table.RowsArray, r => (r.item as StrategyTableItem)?.StrategyWrapper.Strategy == strategy);
        Assert.Equal(StrategyState.NotStarted, row.item.GetCellValue(StrategyTableItem.STATUS_COLUMN_ID).value);
        other.Dispose();
    }
}
