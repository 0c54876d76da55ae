/*
 * The one price action pattern type: price pivot zone.
 */
using System.ComponentModel;

namespace PriceActionPlugin;

public enum PatternType
{
    [Description("Price pivot zone")]
    PricePivotZone
}
