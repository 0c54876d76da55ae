// The market-data models of the Deribit client, written from their callers (DeribitWebSocketApi, DeribitApiClient,
// DeribitMarketDataVendor). Field names are those of the exchange's public API. The reply envelope is the part's
// JsonRpcMessage/JsonRpcResult (aliases DeribitResponse, DeribitErrorResponse; DeribitRpcResult in DeribitClientTypes.cs), its error the
// part's JsonRpcError (alias DeribitError); the envelope keys the part's reader finds through its hidden string table are
// read here through the same accessors. The request, instrument, quote, ticker, bars, option series
// and book are the part's Entities/Request, Entities/Instrument, Entities/QuoteMessage, Entities/Ticker, API/Candles, Common/OptionsChain and
// Common/OrderBookNotification (aliases in GlobalUsings.cs).
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;

namespace DeribitVendor
{
    /// <summary>
    /// The part's reply envelope (src/DeribitVendor/JsonRpcMessage.cs) read where the socket reader finds a reply's
    /// parts: DeribitWebSocketApi.OnMessageReceived looks the error up under its hidden-table key a.j.냼 (a marker here,
    /// as the stub sends it), the envelope binds it by its plain name.
    /// </summary>
    internal partial class JsonRpcMessage
    {
        [JsonExtensionData]
        private IDictionary<string, JToken> otherKeys = new Dictionary<string, JToken>();

        [OnDeserialized]
        private void OnDeserializedError(StreamingContext context)
        {
            if (this.OtherKey(a.j.냼()) is { HasValues: true } error)
                this.Error = error.ToObject<JsonRpcError>();
        }

        protected JToken OtherKey(string key) => this.otherKeys.TryGetValue(key, out var value) ? value : null;
    }

    /// <summary>The part's typed reply: its result under the reader's key a.j.냘, as the error above.</summary>
    internal partial class JsonRpcResult<M>
    {
        [OnDeserialized]
        private void OnDeserializedResult(StreamingContext context)
        {
            if (this.OtherKey(a.j.냘()) is { Type: not JTokenType.Null } result)
                this.Result = result.ToObject<M>();
        }
    }

    internal class DeribitResponseWaiter<T> : 냎.DeribitPendingRequest<T>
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
