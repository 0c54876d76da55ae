/*
 * Lists three copy-trading algorithm kinds, each with a readable label in its Description
 * attribute.
 */
using System.ComponentModel;

namespace LocalCopyTradingPanel.Misc;

public enum CopyTradingAlgorithmType
{
    [Description("Requests copying")]
    RequestCopying,
    [Description("Portfolio copying")]
    PortfolioCopying,
    [Description("Position copying")]
    PositionCopying
}
