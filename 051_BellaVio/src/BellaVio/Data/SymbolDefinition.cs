/*
 * Holds one symbol definition read from JSON, with its raw timestamps kept as nullable longs and
 * converted to DateTime on each read. BaseSymbol and Exchange are derived lazily from SymbolId by
 * splitting it at its first colon, and both getters fill the same two cache fields together.
 * UnderlierId builds on Exchange, and SymbolType classifies the symbol from SecurityType and Legs.
 */
using System;
using BellaVio.API;
using Newtonsoft.Json;

namespace BellaVio.Data
{
    internal class SymbolDefinition : MessageBase, ISymbolDefinition
    {
        /// <summary>
        /// Cache for BaseSymbol and Exchange; whichever getter runs first sets both fields from a
        /// single split of SymbolId.
        /// </summary>
        private string baseSymbol;
        private string exchange;

        /// <summary>
        /// The three raw time values are passed to TimeConverter.FromUnixTime as they are, with no
        /// scaling.
        /// </summary>
        [JsonProperty("ACTIVATION_TIME")]
        public long? ActivationTimeValue;

        [JsonProperty("EXPIRATION_TIME")]
        public long? ExpirationTimeValue;

        [JsonProperty("CREATION_DATE")]
        public long? CreationDateValue;

        [JsonProperty("EXCH_SYM")]
        public string SymbolId { get; set; }

        [JsonProperty("EXCHANGE_SOURCE")]
        public string ExchangeSource { get; set; }

        public DateTime ActivationTime
        {
            get
            {
                return TimeConverter.FromUnixTime(this.ActivationTimeValue);
            }
        }

        public DateTime ExpirationTime
        {
            get
            {
                return TimeConverter.FromUnixTime(this.ExpirationTimeValue);
            }
        }

        [JsonProperty("MARKET_COMPLEX")]
        public string MarketComplex { get; set; }

        [JsonProperty("MARKET_GROUP")]
        public string MarketGroup { get; set; }

        [JsonProperty("MARKET_SYMBOL")]
        public string MarketSymbol { get; set; }

        [JsonProperty("CFI_CODE")]
        public string CfiCode { get; set; }

        [JsonProperty("ALLOW_OPEN_ORDERS")]
        public bool AllowOpenOrders { get; set; }

        /// <summary>
        /// MaturityMonth and MaturityYear are not nullable, so they read 0 when the key is absent.
        /// </summary>
        [JsonProperty("MATURITY_MONTH")]
        public byte MaturityMonth { get; set; }

        [JsonProperty("MATURITY_YEAR")]
        public short MaturityYear { get; set; }

        [JsonProperty("PRODUCT_DESCRIPTION")]
        public string Description { get; set; }

        [JsonProperty("USER_DEFINED")]
        public bool UserDefined { get; set; }

        [JsonProperty("INTRADAY_DEFINED")]
        public bool IntradayDefined { get; set; }

        [JsonProperty("OPTION_TYPE")]
        public ValratecOptionType? OptionType { get; set; }

        [JsonProperty("OPTION_EXPIRATION_TYPE")]
        public ValratecOptionExpirationType? OptionExpirationType { get; set; }

        [JsonProperty("STRIKE_PRICE")]
        public double? StrikePrice { get; set; }

        [JsonProperty("UNDERLYING_SYMBOL")]
        public string UnderlyingSymbol { get; set; }

        [JsonProperty("VARIABLE_TICK_TABLE_CODE")]
        public int? VariableTickTableCode { get; set; }

        [JsonProperty("EXCHANGE_STRATEGY_TYPE")]
        public string ExchangeStrategyType { get; set; }

        [JsonProperty("SECURITY_TYPE")]
        public ValratecSecurityType? SecurityType { get; set; }

        [JsonProperty("SECURITY_ID")]
        public string SecurityId { get; set; }

        [JsonProperty("DEPTH_LEVELS")]
        public int? DepthLevels { get; set; }

        [JsonProperty("MAIN_FRACTION")]
        public double? MainFraction { get; set; }

        [JsonProperty("SUB_FRACTION")]
        public double? SubFraction { get; set; }

        [JsonProperty("SCALE")]
        public double? Scale { get; set; }

        [JsonProperty("MIN_PRICE_INCREMENT")]
        public double? MinPriceIncrement { get; set; }

        [JsonProperty("MIN_PRICE_INCREMENT_VALUE")]
        public double? MinPriceIncrementValue { get; set; }

        [JsonProperty("REG_CODE")]
        public ValratecRegCode? RegCode { get; set; }

        [JsonProperty("CURRENCY_CODE")]
        public string CurrencyCode { get; set; }

        /// <summary>
        /// SymbolType treats a null or empty array the same way, as a symbol with no legs.
        /// </summary>
        [JsonProperty("LEGS")]
        public SymbolLeg[] Legs { get; set; }

        [JsonProperty("DISPLAY_FACTOR")]
        public double? DisplayFactor { get; set; }

        [JsonProperty("ALLOW_TRADING")]
        public bool AllowTrading { get; set; }

        [JsonProperty("SCALING_FACTOR_SCREEN")]
        public double? ScalingFactorScreen { get; set; }

        [JsonProperty("EXCHANGE_SYMBOL")]
        public string ExchangeSymbol { get; set; }

        public DateTime CreationDate
        {
            get
            {
                return TimeConverter.FromUnixTime(this.CreationDateValue);
            }
        }

        public string BaseSymbol
        {
            get
            {
                // SymbolId must be non-null here, since SplitSymbolId calls IndexOf on it. When
                // SymbolId has no colon, both parts come back null, so the cache stays empty and
                // the split runs again on every read.
                if (this.baseSymbol == null)
                {
                    (string Exchange, string BaseSymbol) parts = SplitSymbolId(this.SymbolId);
                    this.baseSymbol = parts.BaseSymbol;
                    this.exchange = parts.Exchange;
                }
                return this.baseSymbol;
            }
        }

        public string Exchange
        {
            get
            {
                if (this.exchange == null)
                {
                    (string Exchange, string BaseSymbol) parts = SplitSymbolId(this.SymbolId);
                    this.baseSymbol = parts.BaseSymbol;
                    this.exchange = parts.Exchange;
                }
                return this.exchange;
            }
        }

        /// <summary>
        /// Group returns MarketSymbol itself, not a separate JSON value.
        /// </summary>
        public string Group
        {
            get
            {
                return this.MarketSymbol;
            }
        }

        public string UnderlierId
        {
            get
            {
                // Reading Exchange here can trigger the lazy split of SymbolId. For SymbolId
                // "AB:XYZ" and UnderlyingSymbol "UV", the result is "AB", then the separator, then
                // "UV". If Exchange is null, the concatenation treats it as empty, so the result
                // starts with the separator.
                if (this.UnderlyingSymbol != null)
                    return this.Exchange + SymbolFormat.Separator.Get() + this.UnderlyingSymbol;
                return null;
            }
        }

        /// <summary>
        /// Futures with at least one leg map to FutureSpread and futures without legs map to
        /// Futures. Options map to Option, and any other or missing SecurityType maps to Unknown.
        /// </summary>
        public ValratecSymbolType SymbolType
        {
            get
            {
                ValratecSecurityType? securityType = this.SecurityType;
                if (securityType.HasValue)
                {
                    ValratecSecurityType type = securityType.GetValueOrDefault();
                    if (type == ValratecSecurityType.FUT)
                    {
                        if (this.Legs != null && this.Legs.Length != 0)
                            return ValratecSymbolType.FutureSpread;
                        return ValratecSymbolType.Futures;
                    }
                    if (type == ValratecSecurityType.OPT)
                        return ValratecSymbolType.Option;
                }
                return ValratecSymbolType.Unknown;
            }
        }

        /// <summary>
        /// Splits at the first colon only: "AB:XY:Z" gives ("AB", "XY:Z"). ":X" gives an empty
        /// exchange, which is non-null and therefore cached, while "ABC" gives (null, null).
        /// </summary>
        private static (string Exchange, string BaseSymbol) SplitSymbolId(string symbolId)
        {
            int index = symbolId.IndexOf(':');
            if (index >= 0)
                return (symbolId.Substring(0, index), symbolId.Substring(index + 1));
            return (null, null);
        }
    }
}
