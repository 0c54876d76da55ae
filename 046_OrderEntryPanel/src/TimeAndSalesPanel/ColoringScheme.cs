/*
 * Declares coloring schemes, two carrying Description text, and a three-state quote coloring type:
 * none, up or down.
 */
using System.ComponentModel;

namespace TimeAndSalesPanel;

public enum ColoringScheme
{
    BySymbolDefault,

    [Description("By aggressor flag")]
    ByAggressorFlag,

    [Description("By tick direction")]
    ByTickDirection,
}

public enum QuoteItemColoringType
{
    None,
    Up,
    Down
}
