/*
 * Lookup tables that translate platform values into Bybit API values: the Unix epoch, the list of
 * category keys, the candle periods and open-interest periods the API accepts, and the categories
 * that carry open interest. The period maps and the category set are expression-bodied properties,
 * so each read builds a new collection and a change made to one result never reaches later reads.
 */
using System;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace BybitV5Vendor;

class BybitV5Definitions
{
    /// <summary>
    /// Builds the UTC epoch on each read; the extension IsUnixDefault compares dates against it.
    /// </summary>
    internal static DateTime UnixDefaultTime => new(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

    /// <summary>
    /// Categories is a plain static array field, unlike the properties below, so an element written
    /// through it is seen by every later reader.
    /// </summary>
    internal static string[] Categories = [BybitV5Keys.LinearCategory, BybitV5Keys.InverseCategory, BybitV5Keys.SpotCategory, BybitV5Keys.OptionCategory, BybitV5Keys.SpreadCategory, BybitV5Keys.UnifiedCategory, BybitV5Keys.SdexCategory];

    /// <summary>
    /// ToBybitCandlePeriod in the extensions looks periods up here; a period missing from these 13
    /// entries makes it throw.
    /// </summary>
    internal static Map<Period, BybitV5API.API.BybitCandlePeriod> SupportedPeriods => new()
    {
        { Period.MIN1, BybitV5API.API.BybitCandlePeriod.Min1 },
        { Period.MIN3, BybitV5API.API.BybitCandlePeriod.Min3 },
        { Period.MIN5, BybitV5API.API.BybitCandlePeriod.Min5 },
        { Period.MIN15, BybitV5API.API.BybitCandlePeriod.Min15 },
        { Period.MIN30, BybitV5API.API.BybitCandlePeriod.Min30 },
        { Period.HOUR1, BybitV5API.API.BybitCandlePeriod.Hour1 },
        { Period.HOUR2, BybitV5API.API.BybitCandlePeriod.Hour2 },
        { Period.HOUR4, BybitV5API.API.BybitCandlePeriod.Hour4 },
        { Period.HOUR6, BybitV5API.API.BybitCandlePeriod.Hour6 },
        { Period.HOUR12, BybitV5API.API.BybitCandlePeriod.Hour12 },
        { Period.DAY1, BybitV5API.API.BybitCandlePeriod.Day1 },
        { Period.WEEK1, BybitV5API.API.BybitCandlePeriod.Week1 },
        { Period.MONTH1, BybitV5API.API.BybitCandlePeriod.Month1 },
    };

    /// <summary>
    /// Only six periods appear here, starting at MIN5, so MIN1, HOUR2 or WEEK1, for example, have
    /// no open-interest equivalent and TryGetBybitOpenInterestPeriod returns false for them.
    /// </summary>
    internal static Map<Period, BybitV5API.API.BybitOpenInterestPeriod> SupportedOpenInterestPeriods => new()
    {
        { Period.MIN5, BybitV5API.API.BybitOpenInterestPeriod.Min5 },
        { Period.MIN15, BybitV5API.API.BybitOpenInterestPeriod.Min15 },
        { Period.MIN30, BybitV5API.API.BybitOpenInterestPeriod.Min30 },
        { Period.HOUR1, BybitV5API.API.BybitOpenInterestPeriod.Hour1 },
        { Period.HOUR4, BybitV5API.API.BybitOpenInterestPeriod.Hour4 },
        { Period.DAY1, BybitV5API.API.BybitOpenInterestPeriod.Day1 },
    };

    internal static HashSet<BybitV5API.API.BybitCategory> SupportedCategoriesWithOpenInterest => [BybitV5API.API.BybitCategory.Linear, BybitV5API.API.BybitCategory.Inverse];
}
