/*
 * Classes that System.Text.Json fills from an option-chain response. OptionChain carries the
 * request-level values, such as status and underlying price, plus two nested maps, one for calls
 * and one for puts. Each map is keyed first by an expiration string and then by a strike string,
 * and leads to an array of StrikeInfo contract quotes. Fields typed as object have no fixed shape,
 * so the serializer stores them as JsonElement, and readers must check their ValueKind before
 * converting them.
 */
using System.Text.Json.Serialization;
using System.Collections.Generic;

namespace TDAmeritradeVendor.RestApi
{
    /// <summary>
    /// Holds one option contract's quote, greeks and terms. Numeric and bool properties stay 0 or
    /// false when their key is absent, but a JSON null in any of them makes deserialization throw.
    /// </summary>
    public class StrikeInfo
    {
        [JsonPropertyName("putCall")] public string putCall { get; set; }
        [JsonPropertyName("symbol")] public string symbol { get; set; }
        [JsonPropertyName("description")] public string description { get; set; }
        [JsonPropertyName("exchangeName")] public string exchangeName { get; set; }
        [JsonPropertyName("bid")] public double bid { get; set; }
        [JsonPropertyName("ask")] public double ask { get; set; }
        [JsonPropertyName("last")] public double last { get; set; }
        [JsonPropertyName("mark")] public double mark { get; set; }
        [JsonPropertyName("bidSize")] public int bidSize { get; set; }
        [JsonPropertyName("askSize")] public int askSize { get; set; }
        /// <summary>
        /// Declared as a string, so the JSON must supply a string token here, and a numeric token
        /// throws.
        /// </summary>
        [JsonPropertyName("bidAskSize")] public string bidAskSize { get; set; }
        [JsonPropertyName("lastSize")] public int lastSize { get; set; }
        [JsonPropertyName("highPrice")] public double highPrice { get; set; }
        [JsonPropertyName("lowPrice")] public double lowPrice { get; set; }
        [JsonPropertyName("openPrice")] public double openPrice { get; set; }
        [JsonPropertyName("closePrice")] public double closePrice { get; set; }
        /// <summary>
        /// A volume above int.MaxValue cannot be held here and makes deserialization throw.
        /// </summary>
        [JsonPropertyName("totalVolume")] public int totalVolume { get; set; }
        /// <summary>
        /// Declared as object, so any JSON value is accepted and kept as a JsonElement.
        /// </summary>
        [JsonPropertyName("tradeDate")] public object tradeDate { get; set; }
        [JsonPropertyName("tradeTimeInLong")] public long tradeTimeInLong { get; set; }
        [JsonPropertyName("quoteTimeInLong")] public long quoteTimeInLong { get; set; }
        [JsonPropertyName("netChange")] public double netChange { get; set; }
        [JsonPropertyName("volatility")] public double volatility { get; set; }
        [JsonPropertyName("delta")] public double delta { get; set; }
        [JsonPropertyName("gamma")] public double gamma { get; set; }
        [JsonPropertyName("theta")] public double theta { get; set; }
        [JsonPropertyName("vega")] public double vega { get; set; }
        [JsonPropertyName("rho")] public double rho { get; set; }
        [JsonPropertyName("openInterest")] public int openInterest { get; set; }
        [JsonPropertyName("timeValue")] public double timeValue { get; set; }
        [JsonPropertyName("theoreticalOptionValue")] public double theoreticalOptionValue { get; set; }
        [JsonPropertyName("theoreticalVolatility")] public double theoreticalVolatility { get; set; }
        [JsonPropertyName("optionDeliverablesList")] public object optionDeliverablesList { get; set; }
        [JsonPropertyName("strikePrice")] public double strikePrice { get; set; }
        /// <summary>
        /// expirationDate and lastTradingDay stay raw long integers, so no date conversion happens
        /// during deserialization.
        /// </summary>
        [JsonPropertyName("expirationDate")] public long expirationDate { get; set; }
        [JsonPropertyName("daysToExpiration")] public int daysToExpiration { get; set; }
        [JsonPropertyName("expirationType")] public string expirationType { get; set; }
        [JsonPropertyName("lastTradingDay")] public long lastTradingDay { get; set; }
        [JsonPropertyName("multiplier")] public double multiplier { get; set; }
        [JsonPropertyName("settlementType")] public string settlementType { get; set; }
        [JsonPropertyName("deliverableNote")] public string deliverableNote { get; set; }
        [JsonPropertyName("isIndexOption")] public object isIndexOption { get; set; }
        [JsonPropertyName("percentChange")] public double percentChange { get; set; }
        [JsonPropertyName("markChange")] public double markChange { get; set; }
        [JsonPropertyName("markPercentChange")] public double markPercentChange { get; set; }
        [JsonPropertyName("inTheMoney")] public bool inTheMoney { get; set; }
        [JsonPropertyName("nonStandard")] public bool nonStandard { get; set; }
        [JsonPropertyName("mini")] public bool mini { get; set; }
    }

    public class OptionChain
    {
        /// <summary>
        /// The status text that marks a successful response, for comparison with status.
        /// </summary>
        public const string SUCCESS = "SUCCESS";

        [JsonPropertyName("symbol")] public string symbol { get; set; }
        [JsonPropertyName("status")] public string status { get; set; }
        /// <summary>
        /// Kept as a JsonElement, so an object, a null or any other value deserializes without
        /// error.
        /// </summary>
        [JsonPropertyName("underlying")] public object underlying { get; set; }
        [JsonPropertyName("strategy")] public string strategy { get; set; }
        [JsonPropertyName("interval")] public double interval { get; set; }
        [JsonPropertyName("isDelayed")] public bool isDelayed { get; set; }
        [JsonPropertyName("isIndex")] public bool isIndex { get; set; }
        [JsonPropertyName("interestRate")] public double interestRate { get; set; }
        [JsonPropertyName("underlyingPrice")] public double underlyingPrice { get; set; }
        [JsonPropertyName("volatility")] public double volatility { get; set; }
        /// <summary>
        /// Declared as a double here, while StrikeInfo.daysToExpiration is an int.
        /// </summary>
        [JsonPropertyName("daysToExpiration")] public double daysToExpiration { get; set; }
        [JsonPropertyName("numberOfContracts")] public int numberOfContracts { get; set; }
        /// <summary>
        /// A contract is reached as callExpDateMap[expirationKey][strikeKey][0]. Both keys are
        /// exact strings, so strike text such as "150.0" and "150" would be different keys.
        /// </summary>
        [JsonPropertyName("callExpDateMap")] public Dictionary<string, Dictionary<string, StrikeInfo[]>> callExpDateMap { get; set; }
        /// <summary>
        /// Has the same nesting as callExpDateMap but holds puts. If the key is absent, the
        /// property stays null.
        /// </summary>
        [JsonPropertyName("putExpDateMap")] public Dictionary<string, Dictionary<string, StrikeInfo[]>> putExpDateMap { get; set; }
    }
}
