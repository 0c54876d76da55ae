/*
 * Defines the JSON shapes for symbol search matches, a global quote and a realtime exchange rate,
 * mapping the API's numbered, spaced keys onto properties through JsonPropertyName. The quote and
 * exchange rate wrappers derive from AlphaVantageAPIResponse, so an error or note reply
 * deserializes into the same object with its data property left null.
 */
using System.Text.Json.Serialization;

namespace AlphaVantage.Net
{
    /// <summary>
    /// Keys are matched by these exact names, numeric prefix included; JSON members with no mapped
    /// name are ignored.
    /// </summary>
    internal sealed class MetaData
    {
        [JsonPropertyName("1. symbol")]
        public string Symbol { get; set; }
        [JsonPropertyName("2. name")]
        public string Name { get; set; }
        [JsonPropertyName("3. type")]
        public string Type { get; set; }
        [JsonPropertyName("5. marketOpen")]
        public string MarketOpen { get; set; }
        [JsonPropertyName("6. marketClose")]
        public string MarketClose { get; set; }
        [JsonPropertyName("7. timezone")]
        public string Timezone { get; set; }
        [JsonPropertyName("8. currency")]
        public string Currency { get; set; }
        /// <summary>
        /// Kept as text, so the score is not parsed.
        /// </summary>
        [JsonPropertyName("9. matchScore")]
        public string MatchScore { get; set; }
    }

    internal sealed class QuoteData
    {
        [JsonPropertyName("01. symbol")]
        public string Symbol { get; set; }
        /// <summary>
        /// ReadFromJsonAsync uses web defaults, so these doubles also accept numbers sent as JSON
        /// strings, while a non-numeric string makes deserialization throw.
        /// </summary>
        [JsonPropertyName("02. open")]
        public double Open { get; set; }
        [JsonPropertyName("03. high")]
        public double High { get; set; }
        [JsonPropertyName("04. low")]
        public double Low { get; set; }
        [JsonPropertyName("05. price")]
        public double Price { get; set; }
        [JsonPropertyName("06. volume")]
        public double Volume { get; set; }
        [JsonPropertyName("07. latest trading day")]
        public string LatestTradingDay { get; set; }
        [JsonPropertyName("08. previous close")]
        public double PreviousClose { get; set; }
        [JsonPropertyName("09. change")]
        public double Change { get; set; }
        /// <summary>
        /// Kept as text rather than double, so its content passes through unparsed.
        /// </summary>
        [JsonPropertyName("10. change percent")]
        public string ChangePercent { get; set; }
    }

    internal sealed class AlphaVantageQuoteResponse : AlphaVantageAPIResponse
    {
        [JsonPropertyName("Global Quote")]
        public QuoteData Quote { get; set; }
    }

    internal sealed class AlphaVantageExchangeRateResponse : AlphaVantageAPIResponse
    {
        [JsonPropertyName("Realtime Currency Exchange Rate")]
        public ExchangeRateData ExchangeRate { get; set; }
    }

    internal sealed class ExchangeRateData
    {
        [JsonPropertyName("1. From_Currency Code")]
        public string FromCurrencyCode { get; set; }
        [JsonPropertyName("2. From_Currency Name")]
        public string FromCurrencyName { get; set; }
        [JsonPropertyName("3. To_Currency Code")]
        public string ToCurrencyCode { get; set; }
        [JsonPropertyName("4. To_Currency Name")]
        public string ToCurrencyName { get; set; }
        /// <summary>
        /// The rate is a string while bid and ask below are doubles, so only those two are
        /// converted to numbers.
        /// </summary>
        [JsonPropertyName("5. Exchange Rate")]
        public string ExchangeRate { get; set; }
        [JsonPropertyName("6. Last Refreshed")]
        public string LastRefreshed { get; set; }
        [JsonPropertyName("7. Time Zone")]
        public string TimeZone { get; set; }
        [JsonPropertyName("8. Bid Price")]
        public double BidPrice { get; set; }
        [JsonPropertyName("9. Ask Price")]
        public double AskPrice { get; set; }
    }
}
