/*
 * Defines the JSON shapes exchanged with a trading profile API, mapped through Newtonsoft
 * JsonProperty names: position sets with indexed edits of position entries, a symbol hierarchy
 * whose subclasses fix their own symbol type, strategy legs, price settings and strategy events.
 * Text fields are turned into typed values by computed properties that parse on every read and
 * return null rather than throwing on bad input. StrategyEvent is not mapped field by field; its
 * attribute hands every read to ValratecStrategyEventValueToJsonConverter, which picks a subclass
 * from the event path.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using BellaVio.API.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;

namespace BellaVio.API.Contracts
{
    internal class PositionSet
    {
        [JsonProperty("ACCOUNT")]
        public string Account { get; set; }
        [JsonProperty("EXCH_SYM")]
        public string Symbol { get; set; }
        [JsonProperty("CURRENCY_CODE")]
        public string Currency { get; set; }
        [JsonProperty("REG_CODE")]
        public string Code { get; set; }
        [JsonProperty("RESET")]
        public bool NeedReset { get; set; }
        [JsonProperty("POSITION_SET_TYPE")]
        public ValratecPositionSetType? PositionSetType { get; set; }
        [JsonProperty("EDITS")]
        public PositionEdit[] Edits { get; set; }
    }

    internal class PositionEdit
    {
        /// <summary>
        /// From and To are nullable, so an edit may carry either index, both or neither.
        /// </summary>
        [JsonProperty("FROM")]
        public int? From { get; set; }
        [JsonProperty("TO")]
        public int? To { get; set; }
        [JsonProperty("POS")]
        public PositionEntry Position { get; set; }
    }

    internal class PositionEntry
    {
        [JsonProperty("POSITION_ID")]
        public string Id { get; set; }
        [JsonProperty("PRICE")]
        public double? Price { get; set; }
        [JsonProperty("QUANTITY")]
        public double? Quantity { get; set; }
        [JsonProperty("ORDER_REQUEST_ID")]
        public string OrderRequestId { get; set; }
        [JsonProperty("DATE_OPENED")]
        public string OpenDate;
        public DateTime? OpenTime
        {
            get
            {
                DateTime dt;
                // Parsed afresh on every read with the invariant culture: null or empty text, or
                // text not matching the exact microsecond pattern, gives null instead of an
                // exception.
                return string.IsNullOrEmpty(OpenDate)
                    ? (DateTime?)null
                    : !DateTime.TryParseExact(
                        s: OpenDate,
                        format: "yyyy-MM-dd-HH.mm.ss.ffffff",
                        provider: CultureInfo.InvariantCulture,
                        style: DateTimeStyles.AdjustToUniversal,
                        result: out dt
                    )
                        ? (DateTime?)null
                        : dt;
            }
        }
        [JsonProperty("START_OF_DAY")]
        public bool StartOfDay { get; set; }
    }
}

namespace BellaVio.API.Symbols
{
    internal class ExchangeSymbol : Contracts.SymbolInfo, Contracts.ISymbolDefinition
    {
        [JsonProperty("GROUP")]
        public string Group { get; set; }
        [JsonProperty("COMPLEX")]
        public string Complex { get; set; }
        [JsonProperty("EXCHANGE")]
        public string Exchange { get; set; }
        /// <summary>
        /// Joins Exchange, a colon and BaseSymbol, so Exchange "X" and BaseSymbol "ABC" give
        /// "X:ABC"; a null part leaves that side empty.
        /// </summary>
        public string SymbolId => new StringBuilder().Append(Exchange).Append(':').Append(BaseSymbol).ToString();
    }
}

namespace BellaVio.API.Contracts
{
    internal class SymbolInfo : SymbolBase
    {
        [JsonProperty("DESCRIPTION")]
        public override string Description { get; set; }
        [JsonProperty("SYMBOL")]
        public string BaseSymbol { get; set; }
    }

    internal abstract class SymbolBase
    {
        public abstract string Description { get; set; }

        /// <summary>
        /// Cache for the type inferred from Description; it stays null when nothing matched, so
        /// inference is retried on each read.
        /// </summary>
        ValratecSymbolType? type;
        
        public virtual ValratecSymbolType SymbolType
        {
            get
            {
                // Keywords are tested on the upper-cased description in order and the first
                // matching group wins, so a description containing both "FUTURE" and "CALL" is
                // classed as futures.
                if (type == null && !string.IsNullOrEmpty(Description))
                {
                    string s = Description.ToUpper();
                    if (s.Contains("FUTURE") || s.Contains("FUTURES SPREAD"))
                        type = ValratecSymbolType.Futures;
                    else if (s.Contains("IPS") || s.Contains("MPS"))
                        type = ValratecSymbolType.FutureSpread;
                    else if (s.Contains("CALL") || s.Contains("PUT"))
                        type = ValratecSymbolType.Option;
                }
                // With no description or no keyword match, the enum's default value is returned.
                return type.GetValueOrDefault();
            }
        }

    }
}

namespace BellaVio.API.Symbols
{
    internal class FuturesSymbol : ExchangeSymbol
    {
        [JsonProperty("MATURITY MONTH")]
        public string MaturityMonth { get; set; }
        [JsonProperty("MATURITY_YEAR")]
        public string MaturityYear { get; set; }
        /// <summary>
        /// Joins month, " 1 " and year and parses with the full month-name pattern, so a month such
        /// as "March" yields the first day of that month, while an abbreviated or numeric month
        /// gives null.
        /// </summary>
        public virtual DateTime? MaturityDate =>
            string.IsNullOrEmpty(MaturityMonth) || string.IsNullOrEmpty(MaturityYear)
            ? (DateTime?)null
            : DateTime.TryParseExact(
                    string.Concat(MaturityMonth, " 1 ", MaturityYear),
                    "MMMM d yyyy",
                    CultureInfo.InvariantCulture,
                    DateTimeStyles.AdjustToUniversal,
                    out var dt
                )
                ? dt
                : (DateTime?)null;
        /// <summary>
        /// Subclasses return a fixed type and bypass the description-based inference in SymbolBase.
        /// </summary>
        public override ValratecSymbolType SymbolType => ValratecSymbolType.Futures;
    }

    internal class FutureSpreadSymbol : FuturesSymbol
    {
        public override ValratecSymbolType SymbolType => ValratecSymbolType.FutureSpread;
    }

    internal class OptionSymbol : FuturesSymbol, Contracts.IOptionDefinition, Contracts.ISymbolDefinition, Contracts.IDerivativeDefinition
    {
        [JsonProperty("STRIKE_PRICE")]
        public double? StrikePrice { get; set; }
        public ValratecOptionType? OptionType
        {
            get
            {
                // Without a strike price or a symbol, no call or put can be derived.
                if (!StrikePrice.HasValue || string.IsNullOrEmpty(BaseSymbol))
                    return ValratecOptionType.Invalid;
                // Scans from the end for the last dot with a character after it, and that
                // character decides: "ABC.C100" gives Call, "ABC.P100" Put, any other letter
                // Invalid, and a trailing dot is passed over for an earlier one.
                for (int i = BaseSymbol.Length - 1; i >= 0; --i)
                    if (BaseSymbol[i] == '.' && BaseSymbol.Length > i + 1)
                        switch (BaseSymbol[i + 1])
                        {
                            case 'C': return ValratecOptionType.Call;
                            case 'P': return ValratecOptionType.Put;
                            default: return ValratecOptionType.Invalid;
                        }
                return ValratecOptionType.Invalid;
            }
        }
        public override ValratecSymbolType SymbolType => ValratecSymbolType.Option;
        /// <summary>
        /// Has no JSON mapping and can only be set from within this assembly.
        /// </summary>
        public string UnderlierId { get; internal set; }
    }
}

namespace BellaVio.API.Contracts
{
    internal class StrategyLeg
    {
        [JsonProperty("EXCH_SYM")]
        public string SymbolId { get; set; }
        [JsonProperty("SECURITY_ID")]
        public int SecurityId { get; set; }
        [JsonProperty("SIDE")]
        public string Side { get; set; }
        [JsonProperty("RATIO_QUANTITY")]
        public int RatioQty { get; set; }
        [JsonProperty("LEG_NUMBER")]
        public int LegNumber { get; set; }
    }

    internal class PriceSettings
    {
        /// <summary>
        /// These properties carry no JsonProperty names, so their JSON names are the property names
        /// themselves.
        /// </summary>
        public double? PriceOffset { get; set; }
        public double? Price { get; set; }
        public double? Quantity { get; set; }
        public bool IsTrailing { get; set; }
    }

    /// <summary>
    /// The converter named here builds the instance, choosing a subclass from the PATH entry, so
    /// these properties have no JSON names of their own.
    /// </summary>
    [JsonConverter(typeof(ValratecStrategyEventValueToJsonConverter))]
    internal class StrategyEvent
    {
        public string EventId { get; set; }
        public string StrategyId { get; set; }
        public string[] ParamId { get; set; }
        public string ParentParamId { get; set; }
        public string PropertyId { get; set; }
        /// <summary>
        /// The converter fills Value for a scalar VALUE and ValueObj for an object VALUE, so at
        /// most one of the two is set.
        /// </summary>
        public JValue Value { get; set; }
        public JObject ValueObj { get; set; }
    }
}
