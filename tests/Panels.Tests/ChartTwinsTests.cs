using System.Drawing;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace Panels.Tests;

// 007's chart classes in place of the ones written for them (h/chart20), on the VWAP tests' headless chart.
public class ChartTwinsTests
{
    private static Chart OpenChart(string symbol) =>
        (Chart)typeof(VwapChartTests).GetMethod("OpenChart", BindingFlags.NonPublic | BindingFlags.Static)!.Invoke(null, [VwapTestVendor.Symbol(symbol)])!;

    private static void Draw(Chart chart) =>
        typeof(VwapChartTests).GetMethod("Draw", BindingFlags.NonPublic | BindingFlags.Static)!.Invoke(null, [chart, Color.Red]);

    private static object Get(object owner, string name) =>
        owner.GetType().GetProperty(name, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(owner)
        ?? owner.GetType().GetField(name, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(owner)!;

    // A long price-targets drawing (entry 100, TP 101, SL 98) over bars that all span 99 to 101.5: its measurements find
    // the take profit hit on the entry bar (the up area's crossed part there), the risk/reward 0.5 and the labels of the
    // extended view.
    [Fact]
    public void Price_targets_drawing_finds_the_take_profit_hit_and_labels_its_risk_reward() => ChartPanelClassTests.Branded(() =>
    {
        var chart = OpenChart("PT1");
        var tool = (PriceTargetsDataCacheTool)DataCacheTool.Create(DrawingType.PriceTargets);
        tool.Symbol = chart.Model.Symbol;
        var data = chart.MainCashItemSeries.CashItem.historicalData;
        double[] prices = [100, 100, 98, 101];
        for (int i = 0; i < 4; i++)
        {
            tool.Points[i][0] = data[i == 1 ? 5 : 20, SeekOriginHistory.End].TicksLeft;
            tool.Points[i][1] = prices[i];
        }
        tool.GetType().GetProperty("LabelView", BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(tool, 4); // Extended
        tool.GetType().GetProperty("EnableAlwaysShowStats", BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(tool, true);
        chart.Drawings.Add(tool);
        var view = Assert.Single(chart.ToolsRenderer.AllTools, v => v.dataCacheTool == tool);

        Draw(chart);

        var targets = Get(view, "priceTargetsView");
        var up = Get(targets, "UpArea");
        var down = Get(targets, "DownArea");
        Assert.True((bool)up.GetType().GetMethod("LimitationsReached")!.Invoke(up, null)!);
        Assert.False((bool)down.GetType().GetMethod("LimitationsReached")!.Invoke(down, null)!);
        var target = (Rectangle)Get(up, "TargetRectangle");
        var crossed = (Rectangle)Get(up, "CrossRectangle");
        Assert.True(crossed.Left > target.Left && crossed.Right < target.Right && crossed.Y == target.Y && crossed.Height == target.Height);
        Assert.Equal(chart.MainWindow.CoordinatesConverter.GetChartY(101), target.Top, 1.0);
        Assert.Contains("0.5", (string)Get(targets, "LabelMiddleText"));
        Assert.Contains(tool.Symbol.FormatPrice(101), (string)Get(targets, "LabelUpperText"));
        Assert.Contains(tool.Symbol.FormatPrice(98), (string)Get(targets, "LabelLowerText"));
    });
}
