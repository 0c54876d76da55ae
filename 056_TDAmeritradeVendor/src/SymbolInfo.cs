/*
 * Parses a futures symbol name with a pattern from a.symInf into root, month code and two-digit
 * year. It then builds an expiration date from the Friday at index 2 of those found in that month,
 * using the current century. Month letters map through the fixed table in GetMonthNumberBySymbol,
 * and any other letter gives 0.
 */
using System.Text.RegularExpressions;
using TradingPlatform.BusinessLayer;

namespace TDAmeritradeVendor;

internal static class SymbolInfo
{
    private static readonly Regex m_symbolInfoRegex = new(
        pattern: a.symInf.symInfPattern,
        options: RegexOptions.Compiled | RegexOptions.Singleline);

    public static FutureInformation? Parse(string name)
    {
        Match parsedSymbol = m_symbolInfoRegex.Match(input: name);

        // A name that does not match yields null instead of a partial result.
        if (parsedSymbol.Success is false)
        {
            return null;
        }

        FutureInformation symbolInfo = new()
        {
            IsContinuous = false,
            FullName = name,
            Root = parsedSymbol.Groups[a.symInf.root].Value
        };

        // Keeps the century of the current UTC year and adds the parsed digits. For example, a
        // current year of C + 31 with group "07" gives C + 7, which is earlier than now, because
        // the result is never moved into the next century.
        int currentYear = Core.Instance.TimeUtils.DateTimeUtcNow.Year - Core.Instance.TimeUtils.DateTimeUtcNow.Year % 100 +
                          int.Parse(s: parsedSymbol.Groups[a.symInf.year].Value);

        // An unrecognized month code gives 0, which makes the DateTime constructor below throw
        // ArgumentOutOfRangeException.
        int currentMonth = GetMonthNumberBySymbol(monthAbbrevation: parsedSymbol.Groups[a.symInf.month].Value);

        // Starts from the first day of the month and takes the Friday at index 2 of those returned
        // for it.
        symbolInfo.ExpirationDate = new DateTime(year: currentYear, month: currentMonth, day: 1).GetDaysOfWeekForCurrMonth(
            DayOfWeek.Friday).ElementAt(index: 2);

        return symbolInfo;
    }

    public static int GetMonthNumberBySymbol(string monthAbbrevation)
    {
        switch (monthAbbrevation)
        {
            case "F":
                return 1;
            case "G":
                return 2;
            case "H":
                return 3;
            case "J":
                return 4;
            case "K":
                return 5;
            case "M":
                return 6;
            case "N":
                return 7;
            case "Q":
                return 8;
            case "U":
                return 9;
            case "V":
                return 10;
            case "X":
                return 11;
            case "Z":
                return 12;
            default:
                return 0;
        }
    }

    public static readonly IEnumerable<string> Months = new[]
    {
        a.symInf.ndx, a.symInf.svr, a.symInf.mt, a.symInf.rl, a.symInf.es, a.symInf.zt, a.symInf.tf,
        a.symInf.zf, a.symInf.zn, a.symInf.g6, a.symInf.gc, a.symInf.nq
    };
}

public class FutureInformation
{
    /// <summary>
    /// Derivative Name
    /// </summary>
    public string FullName { get; set; } = default!;

    /// <summary>
    /// Derivative Name without Mounth and Year
    /// </summary>
    public string Root { get; set; } = default!;

    public bool IsContinuous { get; set; } = default!;

    public DateTime ExpirationDate { get; set; } = default!;
}
