/*
 * Names the two price sources, mark or last, for profit and loss, each with display text.
 */
using System.ComponentModel;

namespace KuCoinVendor.API;

public enum KuCoinPnLCalcualtionSource
{
    [Description("Mark price")]
    MarkPrice,

    [Description("Last price")]
    LastPrice
}
