using TradingPlatform.BusinessLayer;

namespace PolygonVendor;

/// <summary>What keeps a symbol's day bar up to date from live quotes, trades and marks: each returns the changed day
/// bar, or null when nothing changed.</summary>
internal interface IDayBarUpdate
{
    DayBar ProcessQuote(Quote quote);

    DayBar ProcessLast(Last last);

    DayBar ProcessMark(Mark mark);
}
