// The brokerage's market data replies (symbol lookup, option expirations and chains, quotes, daily history, time and
// sales, market calendar) that the part's REST wrappers read. Absent from the repository; written from what the vendor
// reads of them, under the JSON names of the brokerage's documented replies. A list of one may come as a bare object,
// an empty section as the string "null".
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.MarketData.Symbols
{
    public sealed class SecuritiesRootObject
    {
        [JsonPropertyName("securities")]
        [JsonConverter(typeof(StringNullToObjectConverter<Securities>))]
        public Securities Securities { get; set; }
    }

    public sealed class Securities
    {
        [JsonPropertyName("security")]
        [JsonConverter(typeof(NewtonJsonArrayToJsonArray<Security>))]
        public Security[] Security { get; set; }
    }

    public sealed class Security
    {
        [JsonPropertyName("symbol")] public string Symbol { get; set; }
        [JsonPropertyName("exchange")] public string Exchange { get; set; }
        [JsonPropertyName("type")] public string Type { get; set; }
        [JsonPropertyName("description")] public string Description { get; set; }
    }

    public sealed class OptionExpirationsRootobject
    {
        [JsonPropertyName("expirations")]
        [JsonConverter(typeof(StringNullToObjectConverter<Expirations>))]
        public Expirations Expirations { get; set; }
    }

    public sealed class Expirations
    {
        [JsonPropertyName("date")]
        [JsonConverter(typeof(NewtonJsonArrayToJsonArray<DateTime>))]
        public DateTime[] Date { get; set; }
    }

    public sealed class OptionChainRootObject
    {
        [JsonPropertyName("options")]
        [JsonConverter(typeof(StringNullToObjectConverter<Options>))]
        public Options Options { get; set; }
    }

    public sealed class Options
    {
        [JsonPropertyName("option")]
        [JsonConverter(typeof(NewtonJsonArrayToJsonArray<Option>))]
        public Option[] Option { get; set; }
    }

    public sealed class Option
    {
        [JsonPropertyName("symbol")] public string Symbol { get; set; }
        [JsonPropertyName("description")] public string Description { get; set; }
        [JsonPropertyName("underlying")] public string Underlying { get; set; }
        [JsonPropertyName("expiration_date")] public DateTime ExpirationDate { get; set; }
        [JsonPropertyName("strike")] public double Strike { get; set; }
        [JsonPropertyName("option_type")] public string OptionType { get; set; }
    }
}

namespace ElraZo.RestApi.Models.MarketData.Quote
{
    public sealed class QuoteRootObject
    {
        [JsonPropertyName("quotes")]
        [JsonConverter(typeof(StringNullToObjectConverter<Quotes>))]
        public Quotes Quotes { get; set; }
    }

    public sealed class Quotes
    {
        [JsonPropertyName("quote")]
        [JsonConverter(typeof(NewtonJsonArrayToJsonArray<Quote>))]
        public Quote[] Quote { get; set; }
    }

    /// <summary>One symbol's quote; prices are null where the market has none; dates are Unix milliseconds.</summary>
    public sealed class Quote
    {
        [JsonPropertyName("symbol")] public string Symbol { get; set; }
        [JsonPropertyName("last")] public double? Last { get; set; }
        [JsonPropertyName("last_volume")] public double LastVolume { get; set; }
        [JsonPropertyName("trade_date")] public long TradeDate { get; set; }
        [JsonPropertyName("open")] public double? Open { get; set; }
        [JsonPropertyName("high")] public double? High { get; set; }
        [JsonPropertyName("low")] public double? Low { get; set; }
        [JsonPropertyName("prevclose")] public double? PrevClose { get; set; }
        [JsonPropertyName("volume")] public double Volume { get; set; }
        [JsonPropertyName("open_interest")] public double OpenInterest { get; set; }
        [JsonPropertyName("bid")] public double? Bid { get; set; }
        [JsonPropertyName("bidsize")] public double BidSize { get; set; }
        [JsonPropertyName("bid_date")] public long BidDate { get; set; }
        [JsonPropertyName("ask")] public double? Ask { get; set; }
        [JsonPropertyName("asksize")] public double AskSize { get; set; }
        [JsonPropertyName("ask_date")] public long AskDate { get; set; }
    }
}

namespace ElraZo.RestApi.Models.MarketData.History.HistoricalQuotes
{
    public sealed class HistoricalQuotesRootObject
    {
        [JsonPropertyName("history")]
        [JsonConverter(typeof(StringNullToObjectConverter<History>))]
        public History History { get; set; }
    }

    public sealed class History
    {
        [JsonPropertyName("day")]
        [JsonConverter(typeof(NewtonJsonArrayToJsonArray<Day>))]
        public Day[] Day { get; set; }
    }

    public sealed class Day
    {
        [JsonPropertyName("date")] public DateTime Date { get; set; }
        [JsonPropertyName("open")] public double Open { get; set; }
        [JsonPropertyName("high")] public double High { get; set; }
        [JsonPropertyName("low")] public double Low { get; set; }
        [JsonPropertyName("close")] public double Close { get; set; }
        [JsonPropertyName("volume")] public double Volume { get; set; }
    }
}

namespace ElraZo.RestApi.Models.MarketData.History.TimeSales
{
    public sealed class TimeSalesRootObject
    {
        [JsonPropertyName("series")]
        [JsonConverter(typeof(StringNullToObjectConverter<Series>))]
        public Series Series { get; set; }
    }

    public sealed class Series
    {
        [JsonPropertyName("data")]
        [JsonConverter(typeof(NewtonJsonArrayToJsonArray<Data>))]
        public Data[] Data { get; set; }
    }

    /// <summary>One tick or bar; TimeStamp is Unix milliseconds (the vendor reads it so).</summary>
    public sealed class Data
    {
        [JsonPropertyName("timestamp")] public long TimeStamp { get; set; }
        [JsonPropertyName("price")] public double Price { get; set; }
        [JsonPropertyName("open")] public double Open { get; set; }
        [JsonPropertyName("high")] public double High { get; set; }
        [JsonPropertyName("low")] public double Low { get; set; }
        [JsonPropertyName("close")] public double Close { get; set; }
        [JsonPropertyName("volume")] public double Volume { get; set; }
    }
}

namespace ElraZo.RestApi.Models.MarketData.Calendar
{
    public sealed class CalendarRootObject
    {
        [JsonPropertyName("calendar")] public Calendar Calendar { get; set; }
    }

    public sealed class Calendar
    {
        [JsonPropertyName("month")] public int Month { get; set; }
        [JsonPropertyName("year")] public int Year { get; set; }
        [JsonPropertyName("days")] public CalendarDays Days { get; set; }
    }

    public sealed class CalendarDays
    {
        [JsonPropertyName("day")]
        [JsonConverter(typeof(NewtonJsonArrayToJsonArray<CalendarDay>))]
        public CalendarDay[] Day { get; set; }
    }

    public sealed class CalendarDay
    {
        [JsonPropertyName("date")] public string Date { get; set; }
        [JsonPropertyName("status")] public string Status { get; set; }
        [JsonPropertyName("description")] public string Description { get; set; }
    }
}
