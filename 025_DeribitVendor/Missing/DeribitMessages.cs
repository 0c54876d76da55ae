// The JSON-RPC envelope and the market-data models of the Deribit client, written from their callers
// (DeribitWebSocketApi, 냎냃, DeribitMarketDataVendor). Field names are those of the exchange's public API; the envelope
// keys the part reads through its hidden string table are read here through the same accessors. The error of a reply
// is the part's JsonRpcError (alias DeribitError); the request, instrument, quote, ticker, bars, option series
// and book are the part's Entities/Request, Entities/Instrument, Entities/QuoteMessage, Entities/Ticker, API/Candles, Common/OptionsChain and
// Common/OrderBookNotification (aliases in GlobalUsings.cs).
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;

namespace DeribitVendor
{
    /// <summary>A reply. Its error sits under the same key the socket reader looks for (a.j.냼).</summary>
    internal class DeribitResponse
    {
        [JsonExtensionData]
        protected IDictionary<string, JToken> Fields { get; set; } = new Dictionary<string, JToken>();

        [JsonIgnore]
        public DeribitError Error { get; set; }

        [OnDeserialized]
        private void OnDeserializedResponse(StreamingContext context)
        {
            if (this.Fields.TryGetValue(a.j.냼(), out var error) && error.HasValues)
                this.Error = error.ToObject<DeribitError>();
            this.OnDeserialized();
        }

        protected virtual void OnDeserialized()
        {
        }
    }

    /// <summary>A typed reply; its result sits under the key the socket reader looks for (a.j.냘).</summary>
    internal class DeribitResult<T> : DeribitResponse
    {
        [JsonIgnore]
        public T Result { get; set; }

        protected override void OnDeserialized()
        {
            if (this.Fields.TryGetValue(a.j.냘(), out var result) && result.Type != JTokenType.Null)
                this.Result = result.ToObject<T>();
        }
    }

    internal class DeribitErrorResponse
    {
        public DeribitError Error { get; set; }
    }

    internal class DeribitResponseWaiter<T> : 냎.냎넄<T>
    {
        public DeribitResponseWaiter(long requestId) : base(requestId)
        {
        }
    }

    internal delegate void DeribitTickerCalcIvHandler(DeribitTicker ticker, bool firstTicker);

    internal delegate void DeribitIndexPriceChangedHandler(string index, double price, DateTime time);

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum DeribitSorting
    {
        [EnumMember(Value = "asc")] Asc,
        [EnumMember(Value = "desc")] Desc,
        [EnumMember(Value = "default")] Default,
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum DeribitDirection
    {
        [EnumMember(Value = "buy")] Buy,
        [EnumMember(Value = "sell")] Sell,
        [EnumMember(Value = "zero")] Zero,
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum DeribitOrderBookAction
    {
        [EnumMember(Value = "new")] New,
        [EnumMember(Value = "change")] Change,
        [EnumMember(Value = "delete")] Delete,
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum DeribitResolution
    {
        [EnumMember(Value = "1")] Minute1,
        [EnumMember(Value = "1D")] Day1,
    }

    /// <summary>A trade: the part's public trade (Common/JSONEndPoints) with the fields of a user trade.</summary>
    internal class DeribitTrade : global::DeribitVendor.Common.Trade
    {
        // The fields of a user trade (private/get_user_trades_by_instrument_and_time, the user.changes channel).
        [JsonProperty("order_id")]
        public string OrderId { get; set; }

        [JsonProperty("mark_price")]
        public decimal MarkPrice { get; set; }

        [JsonProperty("order_type")]
        public DeribitOrderType OrderType { get; set; }

        [JsonProperty("liquidity")]
        public string Liquidity { get; set; }

        [JsonProperty("fee")]
        public decimal Fee { get; set; }

        [JsonProperty("fee_currency")]
        public string FeeCurrency { get; set; }

        [JsonProperty("state")]
        public DeribitOrderState State { get; set; }

        [JsonProperty("reduce_only")]
        public bool ReduceOnly { get; set; }

        [JsonProperty("self_trade")]
        public bool SelfTrade { get; set; }

        [JsonProperty("label")]
        public string Label { get; set; }

        [JsonProperty("underlying_price")]
        public decimal UnderlyingPrice { get; set; }
    }

    internal class DeribitTradesResult
    {
        [JsonProperty("trades")]
        public DeribitTrade[] Trades { get; set; } = Array.Empty<DeribitTrade>();

        [JsonProperty("has_more")]
        public bool HasMore { get; set; }
    }

    internal class DeribitDailyInfo
    {
        [JsonProperty("tick")]
        public long Timestamp { get; set; }
    }

    /// <summary>
    /// The instrument state the socket client keeps is the part's SymbolSubscription; the client asks it to take a
    /// ticker under the name UpdateTicker (its Update: true when the day statistics, open interest or Greeks changed).
    /// </summary>
    internal static class DeribitInstrumentStateExtensions
    {
        internal static bool UpdateTicker(this DeribitInstrumentState state, DeribitTicker ticker) => state.Update(ticker);
    }
}

// The kind and option type the part's instrument (Entities/Instrument) reads, and the state, day statistics and Greeks its
// ticker (Entities/Ticker) reads; the part names them and holds none.
namespace DeribitVendor.Entities
{
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum InstrumentKind
    {
        [EnumMember(Value = "spot")] Spot,
        [EnumMember(Value = "future")] Future,
        [EnumMember(Value = "option")] Option,
        [EnumMember(Value = "future_combo")] FutureCombo,
        [EnumMember(Value = "option_combo")] OptionCombo,
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum OptionType
    {
        None,
        [EnumMember(Value = "call")] Call,
        [EnumMember(Value = "put")] Put,
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum InstrumentState
    {
        [EnumMember(Value = "open")] Open,
        [EnumMember(Value = "closed")] Closed,
    }

    internal class TickerStats
    {
        [JsonProperty("high")]
        public decimal? High24 { get; set; }

        [JsonProperty("low")]
        public decimal? Low24 { get; set; }

        [JsonProperty("volume")]
        public decimal? Volume24 { get; set; }

        [JsonProperty("price_change")]
        public decimal? PriceChange { get; set; }
    }

    internal class Greeks
    {
        [JsonProperty("delta")]
        public double? Delta { get; set; }

        [JsonProperty("gamma")]
        public double? Gamma { get; set; }

        [JsonProperty("rho")]
        public double? Rho { get; set; }

        [JsonProperty("theta")]
        public double? Theta { get; set; }

        [JsonProperty("vega")]
        public double? Vega { get; set; }
    }
}

namespace DeribitVendor.Common
{
    /// <summary>The tick direction the part's trade (Common/JSONEndPoints) reads: the exchange's 0 to 3.</summary>
    internal enum TickDirection
    {
        PlusTick,
        ZeroPlusTick,
        MinusTick,
        ZeroMinusTick,
    }
}
