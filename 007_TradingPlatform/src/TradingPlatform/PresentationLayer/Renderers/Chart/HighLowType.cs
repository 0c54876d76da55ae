/*
 * Reference price levels a chart can mark: current, previous, weekly and monthly highs, lows,
 * opens and middles, plus settlement prices and price limits. Values follow declaration order, so
 * inserting a member renumbers every member after it.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum HighLowType
    {
        None,
        High,
        Low,
        PrevClose,
        SettlementPrice,
        PrevSettlementPrice,
        TopPriceLimit,
        BottomPriceLimit,
        Open,
        PrevOpen,
        PrevHigh,
        PrevLow,
        WeekHigh,
        WeekLow,
        PrevWeekHigh,
        PrevWeekLow,
        MonthHigh,
        MonthLow,
        PrevMonthLow,
        PrevMonthHigh,
        Middle,
        PrevMiddle,
        WeekMiddle,
        MonthMiddle,
        PrevWeekMiddle,
        PrevMonthMiddle,
        WeekOpen,
        MonthOpen,
        PrevWeekOpen,
        PrevMonthOpen
    }
}
