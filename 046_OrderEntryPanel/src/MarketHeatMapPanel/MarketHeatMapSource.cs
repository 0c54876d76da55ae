/*
 * What the heat map measures, percent change or volume, with Description labels.
 */
using System.ComponentModel;

namespace MarketHeatMapPanel;

internal enum MarketHeatMapSource
{
    [Description("Change, %")] Change = 0,
    [Description("Volume")] Volume = 1
}
