/*
 * Lists candle periods from one minute to one month, each tagged with its short interval text
 * through a Description attribute.
 */
using System.ComponentModel;

namespace HyperliquidVendor;

public enum HyperliquidHistoryPeriod
{
    [Description("1m")]
    Min1,
    [Description("3m")]
    Min3,
    [Description("5m")]
    Min5,
    [Description("15m")]
    Min15,
    [Description("30m")]
    Min30,
    [Description("1h")]
    Hour1,
    [Description("2h")]
    Hour2,
    [Description("4h")]
    Hour4,
    [Description("8h")]
    Hour8,
    [Description("12h")]
    Hour12,
    [Description("1d")]
    Day1,
    [Description("1w")]
    Week1,
    /// <summary>
    /// Upper-case M here means month, while 1m above means minute, so these two texts differ only
    /// by letter case.
    /// </summary>
    [Description("1M")]
    Month1
}
