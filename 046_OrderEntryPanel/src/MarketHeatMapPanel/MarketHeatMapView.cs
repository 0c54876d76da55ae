/*
 * The two heat map layouts, cells or treemap, with Description labels.
 */
using System.ComponentModel;

namespace MarketHeatMapPanel;

internal enum MarketHeatMapView
{
    [Description("Cells")] Cells = 0,
    [Description("Treemap")] Treemap = 1
}
