namespace ScalperPriceLadder.Columns;

using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Drawings.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

/// <summary>
/// Represents a base class for DOM columns cumulative levels related to the bid or ask values at the observed price level.
/// </summary>
internal abstract class CumulativeColumnBase : LevelColumnBase
{
    /// <summary>
    /// Occurs when the cumulative chart for the <see cref="LevelType"/> of this column should be shown.
    /// </summary>
    public event Action<RecentCumulativeLevelType> CumulativeLevelChanged;

    /// <summary>
    /// Occurs when <see cref="CumulativeToolPanel"/> should be shown.
    /// </summary>
    public event Action<RecentCumulativeLevelType> ShowCumulativeToolPanelClicked;

    /// <summary>
    /// Histogram mode makes Draw scan every row first for the min and max, which scale the data
    /// bars.
    /// </summary>
    public CumulativeColumnBase(ScalperGeneralSettings settings, Level2ModelBase scalperObject, bool isEmulatorBasedOrderDepthSource, IModifierKeys modifierKeys) : base(settings, scalperObject, isEmulatorBasedOrderDepthSource, modifierKeys)
    {
        this.CellHorisontalAllignment = ColumnCelllHorisontalAllignment.Center;
        this.ValueVisualisationType = ValueVisualisationType.Histogram;
        this.LastVisible = true;
        this.IsSupportedValueVisualisationSettings = true;
    }

    public override IEnumerable<NativeMenuItem> GetMenuItems()
    {
        // The base may return null, so the item list starts empty in that case and the two chart
        // entries are still added.
        var items = base.GetMenuItems()
            ?.ToList()
            ?? new List<NativeMenuItem>();
        items.AddRange(
            new List<NativeMenuItem>
            {
                new()
                {
                    Text = loc._(ColumnHelper.ShowCumulativeChart, null, ColumnHelper.LadderView),
                    Action = this.ShowCumulativeToolPanel
                },
                new()
                {
                    Text = loc._(ColumnHelper.ShowBothCumulativeCharts, null, ColumnHelper.LadderView),
                    Action = this.ShowBothCumulativeToolPanel
                },
            });
        return items;
    }

    private void ShowCumulativeToolPanel(NativeMenuItem item)
    {
        // Asks for a chart of this column's own level type only.
        this.CumulativeLevelChanged?.Invoke(this.LevelType);
    }

    private void ShowBothCumulativeToolPanel(NativeMenuItem item)
    {
        // Raises the tool panel event with Ask and Bid combined as flags, so one handler can open
        // both charts.
        this.ShowCumulativeToolPanelClicked?.Invoke(RecentCumulativeLevelType.Ask | RecentCumulativeLevelType.Bid);
    }
}
