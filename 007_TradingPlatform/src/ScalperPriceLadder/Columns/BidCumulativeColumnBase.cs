/*
 * Supplies the bid side of the cumulative ladder column. Both the per-price cell values and the
 * header total come from the emulator-based helper's recent cumulative levels cache, keyed by
 * price and by the Bid level type. LevelColumnBase.Draw calls GetData for each ladder row, and
 * OnThemeChanged sets this column's two own brushes before the base theme handler runs.
 */
namespace ScalperPriceLadder.Columns;

using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

/// <summary>
/// Represents a base class for bid cumulative columns.
/// Shows total bid value, as well as bid values for each price level.
/// </summary>
internal class BidCumulativeColumnBase : CumulativeColumnBase
{
    /// <summary>
    /// The total is read from the cache on every get, so it is never stored in this column.
    /// </summary>
    public override double TotalValue => this.EmulatorBasedHelper.RecentCumulativeLevelsCache.GetTotal(this.LevelType);

    /// <summary>
    /// Uses plain double.ToString, not the quantity formatter that Draw uses for the cells.
    /// </summary>
    public override string TotalText => this.TotalValue.ToString();

    public BidCumulativeColumnBase(ScalperGeneralSettings settings, Level2ModelBase scalperObject, bool isEmulatorBasedOrderDepthSource, IModifierKeys modifierKeys) : base(settings, scalperObject, isEmulatorBasedOrderDepthSource, modifierKeys)
    {
        this.AllowCustomizeForeColor = false; // Forecolor is used to highlight data item with changed level value.
        // This overrides the false that the LevelColumnBase constructor sets, because the base
        // constructor runs first.
        this.EnabledTotal = true;
    }

    public override string ColumnId => ColumnIdHelper.BidColumnId;

    public override void Localize()
    {
        base.Localize();
        this.DefaultHeaderText = loc._(ColumnHelper.BidCumulativeColumnName, null, ColumnHelper.BidCumulativeColumnDesc);
    }

    public override RecentCumulativeLevelType LevelType => RecentCumulativeLevelType.Bid;

    public override double GetData(double price)
    {
        // A price with no cache entry yields 0, and Draw leaves a 0 row empty.
        if (this.EmulatorBasedHelper.RecentCumulativeLevelsCache.TryGetEntry(price, out var data))
        {
            return data.Bid.Cumulative;
        }

        return 0;
    }

    public override void OnThemeChanged()
    {
        // The theme's sell color replaces any back color loaded through Settings.
        this.locSecondaryTextBrush.Color = Application.Instance.Themes.SelectedTheme.SellColor;
        this.primaryTextBrush.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        base.OnThemeChanged();
    }

    /// <summary>
    /// The row index is ignored, so every row gets the same default text brush. Draw casts this
    /// brush to SolidBrush.
    /// </summary>
    protected override Brush GetForeBrush(int rowIndex)
    {
        return this.primaryTextBrush.Brush;
    }
}
