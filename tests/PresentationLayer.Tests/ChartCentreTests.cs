using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace PresentationLayer.Tests;

/// <summary>Pieces of the chart's centre: scale conversion between relative and log, cluster merging, session assignments.</summary>
public class ChartCentreTests
{
    [Fact]
    public void ScaleTypeChangeKeepsThePriceShown()
    {
        var relative = new ChartSeriesRelativeDataConverter { BasisValue = 200 };
        var log = new ChartSeriesLogDataConverter { BasisValue = 200 };

        double shownRelative = relative.Calculate(250);
        Assert.Equal(25, shownRelative, 6);
        double shownLog = ChartSeriesDataConverter.Convert(shownRelative, relative, log);
        Assert.Equal(250, log.Revert(shownLog), 6);
    }

    [Fact]
    public void ClusterLevelsMergeIntoCoarserSteps()
    {
        var data = new VolumeAnalysisData
        {
            PriceLevels = new Dictionary<double, VolumeAnalysisItem>
            {
                [100.0] = new VolumeAnalysisItem { Volume = 1, BuyVolume = 1 },
                [100.5] = new VolumeAnalysisItem { Volume = 2, SellVolume = 2 },
                [101.0] = new VolumeAnalysisItem { Volume = 4, BuyVolume = 4 },
            },
        };

        var merged = new ClusterProcessor(data, 0.5).CreateAggregatedSnapshot(2).PriceLevels;

        Assert.Equal(new[] { 100.0, 101.0 }, merged.Keys.OrderBy(k => k));
        Assert.Equal(3, merged[100.0].Volume);
        Assert.Equal(4, merged[101.0].Volume);
    }

    [Fact]
    public void SymbolAssignmentWinsOverConnectionAssignment()
    {
        var assignments = new CustomSessionsAssignments();
        var told = new List<EntityLifecycle>();
        assignments.Updated += (_, e) => told.Add(e.Lifecycle);

        var byConnection = new CustomSessionsAssignment("c1") { ConnectionId = "conn" };
        var bySymbol = new CustomSessionsAssignment("c2") { ConnectionId = "conn", SymbolId = "ES" };
        assignments.Add(byConnection);
        assignments.Add(bySymbol);
        Core.Instance.CustomSessions.Add(new CustomSessionsContainer("Night", new TradingPlatform.BusinessLayer.TimeZone(), Array.Empty<CustomSession>(), "c2"));

        Assert.Equal("c2", assignments.Find("conn", null, "ES")?.Id);
        assignments.Delete(bySymbol.UniqueId);
        Assert.Null(assignments.Find("conn", null, "ES"));
        Assert.Equal(new[] { EntityLifecycle.Added, EntityLifecycle.Added, EntityLifecycle.Removed }, told);
    }

    // A rounded plate with a gradient fill and no size (a collapsed item) draws nothing, and painting goes on.
    [Fact]
    public void A_gradient_plate_of_no_size_draws_nothing()
    {
        var draw = typeof(ChartSeriesRelativeDataConverter).Assembly.GetType("DrawingHelpers.GraphicsDrawingExtensions", true)!
            .GetMethods(System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic)
            .Single(m => m.Name == "DrawRoundedRectangle" && m.GetParameters().Length == 13 && m.GetParameters()[4].ParameterType == typeof(System.Drawing.Color));
        using var bitmap = new System.Drawing.Bitmap(50, 50);
        using var graphics = System.Drawing.Graphics.FromImage(bitmap);
        using var pen = new System.Drawing.Pen(System.Drawing.Color.Black);

        draw.Invoke(null, [graphics, new System.Drawing.Rectangle(10, 10, 0, 20), 3, "", System.Drawing.Color.Red, System.Drawing.Color.Blue, System.Drawing.Color.Black, pen, false, null, null, false, false]);

        Assert.Equal(0, bitmap.GetPixel(10, 15).A);
    }
}
