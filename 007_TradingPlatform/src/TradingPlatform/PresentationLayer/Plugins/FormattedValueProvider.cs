/*
 * Turns doubles and quantities into display strings in one of three modes, and offers those mode
 * options as editable settings. The public FormatValue returns the empty result for NaN and
 * infinity, then either abbreviates or simply rounds. To abbreviate, it divides by 10^12, 10^9,
 * 10^6 or 10^3 and appends T, B, M or K. Both paths end in the same helper, which rounds in
 * double, casts to decimal and prints. FormatQuantity hands Default mode to the symbol; otherwise
 * it may scale by the lot size and reuses FormatValue. The Settings setter writes the same five
 * properties that GetSettings reads, and raises OnSettingsUpdated once per batch.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using G = TradingPlatform.PresentationLayer.Plugins.FormattedValueVeql;

using Seps = TradingPlatform.PresentationLayer.Plugins.properties.SettingsStringEnum;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Provides methods to format values that we show to user.
    /// </summary>
    public class FormattedValueProvider : IFormattedValueProvider, ICustomizable
    {
        // maximum number of decimal places
        private const int MAX_PRECISION = 15;

        // trillion (T)
        private const char CHAR_TRILLION = 'T';
        /// <summary>
        /// Declared long because 10^12 is larger than int.MaxValue; the smaller thresholds fit
        /// their narrower types.
        /// </summary>
        private const long TRILLION = 1_000_000_000_000;

        // billion (B)
        private const char CHAR_BILLION = 'B';
        private const int BILLION = 1_000_000_000;

        // million (M)
        private const char CHAR_MILLION = 'M';
        private const int MILLION = 1_000_000;

        // thousand (K)
        private const char CHAR_THOUSAND = 'K';
        private const short THOUSAND = 1_000;

        /// <summary> Cashed formatters forf FormattedValueProvider.FormatValue method</summary>
        private static readonly IReadOnlyDictionary<int, string> FORMATTERS = new Dictionary<int, string>
        {
            [1] = G.DisplayFormatString01,
            [2] = G.DisplayFormatString02,
            [3] = G.DisplayFormatString03,
            [4] = G.DisplayFormatString04,
            [5] = G.DisplayFormatString05,
            [6] = G.DisplayFormatString06,
            [7] = G.DisplayFormatString07,
            [8] = G.DisplayFormatString08,
            [9] = G.DisplayFormatString09,
            [10] = G.DisplayFormatString10,
            [11] = G.DisplayFormatString11,
            [12] = G.DisplayFormatString12,
            [13] = G.DisplayFormatString13,
            [14] = G.DisplayFormatString14,
            [15] = G.DisplayFormatString15
        };

        /// <summary>
        /// Decimal places used by both RoundTo and Default modes in FormatValue; must stay within
        /// 0..15, because Math.Round(double, int) rejects any other digit count.
        /// </summary>
        public int RoundPrecision { get; private set; }

        public int AbbreviatePrecision { get; private set; }

        /// <summary>
        /// Abbreviation starts only when the absolute value is strictly greater than this. With the
        /// default 100, a value of exactly 100 prints as 100, while 101 becomes 0.1K at precision
        /// 2.
        /// </summary>
        public int MinValueForAbbreviate { get; private set; }

        public FormattedValueMode FormatMode { get; private set; }

        /// <summary>
        /// When true, the rounded number is printed with as many decimals as the precision, rather
        /// than with the decimal's plain text.
        /// </summary>
        public bool IncludeTrailingZeros { get; private set; }

        /// <summary>
        /// Raised at most once per Settings assignment, after every recognised value has been
        /// applied, and only if at least one was.
        /// </summary>
        public event Action OnSettingsUpdated;

        /// <summary>
        /// In Default mode FormatValue rounds to 2 places, while FormatQuantity defers to the
        /// symbol's own formatting.
        /// </summary>
        public FormattedValueProvider()
        {
            this.RoundPrecision = 2;
            this.FormatMode = FormattedValueMode.Default;
            this.AbbreviatePrecision = 2;
            this.MinValueForAbbreviate = 100;
            this.IncludeTrailingZeros = false;
        }

        /// <summary>
        /// Only negative precisions are rejected here. The mode becomes Abbreviate or RoundTo,
        /// never Default, and IncludeTrailingZeros keeps its false default.
        /// </summary>
        public FormattedValueProvider(int roundPrecission, bool allowToAbbreviate, int abbreviatePrecission, int minValueForAbbreviate)
        {
            if (roundPrecission < 0)
            {
                throw new ArgumentOutOfRangeException(Seps.RoundPrecision, Seps.SetValueException);
            }

            if (abbreviatePrecission < 0)
            {
                throw new ArgumentOutOfRangeException(Seps.AbbreviatePrecision, Seps.SetValueException);
            }

            this.RoundPrecision = roundPrecission;
            this.FormatMode = allowToAbbreviate ? FormattedValueMode.Abbreviate : FormattedValueMode.RoundTo;
            this.AbbreviatePrecision = abbreviatePrecission;
            this.MinValueForAbbreviate = minValueForAbbreviate;
        }

        /// <inheritdoc />
        public string FormatValue(double value)
        {
            // NaN and infinity are mapped to an empty string here, before any rounding or cast to decimal.
            if (double.IsNaN(value) || double.IsInfinity(value))
            {
                return G.Empty;
            }

            // Default and RoundTo share the plain rounding path with RoundPrecision; only
            // Abbreviate uses AbbreviatePrecision and MinValueForAbbreviate.
            return this.FormatMode switch
            {
                FormattedValueMode.Abbreviate => FormatValue(value, this.AbbreviatePrecision, this.MinValueForAbbreviate, this.IncludeTrailingZeros),
                _ => FormatValue(value, this.RoundPrecision, this.IncludeTrailingZeros),
            };
        }

        /// <inheritdoc/>
        /// <remarks>
        /// Method implements Decorator pattern.
        /// </remarks>
        public string FormatQuantity(double quantity, Symbol symbol, bool isLots)
        {
            // Infinity passes this check; on the non-Default path FormatValue turns it into the
            // empty result.
            if (double.IsNaN(quantity) || symbol == null)
            {
                return G.Empty;
            }

            // In Default mode the symbol formats the quantity itself, with isLots passed through
            // unchanged.
            if (this.FormatMode == FormattedValueMode.Default)
            {
                return symbol.FormatQuantity(quantity, isLots, false);
            }

            // When isLots is false, the quantity is multiplied by the symbol's lot size before
            // formatting; for example, 3 with LotSize 100 is formatted as 300.
            if (isLots == false && symbol != null)
            {
                quantity *= symbol.LotSize;
            }

            return this.FormatValue(quantity);
        }

        public IList<SettingItem> Settings
        {
            get
            {
                // The settings are built under a separator group with sort index 10.
                return this.GetSettings(10);
            }
            set
            {
                // A null list leaves every property unchanged and raises no event.
                if (value == null)
                {
                    return;
                }
                // Each entry below is applied only if it is present under its name and holds the
                // expected type; missing or mistyped entries keep the current value.
                var settingsByName = new SettingsHolder(value);
                bool hasUpdates = false;

                if (settingsByName.TryGetValue(Seps.RoundPrecision, out var roundPrecisionSetting)
                    && roundPrecisionSetting.Value is int roundPrecissionValue)
                {
                    this.RoundPrecision = roundPrecissionValue;
                    hasUpdates = true;
                }

                if (settingsByName.TryGetValue(Seps.AbbreviatePrecision, out var abbreviatePrecisionSetting)
                    && abbreviatePrecisionSetting.Value is int abbreviatePrecissionValue)
                {
                    this.AbbreviatePrecision = abbreviatePrecissionValue;
                    hasUpdates = true;
                }

                if (settingsByName.TryGetValue(Seps.MinValueForAbbreviate, out var minValueForAbbreviateSetting)
                    && minValueForAbbreviateSetting.Value is int minValueForAbbreviateValue)
                {
                    this.MinValueForAbbreviate = minValueForAbbreviateValue;
                    hasUpdates = true;
                }

                if (settingsByName.TryGetValue(Seps.FormatMode, out var formatModeSettingItem)
                    && formatModeSettingItem.Value is SelectItem item)
                {
                    // The selector carries the mode's int value, placed there by the casts in
                    // GetSettings, so it casts straight back to the mode.
                    this.FormatMode = (FormattedValueMode)item.Value;
                    hasUpdates = true;
                }

                if (settingsByName.TryGetValue(Seps.IncludeTrailingZeros, out var includeTrailingZerosSetting)
                    && includeTrailingZerosSetting.Value is bool includeZeros)
                {
                    this.IncludeTrailingZeros = includeZeros;
                    hasUpdates = true;
                }

                if (hasUpdates)
                {
                    OnSettingsUpdated?.Invoke();
                }
            }
        }

        private IList<SettingItem> GetSettings(SettingItemSeparatorGroup separatorGroup)
        {
            // Option values are the enum's int values, which lets the Settings setter cast the
            // chosen one back.
            SelectItem defaultFormat = new(FormattedValueMode.Default.GetDescription(), (int)FormattedValueMode.Default);
            SelectItem roundTo = new(FormattedValueMode.RoundTo.GetDescription(), (int)FormattedValueMode.RoundTo);
            SelectItem abbreviate = new(FormattedValueMode.Abbreviate.GetDescription(), (int)FormattedValueMode.Abbreviate);

            // Visibility relations show RoundPrecision only in RoundTo mode and both abbreviation
            // fields only in Abbreviate mode. The trailing-zeros switch shows in either of those
            // modes, never in Default.
            var resultItems = new List<SettingItem>()
            {
                new SettingItemSelectorLocalized(Seps.FormatMode, new SelectItem(G.FormatModeSelected, (int)FormatMode), [defaultFormat, roundTo, abbreviate])
                {
                    Text = loc._(G.FormatModeText, null, Seps.StringManage),
                    SeparatorGroup = separatorGroup,
                },
                new SettingItemInteger(Seps.RoundPrecision, RoundPrecision)
                {
                    Text = loc._(G.PrecisionText, null, Seps.StringManage),
                    SeparatorGroup = separatorGroup,
                    Minimum = 0,
                    Increment = 1,
                    Maximum = MAX_PRECISION,
                    Relation = new SettingItemRelationVisibility(Seps.FormatMode, roundTo),
                },
                new SettingItemInteger(Seps.AbbreviatePrecision, AbbreviatePrecision)
                {
                    Text = loc._(G.PrecisionText, null, Seps.StringManage),
                    SeparatorGroup = separatorGroup,
                    Minimum = 0,
                    Increment = 1,
                    Maximum = MAX_PRECISION,
                    Relation = new SettingItemRelationVisibility(Seps.FormatMode, abbreviate),
                },
                new SettingItemInteger(Seps.MinValueForAbbreviate, MinValueForAbbreviate)
                {
                    Text = loc._(G.MinValueForAbbreviateText, null, Seps.StringManage),
                    SeparatorGroup = separatorGroup,
                    Minimum = 0,
                    Increment = 1,
                    Relation = new SettingItemRelationVisibility(Seps.FormatMode, abbreviate),
                },
                new SettingItemBoolean(Seps.IncludeTrailingZeros, IncludeTrailingZeros)
                {
                    Text = loc._(G.IncludeTrailingZerosText, null, Seps.StringManage),
                    SeparatorGroup = separatorGroup,
                    Relation = new SettingItemRelationVisibility(Seps.FormatMode, roundTo, abbreviate),
                }
            };

            return resultItems;
        }

        public IList<SettingItem> GetSettings(int separatorSortIndex)
        {
            string separatorName = G.Settings;
            // Wraps the sort index in one separator group shared by all five items.
            return this.GetSettings(new SettingItemSeparatorGroup(separatorName, separatorSortIndex));
        }

        /// <summary>
        /// Calculates number and add special letter at the end. It represents the number as an abbreviation of decimal prefix T (trillion). B (billion), M (million), K (thousand).
        /// </summary>
        /// <param name="value"> Number that will be abbreviated. </param>
        /// <param name="precision"> The number of decimal places in the return value. </param>
        /// <param name="minValueToAbbraviate"> Minimum number that can be abbreviated. </param>
        /// <param name="includeTrailingZeros"> Include trailing zeros after decimal separator. </param>
        /// <returns> String formated with prefix T (trillion). B (billion), M (million), K (thousand). or without any prefix if it <paramref name="value"/> less than <paramref name="minValueToAbbraviate"/>. </returns>
        private static string FormatValue(double value, int precision, int minValueToAbbraviate, bool includeTrailingZeros = false)
        {
            char postfix;

            // Thresholds are compared on the absolute value, while value itself is divided, so the
            // sign survives: -2,500,000 becomes -2.5M.
            var absValue = Math.Abs(value);

            if (absValue > minValueToAbbraviate)
            {
                if (absValue >= TRILLION)
                {
                    value /= TRILLION;
                    postfix = CHAR_TRILLION;
                }
                else if (absValue >= BILLION)
                {
                    value /= BILLION;
                    postfix = CHAR_BILLION;
                }
                else if (absValue >= MILLION)
                {
                    value /= MILLION;
                    postfix = CHAR_MILLION;
                }
                else
                {
                    // Anything above the threshold but below a million lands here, including
                    // values under 1,000: with threshold 100, 250 gives 0.25K.
                    value /= THOUSAND;
                    postfix = CHAR_THOUSAND;
                }

                // Rounding applies to the scaled value, so 1,234,567 at precision 2 becomes 1.23
                // and then 1.23M.
                var preciseValue = FormatValue(value, precision, includeTrailingZeros);
                return preciseValue + postfix;
            }

            else
            {
                return FormatValue(value, precision, includeTrailingZeros);
            }
        }

        private static string FormatValue(double value, int precision, bool includeTrailingZeros = false)
        {
            // Casting a double this large to decimal would overflow, so such values give the empty
            // result instead.
            if (Math.Abs(value) >= (double)decimal.MaxValue)
            {
                return G.Empty;
            }

            if (includeTrailingZeros)
            {
                // Precisions 1 to 15 use the cached format strings. Precision 0, or any other
                // value, falls back to a standard F specifier built from the number.
                if (!FORMATTERS.TryGetValue(precision, out var formatter))
                {
                    // For precision 0 this builds F0, which prints no decimal part.
                    formatter = "F" + precision;
                }
                return FormatValue(value, precision).ToString(formatter);
            }
            // Printed with the current culture and no format string, unlike the fixed-decimal
            // branch above.
            return FormatValue(value, precision).ToString();
        }

        private static decimal FormatValue(double value, int precision)
        {
            // Math.Round uses banker's rounding by default and works on the double, so 0.125 at
            // precision 2 becomes 0.12, not 0.13; only the result is cast to decimal.
            return (decimal)Math.Round(value, precision);
        }
    }
}
