using System.Reflection;
using TradingPlatform.BusinessLayer;

namespace Panels.Tests;

public class HistoryTasksTests
{
    private static readonly Assembly Panels = typeof(HistoryExporterPlugin.HistoryExporterPlugin).Assembly;

    private static void RunToEnd(ImportHistoryTask task)
    {
        var done = new ManualResetEventSlim();
        task.TaskStateChanged += s => { if (s is HistoryTaskStateEnum.Done or HistoryTaskStateEnum.Cancelled) done.Set(); };
        task.Start();
        Assert.True(done.Wait(TimeSpan.FromSeconds(60)));
        Assert.Equal(HistoryTaskStateEnum.Completed, task.TaskState);
    }

    [Fact]
    public void History_exporter_task_writes_the_symbols_bars_to_a_csv_file()
    {
        var symbol = OpsMarket.Vendor.AddSymbol("EXP" + Guid.NewGuid().ToString("N")[..6], 100, 101);
        var from = new DateTime(2024, 3, 4, 10, 0, 0, DateTimeKind.Utc);
        var request = new HistoryRequestParameters { Symbol = symbol, Aggregation = new HistoryAggregationTime(Period.MIN1, HistoryType.Last), FromTime = from, ToTime = from.AddMinutes(3) };
        string path = Path.Combine(Path.GetTempPath(), "panels-" + Guid.NewGuid().ToString("N"), "bars.csv");
        var file = (IHistoryDataReceiver)Activator.CreateInstance(Panels.GetType("HistoryExporterPlugin.ExportHistoryCsvFile")!, path, typeof(HistoryItemBar))!;

        RunToEnd(new ImportHistoryTask(new HistoryDataSymbolProvider(symbol, request), file));

        var lines = File.ReadAllLines(path);
        Assert.Equal(4, lines.Length);
        Assert.StartsWith("Time left;Time right;Open;High", lines[0]);
        Assert.StartsWith("2024-03-04 10:02:00.000;", lines[3]);
        Assert.Equal("102", lines[3].Split(';')[6]);
        Directory.Delete(Path.GetDirectoryName(path)!, true);
    }

    private sealed class Collected : IHistoryDataReceiver
    {
        public readonly List<IHistoryItem> Items = new();
        public void SaveHistory(HistoryHolder history) => this.Items.AddRange(history.History);
    }

    [Fact]
    public void History_import_from_file_reads_trades_of_a_csv_file_into_the_receiver()
    {
        string path = Path.Combine(Path.GetTempPath(), "panels-" + Guid.NewGuid().ToString("N") + ".csv");
        File.WriteAllLines(path, new[] { "Date/Time;Price;Volume", "2024-01-02 10:00:00;1.5;3", "2024-01-02 10:00:01;1.75;2" });
        var parser = Activator.CreateInstance(Panels.GetType("HistoryImportFromFileScreenPlugin.ImportHistoryCSVFileParser")!, true)!;
        parser.GetType().GetProperty("ResultPeriod")!.SetValue(parser, Period.TICK1);
        parser.GetType().GetProperty("ResultHistoryType")!.SetValue(parser, HistoryType.Last);
        parser.GetType().GetProperty("FilePath")!.SetValue(parser, path);
        var received = new Collected();

        RunToEnd(new ImportHistoryTask((IHistoryDataProvider)parser, received));

        Assert.Equal(new[] { 1.5, 1.75 }, received.Items.Cast<HistoryItemLast>().Select(i => i.Price));
        Assert.Equal(new DateTime(2024, 1, 2, 10, 0, 1), received.Items[1].TimeLeft);
        File.Delete(path);
    }
}
