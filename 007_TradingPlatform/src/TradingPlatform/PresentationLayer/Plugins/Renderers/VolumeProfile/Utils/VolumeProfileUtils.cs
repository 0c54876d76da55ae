/*
 * Static helpers that group, order, label and format volume-analysis fields and map
 * delta-calculation choices for a volume profile renderer. VolumeAnalysisResultItemFieldTypes
 * fixes the order of selectable fields. GetLocalizedVAFieldTypes passes that order through
 * GetLocalizedItems, which labels each field with GetLocalized and stores the enum's int as the
 * item value. GetLocalizedDeltaCalculationType and ConvertToDeltaCalculationType work as a pair:
 * the first builds the choices and the second turns a chosen value into a concrete type, both
 * resolving Default from the symbol. GetSymbolVolumeDepth formats a value by field kind and reads
 * the shared static AbbreviateVolume flag.
 */
using EmulatorBasedHelper;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils
{
    /// <summary>
    /// The volume profile utils class
    /// </summary>
    public static partial class VolumeProfileUtils
    {
        /// <summary>
        /// The minimal height of Volume Profile bar
        /// </summary>
        public const int MINIMAL_VOLUME_ANALYSIS_BAR_HEIGHT = 3;

        /// <summary>
        /// The preferred height of aggregated bar
        /// </summary>
        public const int AGGREGATED_BAR_PREFFERED_HEIGTH = 5;

        /// <summary>
        /// The Aggregation Step parameter for Volume Profile analysis
        /// </summary>
        public const int AGGREGATION_STEP = 5;

        /// <summary>
        /// Whether volume values are abbreviated
        /// </summary>
        public static bool AbbreviateVolume = false;

        /// <summary>
        /// List of fields related to volume group
        /// </summary>
        public static List<VolumeAnalysisField> VolumeGroup { get => _volumeGroup; }

        /// <summary>
        /// List of fields related to Trade group
        /// </summary>
        public static List<VolumeAnalysisField> TradeGroup { get => _tradeGroup; }

        /// <summary>
        /// List of fields related to Delta group
        /// </summary>
        public static List<VolumeAnalysisField> DeltaGroup { get => _deltaGroup; }

        /// <summary>
        /// Volume, volume-price, average-size and open-interest fields, which GetFieldType reports
        /// as Volume. The VolumeGroup property returns this same list object, so items added or
        /// removed through it change GetFieldType for every caller.
        /// </summary>
        private static readonly List<VolumeAnalysisField> _volumeGroup = new()
        {
            VolumeAnalysisField.Volume,
            VolumeAnalysisField.BuyVolume,
            VolumeAnalysisField.BuyVolumePercent,
            VolumeAnalysisField.SellVolume,
            VolumeAnalysisField.SellVolumePercent,
            VolumeAnalysisField.MaxOneTradeVolume,
            VolumeAnalysisField.MaxOneBuyTradeVolume,
            VolumeAnalysisField.MaxOneBuyTradeVolumePrice,
            VolumeAnalysisField.MaxOneSellTradeVolume,
            VolumeAnalysisField.MaxOneSellTradeVolumePrice,
            VolumeAnalysisField.MaxOneTradeVolumePrice,
            VolumeAnalysisField.MaxVolume,
            VolumeAnalysisField.MaxVolumePrice,
            VolumeAnalysisField.AverageSize,
            VolumeAnalysisField.AverageBuySize,
            VolumeAnalysisField.AverageSellSize,
            VolumeAnalysisField.OpenInterest
        };

        /// <summary>
        /// Only the three trade-count fields are here. TradesDelta and TradesDeltaPercent sit in
        /// the delta list, so GetFieldType reports them as Delta, not Trades.
        /// </summary>
        private static readonly List<VolumeAnalysisField> _tradeGroup = new()
        {
            VolumeAnalysisField.Trades,
            VolumeAnalysisField.BuyTrades,
            VolumeAnalysisField.SellTrades,
        };

        /// <summary>
        /// Delta fields, including the trade-count deltas. No field here also appears in the volume
        /// or trade lists, so the check order in GetFieldType does not change any of their groups.
        /// </summary>
        private static readonly List<VolumeAnalysisField> _deltaGroup = new()
        {
            VolumeAnalysisField.DeltaChange,
            VolumeAnalysisField.DeltaPercent,
            VolumeAnalysisField.MaxDelta,
            VolumeAnalysisField.MinDelta,
            VolumeAnalysisField.DeltaRange,
            VolumeAnalysisField.Delta,
            VolumeAnalysisField.CumulativeDelta,
            VolumeAnalysisField.TradesDelta,
            VolumeAnalysisField.TradesDeltaPercent,
            VolumeAnalysisField.AccumulatedMaxDelta,
            VolumeAnalysisField.AccumulatedMinDelta,
        };

        /// <summary>
        /// Returns the formatted value of the field for the symbol
        /// </summary>
        /// <param name="value">The value.</param>
        /// <param name="field">The field.</param>
        /// <param name="symbol">The symbol</param>
        /// <param name="provider">The optional value formatter.</param>
        /// <returns>
        ///   The string representation of value.
        /// </returns>
        internal static string GetSymbolVolumeDepth(double value, VolumeAnalysisField field, Symbol symbol, IFormattedValueProvider provider = null)
        {
            // The whole or-chain is one pattern tested against field. With a non-null symbol whose
            // VolumeType is non-zero, trade counts, single-trade and maximum volumes, their prices
            // and average sizes come back blank. For example, such a symbol with Trades gives "",
            // while Volume still goes on to the quantity branch. With a null symbol or VolumeType
            // 0, every field goes on to the switch.
            if (symbol != null && symbol.VolumeType != 0 && field is VolumeAnalysisField.Trades or VolumeAnalysisField.BuyTrades or VolumeAnalysisField.SellTrades
                or VolumeAnalysisField.MaxOneTradeVolume or VolumeAnalysisField.MaxOneBuyTradeVolume or VolumeAnalysisField.MaxOneSellTradeVolume or VolumeAnalysisField.MaxVolume
                or VolumeAnalysisField.MaxOneTradeVolumePrice or VolumeAnalysisField.MaxOneBuyTradeVolumePrice or VolumeAnalysisField.MaxOneSellTradeVolumePrice or VolumeAnalysisField.MaxVolumePrice
                or VolumeAnalysisField.AverageSize or VolumeAnalysisField.AverageBuySize or VolumeAnalysisField.AverageSellSize)
                return string.Empty;

            // The switch picks one of four formats by field kind: quantity, percent, price or
            // count.
            switch (field)
            {
                case VolumeAnalysisField.Volume:
                case VolumeAnalysisField.BuyVolume:
                case VolumeAnalysisField.SellVolume:
                case VolumeAnalysisField.Delta:
                case VolumeAnalysisField.MaxOneTradeVolume:
                case VolumeAnalysisField.MaxOneBuyTradeVolume:
                case VolumeAnalysisField.MaxOneSellTradeVolume:
                case VolumeAnalysisField.MaxVolume:
                case VolumeAnalysisField.DeltaChange:
                case VolumeAnalysisField.CumulativeDelta:
                case VolumeAnalysisField.AverageSize:
                case VolumeAnalysisField.AverageBuySize:
                case VolumeAnalysisField.AverageSellSize:
                case VolumeAnalysisField.OpenInterest:
                case VolumeAnalysisField.MaxDelta:
                case VolumeAnalysisField.MinDelta:
                case VolumeAnalysisField.DeltaRange:
                case VolumeAnalysisField.AccumulatedMaxDelta:
                case VolumeAnalysisField.AccumulatedMinDelta:
                    // Quantity fields try the provider's FormatQuantity first and fall back to the
                    // symbol's FormatQuantity when the provider is null or returns null. Only the
                    // fallback honours AbbreviateVolume. Both paths read symbol.SymbolType to ask
                    // whether quantities are shown in lots, so this branch needs a symbol.
                    return provider?.FormatQuantity(value, symbol, Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType))
                        ?? symbol.FormatQuantity(value, Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType), AbbreviateVolume);
                case VolumeAnalysisField.BuyVolumePercent:
                case VolumeAnalysisField.SellVolumePercent:
                case VolumeAnalysisField.DeltaPercent:
                case VolumeAnalysisField.TradesDeltaPercent:
                    // Percent fields are rounded to two places and printed with the
                    // current culture, so 12.3456 shows as "12.35" and 7.0 as "7". Neither the
                    // provider nor AbbreviateVolume applies to these.
                    return Math.Round(value, 2).ToString();
                // These four fields reach this point only when the early check did not blank them,
                // that is with a null symbol or VolumeType 0.
                case VolumeAnalysisField.MaxOneTradeVolumePrice:
                case VolumeAnalysisField.MaxOneBuyTradeVolumePrice:
                case VolumeAnalysisField.MaxOneSellTradeVolumePrice:
                case VolumeAnalysisField.MaxVolumePrice:
                    // Price fields use the symbol's price format; without a symbol they are
                    // rounded to two places.
                    return symbol?.FormatPrice(value) ?? Math.Round(value, 2).ToString();
                case VolumeAnalysisField.Trades:
                case VolumeAnalysisField.BuyTrades:
                case VolumeAnalysisField.SellTrades:
                case VolumeAnalysisField.TradesDelta:
                    // Counts use the provider's FormatValue when a provider exists and it returns
                    // non-null. Otherwise they use zero decimal places and the shared
                    // AbbreviateVolume flag. TradesDelta is not in the early check, so it is
                    // formatted here for any symbol.
                    return provider?.FormatValue(value) ?? value.Format(0, AbbreviateVolume);
                // Any field not named in a case gets an empty string, the same result the early
                // check gives.
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Returns array items of VA Volume groups
        /// </summary>
        /// <returns>
        ///   Array of VolumeAnalysisField enum.
        /// </returns>
        public static VolumeAnalysisField[] VolumeAnalysisResultItemFieldTypes(bool includeCumulativeDelta = false, bool includeOpenInterest = false, bool includeBuySellVolume = true, bool includeMinAndMaxDeltas = false)
        {
            // The fields are collected in a fixed display order with optional inserts. With all
            // flags false there are 23 fields (8 + 4 + 11). The default arguments give 24, and all
            // flags true give 31 (8 + 1 + 4 + 5 + 1 + 1 + 11).
            var list = new List<VolumeAnalysisField>();

            // This first block of trade and volume fields is always present, with each buy or sell
            // volume followed by its percent.
            list.AddRange(new VolumeAnalysisField[] {
                VolumeAnalysisField.Trades,
                VolumeAnalysisField.BuyTrades,
                VolumeAnalysisField.SellTrades,
                VolumeAnalysisField.Volume,
                VolumeAnalysisField.BuyVolume,
                VolumeAnalysisField.BuyVolumePercent,
                VolumeAnalysisField.SellVolume,
                VolumeAnalysisField.SellVolumePercent});

            // includeBuySellVolume adds only Delta, placed right after SellVolumePercent.
            // BuyVolume and SellVolume are always in the block above.
            if(includeBuySellVolume)
                list.Add(VolumeAnalysisField.Delta);

            // These four delta fields are always present, whatever flags are passed.
            list.AddRange(new VolumeAnalysisField[] {
                VolumeAnalysisField.DeltaChange,
                VolumeAnalysisField.DeltaPercent,
                VolumeAnalysisField.TradesDelta,
                VolumeAnalysisField.TradesDeltaPercent,
            });

            // When this flag is set, these five go directly after TradesDeltaPercent and before
            // CumulativeDelta and OpenInterest, in the order added below.
            if (includeMinAndMaxDeltas)
            {
                list.Add(VolumeAnalysisField.MinDelta);
                list.Add(VolumeAnalysisField.MaxDelta);
                list.Add(VolumeAnalysisField.DeltaRange);
                list.Add(VolumeAnalysisField.AccumulatedMaxDelta);
                list.Add(VolumeAnalysisField.AccumulatedMinDelta);
            }

            // When requested, CumulativeDelta follows the optional min/max deltas and comes before
            // OpenInterest.
            if (includeCumulativeDelta)
            {
                list.Add(VolumeAnalysisField.CumulativeDelta);
            }

            // When requested, OpenInterest is the last optional field, just before the fixed tail.
            if (includeOpenInterest)
            {
                list.Add(VolumeAnalysisField.OpenInterest);
            }

            // This fixed tail of eleven always ends the list. Each maximum-volume field is
            // immediately followed by its price field.
            list.AddRange(new VolumeAnalysisField[] {
                VolumeAnalysisField.AverageSize,
                VolumeAnalysisField.AverageBuySize,
                VolumeAnalysisField.AverageSellSize,
                VolumeAnalysisField.MaxVolume,
                VolumeAnalysisField.MaxVolumePrice,
                VolumeAnalysisField.MaxOneTradeVolume,
                VolumeAnalysisField.MaxOneTradeVolumePrice,
                VolumeAnalysisField.MaxOneBuyTradeVolume,
                VolumeAnalysisField.MaxOneBuyTradeVolumePrice,
                VolumeAnalysisField.MaxOneSellTradeVolume,
                VolumeAnalysisField.MaxOneSellTradeVolumePrice
            });

            // Each call builds a new list, so the returned array can be changed without affecting
            // later calls.
            return list.ToArray();
        }

        /// <summary>
        /// Returns localized name of the Volume Analysis field
        /// </summary>
        /// <param name="field">The field.</param>
        /// <param name="volumeType">The volume type.</param>
        /// <returns></returns>
        public static string GetLocalized(VolumeAnalysisField field, SymbolVolumeType volumeType = 0)
        {
            // Every case returns loc._ with a per-field first argument, null as the second, and
            // the same third argument throughout. Cases with a volumeType test switch the first
            // argument when volumeType is non-zero; all other cases ignore volumeType.
            switch (field)
            {
                case VolumeAnalysisField.Trades:
                    return loc._(g.qf.넌낙(), null, g.qf.냎냇());
                case VolumeAnalysisField.BuyTrades:
                    return loc._(g.qf.냎넁(), null, g.qf.냎냇());
                case VolumeAnalysisField.SellTrades:
                    return loc._(g.qf.냎넏(), null, g.qf.냎냇());
                case VolumeAnalysisField.Volume:
                    // Only zero versus non-zero matters here: every non-zero SymbolVolumeType
                    // takes the else branch. The default parameter value 0 takes the first branch.
                    if (volumeType == 0)
                        return loc._(g.qf.낒냺(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎냧(), null, g.qf.냎냇());
                case VolumeAnalysisField.BuyVolume:
                    if (volumeType == 0)
                        return loc._(g.qf.냎냪(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎냟(), null, g.qf.냎냇());
                case VolumeAnalysisField.BuyVolumePercent:
                    if (volumeType == 0)
                        return loc._(g.qf.냎넑(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎낵(), null, g.qf.냎냇());
                case VolumeAnalysisField.SellVolume:
                    if (volumeType == 0)
                        return loc._(g.qf.냎났(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎낡(), null, g.qf.냎냇());
                case VolumeAnalysisField.SellVolumePercent:
                    if (volumeType == 0)
                        return loc._(g.qf.냎낲(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎낕(), null, g.qf.냎냇());
                case VolumeAnalysisField.Delta:
                    if (volumeType == 0)
                        return loc._(g.qf.냎낢(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎낶(), null, g.qf.냎냇());
                case VolumeAnalysisField.DeltaChange:
                    if (volumeType == 0)
                        return loc._(g.qf.냎낾(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎낓(), null, g.qf.냎냇());
                case VolumeAnalysisField.DeltaPercent:
                    if (volumeType == 0)
                        return loc._(g.qf.냎낻(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎냐(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxDelta:
                    if (volumeType == 0)
                        return loc._(g.qf.냎냝(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎냜(), null, g.qf.냎냇());
                case VolumeAnalysisField.MinDelta:
                    if (volumeType == 0)
                        return loc._(g.qf.냎냻(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎냁(), null, g.qf.냎냇());
                // TradesDelta and TradesDeltaPercent ignore volumeType, unlike the volume-based
                // delta fields around them.
                case VolumeAnalysisField.TradesDelta:
                    return loc._(g.qf.냎냱(), null, g.qf.냎냇());
                case VolumeAnalysisField.TradesDeltaPercent:
                    return loc._(g.qf.냎냠(), null, g.qf.냎냇());
                case VolumeAnalysisField.DeltaRange:
                    if (volumeType == 0)
                        return loc._(g.qf.냎낔(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎냩(), null, g.qf.냎냇());
                case VolumeAnalysisField.CumulativeDelta:
                    if (volumeType == 0)
                        return loc._(g.qf.냎냗(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎냿(), null, g.qf.냎냇());
                // From here to OpenInterest, no case looks at volumeType.
                case VolumeAnalysisField.AccumulatedMaxDelta:
                    return loc._(g.qf.냎낫(), null, g.qf.냎냇());
                case VolumeAnalysisField.AccumulatedMinDelta:
                    return loc._(g.qf.냎넊(), null, g.qf.냎냇());
                case VolumeAnalysisField.AverageSize:
                    return loc._(g.qf.냎냃(), null, g.qf.냎냇());
                case VolumeAnalysisField.AverageBuySize:
                    return loc._(g.qf.냎냒(), null, g.qf.냎냇());
                case VolumeAnalysisField.AverageSellSize:
                    return loc._(g.qf.냎넇(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxVolume:
                    return loc._(g.qf.냎냾(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxVolumePrice:
                    return loc._(g.qf.냎낖(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxOneTradeVolume:
                    return loc._(g.qf.냎넃(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxOneTradeVolumePrice:
                    return loc._(g.qf.냎냔(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxOneBuyTradeVolume:
                    return loc._(g.qf.냎냦(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxOneBuyTradeVolumePrice:
                    return loc._(g.qf.냎냳(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxOneSellTradeVolume:
                    return loc._(g.qf.냎넋(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxOneSellTradeVolumePrice:
                    return loc._(g.qf.냎냍(), null, g.qf.냎냇());
                case VolumeAnalysisField.OpenInterest:
                    return loc._(g.qf.냎냉(), null, g.qf.냎냇());
                // Any other field gets an empty label. GetLocalizedItems still adds an item for
                // it, with that empty text.
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Returns short localized name of the Volume Analysis field
        /// </summary>
        /// <param name="field">The field.</param>
        /// <param name="volumeType">The volume type.</param>
        /// <returns></returns>
        public static string GetShortLocalized(VolumeAnalysisField field, SymbolVolumeType volumeType = 0)
        {
            // This method mirrors GetLocalized case for case, but some cases pass a different
            // first argument. Where the arguments match, the short and full labels are the same:
            // Trades, DeltaChange, DeltaPercent, MaxDelta, MinDelta, DeltaRange, TradesDelta,
            // TradesDeltaPercent and the accumulated deltas in both branches, and Volume as well.
            switch (field)
            {
                case VolumeAnalysisField.Trades:
                    return loc._(g.qf.넌낙(), null, g.qf.냎냇());
                case VolumeAnalysisField.BuyTrades:
                    // BuyTrades and SellTrades use arguments that differ from GetLocalized, so
                    // their short labels can differ from the full ones.
                    return loc._(g.qf.냎냰(), null, g.qf.냎냇());
                case VolumeAnalysisField.SellTrades:
                    return loc._(g.qf.냎넆(), null, g.qf.냎냇());
                case VolumeAnalysisField.Volume:
                    if (volumeType == 0)
                        return loc._(g.qf.낒냺(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎냧(), null, g.qf.냎냇());
                // For BuyVolume, the percent fields, SellVolume and Delta, only the non-zero
                // volumeType branch shares its argument with GetLocalized. The zero branch uses a
                // short-specific one.
                case VolumeAnalysisField.BuyVolume:
                    if (volumeType == 0)
                        return loc._(g.qf.냎냨(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎냟(), null, g.qf.냎냇());
                case VolumeAnalysisField.BuyVolumePercent:
                    if (volumeType == 0)
                        return loc._(g.qf.냎냺(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎낵(), null, g.qf.냎냇());
                case VolumeAnalysisField.SellVolume:
                    if (volumeType == 0)
                        return loc._(g.qf.냎낳(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎낡(), null, g.qf.냎냇());
                case VolumeAnalysisField.SellVolumePercent:
                    if (volumeType == 0)
                        return loc._(g.qf.냎냈(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎낕(), null, g.qf.냎냇());
                case VolumeAnalysisField.Delta:
                    if (volumeType == 0)
                        return loc._(g.qf.냎낛(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎낶(), null, g.qf.냎냇());
                case VolumeAnalysisField.DeltaChange:
                    if (volumeType == 0)
                        return loc._(g.qf.냎낾(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎낓(), null, g.qf.냎냇());
                case VolumeAnalysisField.DeltaPercent:
                    if (volumeType == 0)
                        return loc._(g.qf.냎낻(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎냐(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxDelta:
                    if (volumeType == 0)
                        return loc._(g.qf.냎냝(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎냜(), null, g.qf.냎냇());
                case VolumeAnalysisField.MinDelta:
                    if (volumeType == 0)
                        return loc._(g.qf.냎냻(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎냁(), null, g.qf.냎냇());
                case VolumeAnalysisField.TradesDelta:
                    return loc._(g.qf.냎냱(), null, g.qf.냎냇());
                case VolumeAnalysisField.TradesDeltaPercent:
                    return loc._(g.qf.냎냠(), null, g.qf.냎냇());
                case VolumeAnalysisField.DeltaRange:
                    if (volumeType == 0)
                        return loc._(g.qf.냎낔(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎냩(), null, g.qf.냎냇());
                case VolumeAnalysisField.AccumulatedMaxDelta:
                    return loc._(g.qf.냎낫(), null, g.qf.냎냇());
                case VolumeAnalysisField.AccumulatedMinDelta:
                    return loc._(g.qf.냎넊(), null, g.qf.냎냇());
                // CumulativeDelta differs from GetLocalized in both branches. From AverageSize
                // down to OpenInterest, every case also uses a short-specific argument.
                case VolumeAnalysisField.CumulativeDelta:
                    if (volumeType == 0)
                        return loc._(g.qf.냎냫(), null, g.qf.냎냇());
                    else
                        return loc._(g.qf.냎넀(), null, g.qf.냎냇());
                case VolumeAnalysisField.AverageSize:
                    return loc._(g.qf.냎냹(), null, g.qf.냎냇());
                case VolumeAnalysisField.AverageBuySize:
                    return loc._(g.qf.냎넉(), null, g.qf.냎냇());
                case VolumeAnalysisField.AverageSellSize:
                    return loc._(g.qf.냎낥(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxVolume:
                    return loc._(g.qf.냎낼(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxVolumePrice:
                    return loc._(g.qf.냎냥(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxOneTradeVolume:
                    return loc._(g.qf.냎냽(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxOneTradeVolumePrice:
                    return loc._(g.qf.냎낝(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxOneBuyTradeVolume:
                    return loc._(g.qf.냎낹(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxOneBuyTradeVolumePrice:
                    return loc._(g.qf.냎내(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxOneSellTradeVolume:
                    return loc._(g.qf.냎낯(), null, g.qf.냎냇());
                case VolumeAnalysisField.MaxOneSellTradeVolumePrice:
                    return loc._(g.qf.냎낪(), null, g.qf.냎냇());
                case VolumeAnalysisField.OpenInterest:
                    return loc._(g.qf.냎낱(), null, g.qf.냎냇());
                // As in GetLocalized, any field without a case gets an empty string.
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Returns localized string array of VoluemAnalysis FieldTypes
        /// </summary>
        /// <param name="volumeType">The volume type.</param>
        /// <returns></returns>
        public static List<SelectItem> GetLocalizedVAFieldTypes(SymbolVolumeType volumeType = 0, bool includeCumulativeDelta = false, bool includeOpenInterest = false, bool includeBuySellVolume = true, bool includeMinAndMaxDeltas = false)
        {
            // The list keeps the exact order from VolumeAnalysisResultItemFieldTypes. It uses the
            // full labels from GetLocalized, not the short ones, and each item's value is the
            // field's enum int.
            return VolumeAnalysisResultItemFieldTypes(includeCumulativeDelta, includeOpenInterest, includeBuySellVolume, includeMinAndMaxDeltas).ToList().GetLocalizedItems(volumeType);
        }

        /// <summary>
        /// Gets the localized items collection.
        /// </summary>
        /// <param name="array">The array.</param>
        /// <param name="volumeType">The volume type.</param>
        /// <returns></returns>
        internal static List<SelectItem> GetLocalizedItems(this List<VolumeAnalysisField> array, SymbolVolumeType volumeType = 0)
        {
            // One item is created per input element, in the same order. An empty list gives an
            // empty result, and duplicate fields give duplicate items.
            var resultList = new List<SelectItem>();

            for (int i = 0; i < array.Count; ++i)
                resultList.Add(new SelectItem(GetLocalized(array[i], volumeType), (int)array[i]));

            return resultList;
        }

        /// <summary>
        /// Returns localized string array of Delta Calculation Types
        /// </summary>
        /// <returns></returns>
        public static List<SelectItem> GetLocalizedDeltaCalculationType(Symbol currentSymbol = null)
        {
            // Three labels are built, one for each DeltaCalculationTypeWithDefault choice. The
            // variable both becomes the Default item's text.
            var bidAsk = loc._(g.qf.냎냓(), null, g.qf.냎냇());
            var intraday = loc._(g.qf.냎냷(), null, g.qf.냎냇());
            var both = loc._(g.qf.냀(), null, g.qf.냎냇());

            // With a symbol, the Default label gets the resolved choice appended through
            // string.Format. The label is the bidAsk text when the symbol resolves to BidAsk and
            // the intraday text for any other result. This is the same resolution that
            // ConvertToDeltaCalculationType applies for Default.
            if (currentSymbol != null)
                both += string.Format(g.qf.냎냌(), currentSymbol.GetDeltaCalculationTypeForVolumeAnalysis() == DeltaCalculationType.BidAsk ? bidAsk : intraday);

            // Items are ordered Default, BidAsk, IntraDay. Each value is the
            // DeltaCalculationTypeWithDefault int that ConvertToDeltaCalculationType expects back.
            return new List<SelectItem>()
            {
                { new SelectItem(both, (int)DeltaCalculationTypeWithDefault.Default) },
                { new SelectItem(bidAsk, (int)DeltaCalculationTypeWithDefault.BidAsk) },
                { new SelectItem(intraday, (int)DeltaCalculationTypeWithDefault.IntraDay) },
            };
        }

        /// <summary>
        /// Gets the group the field belongs to
        /// </summary>
        /// <param name="field"></param>
        /// <returns></returns>
        internal static VolumeAnalysisFieldGroup GetFieldType(VolumeAnalysisField field)
        {
            // The lists are checked in this order (Volume, Trades, Delta), and the first match
            // wins. Each check is a linear scan of a short list.
            if (VolumeGroup.Contains(field))
                return VolumeAnalysisFieldGroup.Volume;

            if (TradeGroup.Contains(field))
                return VolumeAnalysisFieldGroup.Trades;

            if (DeltaGroup.Contains(field))
                return VolumeAnalysisFieldGroup.Delta;

            // A field found in none of the three lists, including one removed from them through
            // the public properties, is reported as Other.
            return VolumeAnalysisFieldGroup.Other;
        }

        /// <summary>
        /// The convert UI type to source type
        /// </summary>
        /// <param name="deltaCalc">The UI type value.</param>
        /// <param name="symbol">The symbol</param>
        /// <returns></returns>
        public static DeltaCalculationType ConvertToDeltaCalculationType(DeltaCalculationTypeWithDefault deltaCalc, Symbol symbol)
        {
            // The symbol is read only for Default. For BidAsk or IntraDay the method returns
            // without touching symbol, so a null symbol is accepted in those cases.
            if (deltaCalc == DeltaCalculationTypeWithDefault.Default)
                return symbol.GetDeltaCalculationTypeForVolumeAnalysis();

            // BidAsk maps to BidAsk, and every other non-Default value maps to IntraDay. For
            // example, IntraDay becomes DeltaCalculationType.IntraDay.
            return deltaCalc == DeltaCalculationTypeWithDefault.BidAsk ? DeltaCalculationType.BidAsk : DeltaCalculationType.IntraDay;
        }
    }
}
