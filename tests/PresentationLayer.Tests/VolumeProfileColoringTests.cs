using System.Drawing;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace PresentationLayer.Tests;

/// <summary>The profile contents' and cluster cells' custom level colouring (the repository's VolumeProfileColoring) and
/// the DOM model's recent cumulative levels (the repository's RecentCumulativeLevelsCalculator).</summary>
public class VolumeProfileColoringTests
{
    private const BindingFlags Any = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;

    private static object Call(object target, string name, params object[] args)
        => target.GetType().GetMethods(Any).Where(m => m.Name == name && m.GetParameters().Length == args.Length)
            .OrderBy(m => m.DeclaringType == target.GetType() ? 0 : 1).First().Invoke(target, args);

    // The cluster chart's cell colouring as its footprint makes it.
    private static object ClusterCellColouring()
        => typeof(VolumeProfileContentSettings).GetProperty("CUSTOM_CELL_COLOR_MANAGER", Any)!.GetValue(((VolumeProfileFootprint)Activator.CreateInstance(typeof(VolumeProfileFootprint), Any, null, new object[] { true }, null)!).GeneralContentSettings)!;

    [Fact]
    public void CellTakesTheColourOfTheHighestLevelItReaches()
    {
        var coloring = ClusterCellColouring();
        var items = (IList<SettingItem>)Call(coloring, "CreateSettings", null, null, null, null);
        items.First(i => i.Name == "{난낓}").Value = new SelectItem("", 1); // level type: percent of the maximum
        items.OfType<SettingItemClusterColoringLevel>().ElementAt(1).Value =
            new VolumeProfileCustomColoringLevel { IsChecked = true, Value = 50, LeftColor = Color.Red, RightColor = Color.Black };
        var args = new object[] { items, false };
        Call(coloring, "ApplySettings", args);

        Assert.True((bool)args[1]);
        Color Back(double value) => (Color)Call(coloring, "GetLevelColor", 0L, value, 100.0, 0);
        Assert.Equal(Color.Red.ToArgb(), Back(60).ToArgb());
        Assert.Equal(Color.Black.ToArgb(), ((dynamic)Call(coloring, "GetTextColor", 0L, 60.0, 100.0, 0)).Color.ToArgb());
        Assert.NotEqual(Color.Red.ToArgb(), Back(30).ToArgb()); // the 25 % level
        Assert.Equal(0, Back(10).A); // below all levels: no colour
    }

    private class NoTradeObjects : IShowInSpread
    {
        public ICollection<double> GetTradeObjectsPrices() => new List<double>();
    }

    // The DOM ladder's recent cumulative levels sum the volume traded at each price of its symbol.
    [Fact]
    public void DomModelSumsTheVolumeTradedAtEachPrice()
    {
        var symbol = TestMarket.AddSymbol("RCL");
        var model = new DOMDataModelBase(new NoTradeObjects()) { Symbol = symbol };
        var cache = typeof(DOMDataModelBase).GetProperty("RecentCumulativeLevelsCache", Any)!.GetValue(model)!;

        TestMarket.Vendor.PushLast(symbol.Id, 10.00);
        TestMarket.Vendor.PushLast(symbol.Id, 10.00);
        TestMarket.Vendor.PushLast(symbol.Id, 10.01);

        Assert.Equal(3.0, (double)Call(cache, "GetTotal", RecentCumulativeLevelType.Last));
        Call(cache, "ResetCache", RecentCumulativeLevelType.Last);
        Assert.Equal(0.0, (double)Call(cache, "GetTotal", RecentCumulativeLevelType.Last));
        model.Dispose();
    }

    // The time histogram's colouring of the Delta field (its "Total for each node" levels): a positive delta takes the
    // positive zone's level it reaches, a negative delta the negative zone's (the default levels: 50 % blue and red).
    [Fact]
    public void HistogramDeltaTakesTheLevelsOfItsSignsZone()
    {
        var manager = Activator.CreateInstance(typeof(VolumeProfileContentSettings).Assembly.GetType("TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Coloring.ColoringManager")!, true)!;
        manager.GetType().GetProperty("DataSource")!.SetValue(manager, VolumeAnalysisField.Delta);
        Color Back(double value) => ((SolidBrush)Call(manager, "GetBrush", 0L, value, 100.0, 0)).Color;

        Assert.Equal(Color.FromArgb(41, 98, 255).ToArgb(), Back(60).ToArgb());
        Assert.Equal(Color.FromArgb(239, 83, 80).ToArgb(), Back(-60).ToArgb());
    }
}
