using System.Xml.Linq;
using HistoricalSymbolsManagerScreenPlugin;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.History.Storage;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using static Panels.Tests.CustomSessionsManagerTests;

namespace Panels.Tests;

/// <summary>The historical symbols screen: the history a historical symbol stores, per aggregation, and its removal.</summary>
public class HistoricalSymbolsManagerTests
{
    private static readonly DateTime From = new(2024, 3, 4, 10, 0, 0, DateTimeKind.Utc);

    /// <summary>A historical symbol added while the screen is open (the screen selects it), stored in a file of its own folder.</summary>
    private static (HistoricalSymbolsManagerScreenPlugin.HistoricalSymbolsManagerScreenPlugin, HistoricalSymbol) OpenWithNewSymbol()
    {
        var screen = TablePanelHost.Open<HistoricalSymbolsManagerScreenPlugin.HistoricalSymbolsManagerScreenPlugin>("HistoricalSymbolsManagerScreenPlugin");
        string id = "HIS" + Guid.NewGuid().ToString("N")[..6];
        var symbol = new HistoricalSymbol();
        symbol.FromXElement(new XElement("HistoricalSymbol", new XElement("Id", id), new XElement("Name", id)), null);
        symbol.SetLocalStoragePath(Path.Combine(Path.GetTempPath(), "h-sessions-" + id, "Symbol"));
        Core.Instance.AddHistoricalSymbol(symbol);
        return (screen, symbol);
    }

    /// <summary>"Import from symbol": the task setup's callback imports the source's bars into the selected historical symbol.</summary>
    private static void Import(HistoricalSymbolsManagerScreenPlugin.HistoricalSymbolsManagerScreenPlugin screen, Symbol source, int minutes)
    {
        var open = Opened(() => Get<NativeMenuItem>(screen, "importFromSymbol").ExecuteAction());
        Assert.Equal("TaskSetupPlugin", open.Name);
        open.Parameters.GetValue<Action<HistoryRequestParameters>>("CALLBACK")(new HistoryRequestParameters
        {
            Symbol = source,
            Aggregation = new HistoryAggregationTime(Period.MIN1, HistoryType.Last),
            FromTime = From,
            ToTime = From.AddMinutes(minutes),
        });
    }

    [Fact]
    public void Imported_history_is_listed_per_aggregation_and_removing_the_row_removes_it()
    {
        var (screen, symbol) = OpenWithNewSymbol();
        var table = Get<Table>(screen, "table");
        Import(screen, OpsMarket.Vendor.AddSymbol("SRC" + symbol.Id, 100, 101), 3);

        Assert.True(SpinWait.SpinUntil(() => table.RowsArray.Count == 1, 60000));
        var row = (AvaliableHistoryDataTableItem)table.RowsArray[0].item;
        Assert.Equal(From, row.DateHistoryInterval.From);
        Assert.Equal(From.AddMinutes(3), row.DateHistoryInterval.To);
        Assert.True(SpinWait.SpinUntil(() => row.GetCellValue(3).value is long, 60000));
        Assert.Equal(symbol.GetInfo(new HistoryDescription(symbol.Id, row.Aggregation)).ItemsCount, row.GetCellValue(3).value);

        table.SelectRow(row.ItemId);
        Get<NativeMenuItem>(screen, "removeSelectedHistoryMenuItem").ExecuteAction();

        Assert.True(SpinWait.SpinUntil(() => symbol.GetInfo(new HistoryDescription(symbol.Id, row.Aggregation)).ItemsCount == 0, 60000));
        Assert.True(SpinWait.SpinUntil(() => table.RowsArray.Count == 0, 60000));
        Core.Instance.RemoveHistoricalSymbol(symbol);
    }

    [Fact]
    public void Removing_a_time_range_keeps_the_history_outside_it()
    {
        var (screen, symbol) = OpenWithNewSymbol();
        Import(screen, OpsMarket.Vendor.AddSymbol("SRC" + symbol.Id, 100, 101), 10);
        var description = new HistoryDescription(symbol.Id, new HistoryAggregationTime(Period.MIN1, HistoryType.Last));
        Assert.True(SpinWait.SpinUntil(() => symbol.GetInfo(description).ItemsCount > 0, 60000));
        long before = symbol.GetInfo(description).ItemsCount;

        var open = Opened(() => Get<NativeMenuItem>(screen, "removeSelectedTimeRangeMenuItem").ExecuteAction());
        open.Parameters.GetValue<Action<HistoryRequestParameters>>("CALLBACK")(new HistoryRequestParameters
        {
            Aggregation = description.Aggregation,
            FromTime = From.AddMinutes(2),
            ToTime = From.AddMinutes(5),
        });

        Assert.True(SpinWait.SpinUntil(() => symbol.GetInfo(description).ItemsCount < before, 60000));
        var left = symbol.GetInfo(description).StoredIntervals;
        Assert.Equal(new[] { From, From.AddMinutes(5) }, left.Select(i => i.From));
        Core.Instance.RemoveHistoricalSymbol(symbol);
    }

    [Fact]
    public void A_time_range_is_removed_from_the_symbol_the_dialog_was_opened_for()
    {
        var (screen, symbol) = OpenWithNewSymbol();
        Import(screen, OpsMarket.Vendor.AddSymbol("SRC" + symbol.Id, 100, 101), 10);
        var description = new HistoryDescription(symbol.Id, new HistoryAggregationTime(Period.MIN1, HistoryType.Last));
        Assert.True(SpinWait.SpinUntil(() => symbol.GetInfo(description).ItemsCount > 0, 60000));
        long before = symbol.GetInfo(description).ItemsCount;
        var open = Opened(() => Get<NativeMenuItem>(screen, "removeSelectedTimeRangeMenuItem").ExecuteAction());

        // another symbol is added, and so selected, before the dialog is confirmed
        var (_, other) = OpenWithNewSymbol();
        Import(screen, OpsMarket.Vendor.AddSymbol("SRC" + other.Id, 100, 101), 10);
        var otherDescription = new HistoryDescription(other.Id, description.Aggregation);
        Assert.True(SpinWait.SpinUntil(() => other.GetInfo(otherDescription).ItemsCount > 0, 60000));
        long otherBefore = other.GetInfo(otherDescription).ItemsCount;
        open.Parameters.GetValue<Action<HistoryRequestParameters>>("CALLBACK")(new HistoryRequestParameters
        {
            Aggregation = description.Aggregation,
            FromTime = From.AddMinutes(2),
            ToTime = From.AddMinutes(5),
        });

        Assert.True(SpinWait.SpinUntil(() => symbol.GetInfo(description).ItemsCount < before, 30000));
        Assert.Equal(otherBefore, other.GetInfo(otherDescription).ItemsCount);
        Core.Instance.RemoveHistoricalSymbol(symbol);
        Core.Instance.RemoveHistoricalSymbol(other);
    }

    [Fact]
    public void Record_real_time_stores_the_quotes_that_arrive_while_it_runs()
    {
        var (screen, symbol) = OpenWithNewSymbol();
        var source = OpsMarket.Vendor.AddSymbol("REC" + symbol.Id, 100, 101);
        var aggregation = new HistoryAggregationTick(HistoryType.BidAsk);
        var open = Opened(() => Get<NativeMenuItem>(screen, "menuItemRecordQuotes").ExecuteAction());
        var now = Core.Instance.TimeUtils.DateTimeUtcNow;
        open.Parameters.GetValue<Action<HistoryRequestParameters>>("CALLBACK")(new HistoryRequestParameters { Symbol = source, Aggregation = aggregation, FromTime = now, ToTime = now.AddSeconds(1.5) });

        Thread.Sleep(300);
        OpsMarket.Vendor.Quote(source.Id, 100.5, 101.5);

        var description = new HistoryDescription(symbol.Id, aggregation);
        Assert.True(SpinWait.SpinUntil(() => symbol.GetInfo(description).ItemsCount == 1, 60000));
        Core.Instance.RemoveHistoricalSymbol(symbol);
    }
}
