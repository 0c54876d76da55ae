/*
 * Turns vendor symbol text for futures and options into FutureInformation and OptionInformation
 * objects, and maps platform symbol names to vendor names. Futures are matched with regexes built
 * once in the static constructor, and their month letters are converted with two switch tables.
 * Option symbols are read from right to left by hand, and the option parsers turn any exception
 * into a null result. GetIQName builds on ParseFutureName and GetCleanSymbolName.
 * ParseShortOptionName depends on the code table through FindMonthCode.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using IQFeedVendor.DerivativeInfoParcer;
using TradingPlatform.BusinessLayer;

namespace IQFeedVendor
{
    static class DerivativeInfoParser
    {
        static readonly Regex _futureNameRegex;
        static readonly Regex _futureGeneralNameRegex;
        /// <summary>
        /// Twelve codes in a fixed order. FindMonthCode returns a code's 1-based position, so
        /// reordering this initializer changes the month that every code maps to.
        /// </summary>
        static readonly string[] _futurePrimaryColumn;

        /// <summary>
        /// Runs once before the class is first used, so both regexes are compiled a single time and
        /// shared by all calls.
        /// </summary>
        static DerivativeInfoParser()
        {
            _futureNameRegex = new Regex(IQConstants.ShortNameFutureRegExp, RegexOptions.Compiled);
            _futureGeneralNameRegex = new Regex(IQConstants.FuturePrimaryRegExp, RegexOptions.Compiled);
            _futurePrimaryColumn = new[] { IQConstants.QuoteMessageType.Quote, IQConstants.MonthsCoresponding.JuneMonthPrimaryColumn, IQConstants.MonthsCoresponding.DecemberMonthPrimaryColumn, IQConstants.MonthsCoresponding.MarchMonthPrimaryColumn, IQConstants.MonthsCoresponding.SeptemberMonthPrimaryColumn, IQConstants.InputRequestToServer.Depth, IQConstants.QuoteMessageType.Last, IQConstants.MonthsCoresponding.MarchMonthSecondaryColumn, IQConstants.OptionMessageType.Option, IQConstants.MonthsCoresponding.JuneMonthSecondaryColumn, IQConstants.MonthsCoresponding.DecemberMonthSecondaryColumn, IQConstants.MonthsCoresponding.SeptemberMonthSecondaryColumn };
        }

        public static FutureInformation ParseFutureName(string name)
        {
            FutureInformation fi = new FutureInformation { IsContinuous = false, FullName = name, ShortName = string.Empty };
            var m = _futureNameRegex.Match(name);
            if(!m.Success)
            {
                return null;
            }

            // The root is everything before the start of the whole match. For example, if the
            // match begins at index 2 of a five-character name, ShortName is its first two
            // characters.
            fi.ShortName = name.Substring(0, m.Groups[0].Index);

            // The century comes from the current UTC year, and the regex year group is added to
            // it. In 2024 a group value of "25" gives 2000 + 25 = 2025, and "05" gives 2005.
            int year = Core.Instance.TimeUtils.DateTimeUtcNow.Year - Core.Instance.TimeUtils.DateTimeUtcNow.Year % 100 + int.Parse(m.Groups[IQConstants.MonthsCoresponding.FutureExpirationYear].Value);
            // The month group is read as one of the twelve futures month letters. Any other value
            // gives 0.
            int month = GetMonthNumberByMonthShortName(m.Groups[IQConstants.MonthsCoresponding.FutureExpirationMonth].Value);
            fi.ExpirationDate = new DateTime(year, month, 1);

            return fi;
        }

        /// <summary>
        /// Chooses how to shorten the platform name from the symbol kind. Wherever a name cannot be
        /// split or parsed, the original name is returned with trailing '#' removed.
        /// </summary>
        public static string GetIQName(string hfName, string hfSymbol)
        {
            if(hfSymbol == IQConstants.HFSymbolMapping.ContinuousFuture)
            {
                // A continuous future name is expected as exactly two parts joined by one hyphen.
                // Only the first part is parsed, and only its root is returned.
                var commodity = hfName.Split('-');
                if(commodity.Length != 2)
                {
                    return GetCleanSymbolName(hfName);
                }
                var fi = DerivativeInfoParser.ParseFutureName(commodity[0]);
                if(fi == null)
                {
                    return GetCleanSymbolName(hfName);
                }
                return GetCleanSymbolName(fi.ShortName);
            }
            if(hfSymbol == IQConstants.HFSymbolMapping.ContinuousConversion)
            {
                var commodity = hfName.Split('-');
                if(commodity.Length != 2)
                {
                    return GetCleanSymbolName(hfName);
                }
                // Both parts must parse. Their roots are joined with HFContinuousConversionSymbol,
                // each trimmed of trailing '#'.
                var fi = DerivativeInfoParser.ParseFutureName(commodity[0]);
                var fi2 = DerivativeInfoParser.ParseFutureName(commodity[1]);
                if(fi == null || fi2 == null)
                {
                    return GetCleanSymbolName(hfName);
                }
                return GetCleanSymbolName(fi.ShortName) + IQConstants.HFContinuousConversionSymbol + GetCleanSymbolName(fi2.ShortName);
            }
            else if(hfSymbol == IQConstants.HFSymbolMapping.Continuous)
            {
                Match fm = _futureGeneralNameRegex.Match(hfName);
                if(!fm.Success)
                {
                    return GetCleanSymbolName(hfName);
                }
                // Unlike the other branches, this prefix is returned without GetCleanSymbolName,
                // so any trailing '#' characters stay.
                return hfName.Substring(0, fm.Groups[0].Index);
            }

            return GetCleanSymbolName(hfName);
        }

        /// <summary>
        /// For symbols that are not one of the four quarter keys, only a substring test against
        /// commodity is made. For the quarter keys, commodity is ignored and the name's own month
        /// letter and year are checked instead.
        /// </summary>
        public static bool ContainsFutureSymbol(string name, string commodity, string symbol, string year, string month)
        {
            if(string.IsNullOrEmpty(name))
            {
                return false;
            }

            string[] futurecontain = new[] { IQConstants.MonthsCoresponding.FirstQuartalMonthKey, IQConstants.MonthsCoresponding.SecondQuartalMonthKey, IQConstants.MonthsCoresponding.ThirdQuartalMonthKey, IQConstants.MonthsCoresponding.FourthQuartalMonthKey };

            if(!futurecontain.Contains(symbol))
            {
                if(name.Contains(commodity))
                {
                    return true;
                }
            }
            else
            {
                // Every occurrence of month is removed and only the first three characters are
                // kept: a month letter followed by two year characters. For example, if the rest
                // starts "Z24", year must be "24" and "Z" maps to FourthQuartalMonthKey, so the
                // result is true only when symbol is that key.
                string f1 = name.Replace(month, string.Empty).Remove(3);
                string f2 = f1[0].ToString();
                if(f1.Remove(0, 1) != year)
                {
                    return false;
                }
                f2 = GetMonthNameByShortName(f2);
                if(f2 == symbol)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Only trailing '#' characters are removed: "AB##" becomes "AB", while an inner '#' stays.
        /// </summary>
        public static string GetCleanSymbolName(string name)
        {
            return name.TrimEnd('#');
        }

        /// <summary>
        /// Groups the twelve futures month letters into calendar quarters; F, G and H are months 1
        /// to 3 in the number table below. Matching is case-sensitive, and unknown letters give an
        /// empty string.
        /// </summary>
        public static string GetMonthNameByShortName(string shortName)
        {
            switch(shortName)
            {
                case "F":
                case "G":
                case "H":
                    return IQConstants.MonthsCoresponding.FirstQuartalMonthKey;
                case "N":
                case "Q":
                case "U":
                    return IQConstants.MonthsCoresponding.ThirdQuartalMonthKey;
                case "J":
                case "K":
                case "M":
                    return IQConstants.MonthsCoresponding.SecondQuartalMonthKey;
                case "V":
                case "X":
                case "Z":
                    return IQConstants.MonthsCoresponding.FourthQuartalMonthKey;
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// The futures month letters F, G, H, J, K, M, N, Q, U, V, X and Z map to 1 through 12.
        /// Lower case or any other text returns 0.
        /// </summary>
        public static int GetMonthNumberByMonthShortName(string monthShortName)
        {
            switch(monthShortName)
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

        /// <summary>
        /// Reads the symbol from the end: strike digits, then one letter carrying both month and
        /// side, then four digits of year and day, then the underlier. For "ABC2419C150" the scan
        /// stops at 'C' at index 7, giving strike 150. 'C' gives month 3 and Call, "2419" gives
        /// year 2024 and day 19, and the underlier is "ABC".
        /// </summary>
        public static OptionInformation ParseFullOptionName(string symbol)
        {
            OptionInformation oi = new OptionInformation();
            try
            {
                // Seven characters is the fewest that leave room for a one-character underlier,
                // four date digits, the letter and one strike digit.
                if(symbol.Length < 7 || !char.IsDigit(symbol[symbol.Length - 1]))
                {
                    return null;
                }

                int i = symbol.Length - 1;
                // Walks left over digits and dots. Afterwards i points at the first other
                // character, or is -1 when the whole text is numeric; in that case reading
                // symbol[i] throws and the catch returns null.
                for(; i >= 0; i--)
                {
                    if(!char.IsDigit(symbol[i]) && symbol[i] != '.')
                    {
                        break;
                    }
                }

                if(!double.TryParse(symbol.Substring(i + 1, symbol.Length - (i + 1)), NumberStyles.Number, CultureInfo.InvariantCulture, out double x))
                {
                    return null;
                }

                oi.StrikePrice = x;

                char ss = symbol[i];
                if(ss < 'A' || ss > 'X')
                {
                    return null;
                }

                // A to L encode months 1 to 12 for calls, and M to X the same months for puts. For
                // example, 'O' gives (14 % 12) + 1 = 3, a March put.
                int month = ((ss - 'A') % 12) + 1;

                oi.OptionType = ss < 'M' ? OptionType.Call : OptionType.Put;

                // Moves i to the start of the four characters just before the letter. i must stay
                // above 0 so the underlier is not empty.
                i -= 4;

                if(i <= 0)
                {
                    return null;
                }

                string strYear = symbol.Substring(i, 4);

                if(!int.TryParse(strYear.Substring(0, 2), out int year))
                {
                    return null;
                }

                if(!int.TryParse(strYear.Substring(2, 2), out int day))
                {
                    return null;
                }

                // Two-digit years above 50 fall in the 1900s and the rest in the 2000s, so "99"
                // means 1999 and "24" means 2024. An impossible day such as 31 in April throws,
                // and the catch turns it into null.
                oi.ExpirationDate = new DateTime(year + (year > 50 ? 1900 : 2000), month, day);

                oi.FullName = symbol;
                oi.UnderlierName = symbol.Substring(0, i);

            }
            catch
            {
                return null;
            }

            return oi;
        }

        /// <summary>
        /// Expects the side letter C or P, preceded by a month code and two year digits and
        /// followed by the strike and then two more characters. Those last two characters are only
        /// checked in that the final one must be a digit.
        /// </summary>
        public static OptionInformation ParseShortOptionName(string symbol)
        {
            OptionInformation oi = new OptionInformation();
            try
            {
                if(symbol.Length < 8 || !char.IsDigit(symbol[symbol.Length - 1]))
                {
                    return null;
                }
                // Scanning starts two characters before the end, so the last two characters are
                // left out of the strike. The Substring length below subtracts the same two.
                int i = symbol.Length - 1 - 2;
                for(; i >= 0; i--)
                {
                    if(!char.IsDigit(symbol[i]) && symbol[i] != '.')
                    {
                        break;
                    }
                }
                if(!double.TryParse(symbol.Substring(i + 1, symbol.Length - i - 1 - 2), NumberStyles.Number, CultureInfo.InvariantCulture, out double x))
                {
                    return null;
                }
                oi.StrikePrice = x;
                char ss = symbol[i];
                if(ss != 'P' && ss != 'C')
                {
                    return null;
                }
                oi.OptionType = ss == 'C' ? OptionType.Call : OptionType.Put;
                // The underlier is cut just before the side letter, so it still includes the month
                // code and year characters that are parsed next.
                oi.UnderlierName = symbol.Substring(0, i);
                i -= 2;
                if(i <= 1)
                {
                    return null;
                }
                if(!int.TryParse(symbol.Substring(i, 2), out int year))
                {
                    return null;
                }
                i--;
                if(i <= 0)
                {
                    return null;
                }
                // The character before the year is turned into a month through the code table.
                // Codes missing from the table give -1, and the symbol is rejected.
                int month = FindMonthCode(symbol[i].ToString());
                if(month <= 0)
                {
                    return null;
                }
                // Expiration is the first day of the month after the coded one. A code at position
                // 3 with year "24" gives 1 April 2024, and position 12 rolls over to January of
                // the next year.
                oi.ExpirationDate = new DateTime(year + (year > 50 ? 1900 : 2000), month, 1).AddMonths(1);
                oi.FullName = symbol;
            }
            catch
            {
                return null;
            }
            return oi;
        }

        /// <summary>
        /// Valid results run from 1 to 12 because the table has twelve entries, and -1 means the
        /// code is absent. When a value appears twice, the first position wins.
        /// </summary>
        public static int FindMonthCode(string code)
        {
            int idx = Array.IndexOf(_futurePrimaryColumn, code);
            if(idx < 0)
            {
                return idx;
            }

            return idx + 1;
        }
    }
}
