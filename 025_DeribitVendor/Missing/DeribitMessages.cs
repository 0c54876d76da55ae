// The JSON-RPC envelope and the market-data models of the Deribit client, written from their callers
// (DeribitWebSocketApi, 냎냃, DeribitMarketDataVendor). Field names are those of the exchange's public API; the envelope
// keys the part reads through its hidden string table are read here through the same accessors. The error of a reply
// is the part's JsonRpcError (alias DeribitError).
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;

namespace DeribitVendor
{
    /// <summary>A request; each gets the next id of the process when it is made.</summary>
    internal class DeribitRequest
    {
        private static long nextId;

        [JsonProperty("jsonrpc")]
        public string JsonRpc { get; set; } = "2.0";

        [JsonProperty("id")]
        public long Id { get; set; } = Interlocked.Increment(ref nextId);

        [JsonProperty("method")]
        public string Method { get; set; }

        [JsonProperty("params", NullValueHandling = NullValueHandling.Ignore)]
        public Dictionary<string, object> Params { get; set; }
    }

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
    internal enum DeribitInstrumentKind
    {
        [EnumMember(Value = "spot")] Spot,
        [EnumMember(Value = "future")] Future,
        [EnumMember(Value = "option")] Option,
        [EnumMember(Value = "future_combo")] FutureCombo,
        [EnumMember(Value = "option_combo")] OptionCombo,
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum DeribitOptionType
    {
        None,
        [EnumMember(Value = "call")] Call,
        [EnumMember(Value = "put")] Put,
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

    internal class DeribitInstrument
    {
        public DeribitInstrument()
        {
        }

        public DeribitInstrument(bool isSynthetic) => this.IsSynthetic = isSynthetic;

        [JsonIgnore]
        public bool IsSynthetic { get; }

        [JsonIgnore]
        public string Id => this.Name;

        [JsonProperty("instrument_name")]
        public string Name { get; set; }

        [JsonProperty("kind")]
        public DeribitInstrumentKind Kind { get; set; }

        [JsonProperty("base_currency")]
        public string BaseCurrency { get; set; }

        [JsonProperty("quote_currency")]
        public string QuoteCurrency { get; set; }

        [JsonProperty("settlement_currency")]
        public string SettlementCurrency { get; set; }

        /// <summary>Linear contracts settle in USDC.</summary>
        [JsonIgnore]
        public bool IsUSDCBased => this.SettlementCurrency == "USDC";

        [JsonProperty("tick_size")]
        public decimal TickSize { get; set; }

        [JsonProperty("contract_size")]
        public decimal ContractSize { get; set; }

        [JsonProperty("min_trade_amount")]
        public decimal MinTradeAmount { get; set; }

        [JsonProperty("is_active")]
        public bool IsActive { get; set; }

        [JsonProperty("expiration_timestamp")]
        public long ExpirationTimestamp { get; set; }

        [JsonProperty("creation_timestamp")]
        public long CreationTimestamp { get; set; }

        [JsonProperty("option_type")]
        public DeribitOptionType OptionType { get; set; }

        [JsonProperty("settlement_period")]
        public string SettlementPeriod { get; set; }

        [JsonProperty("strike")]
        public decimal StrikePrice { get; set; }

        [JsonProperty("maker_commission")]
        public decimal MakerCommission { get; set; }

        [JsonProperty("taker_commission")]
        public decimal TakerCommission { get; set; }

        [JsonProperty("max_leverage")]
        public decimal Leverage { get; set; }
    }

    /// <summary>The strikes of one expiry; the first strike's ticker carries the underlying price of a synthetic underlier.</summary>
    internal class DeribitOptionSerie(DateTime expirationTime)
    {
        public DateTime ExpirationTime { get; } = expirationTime;

        public List<DeribitInstrument> Strikes { get; } = new();

        public DeribitInstrument StrikeForSynthetic => this.Strikes.FirstOrDefault();

        public void AddStrike(DeribitInstrument strike) => this.Strikes.Add(strike);
    }

    internal class DeribitTrade
    {
        [JsonProperty("instrument_name")]
        public string InstrumentName { get; set; }

        [JsonProperty("trade_id")]
        public string TradeId { get; set; }

        [JsonProperty("price")]
        public decimal Price { get; set; }

        [JsonProperty("amount")]
        public decimal Amount { get; set; }

        [JsonProperty("timestamp")]
        public long Timestamp { get; set; }

        [JsonProperty("direction")]
        public DeribitDirection Direction { get; set; }

        // The fields of a user trade (private/get_user_trades_by_instrument_and_time, the user.changes channel).
        [JsonProperty("order_id")]
        public string OrderId { get; set; }

        [JsonProperty("trade_seq")]
        public string TradeSeq { get; set; }

        [JsonProperty("index_price")]
        public decimal IndexPrice { get; set; }

        [JsonProperty("mark_price")]
        public decimal MarkPrice { get; set; }

        [JsonProperty("order_type")]
        public DeribitOrderType OrderType { get; set; }

        [JsonProperty("liquidation")]
        public string Liquidation { get; set; }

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

        [JsonProperty("iv")]
        public decimal OptionImpliedVolatility { get; set; }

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

    /// <summary>Bars as parallel arrays; status "ok" or "no_data".</summary>
    internal class DeribitChartResult
    {
        [JsonProperty("status")]
        public string Status { get; set; }

        [JsonProperty("ticks")]
        public long[] Ticks { get; set; } = Array.Empty<long>();

        [JsonProperty("open")]
        public decimal[] Open { get; set; }

        [JsonProperty("high")]
        public decimal[] High { get; set; }

        [JsonProperty("low")]
        public decimal[] Low { get; set; }

        [JsonProperty("close")]
        public decimal[] Close { get; set; }

        [JsonProperty("cost")]
        public decimal[] Cost { get; set; }

        public bool NoData => this.Status == "no_data";

        public bool IsSuccess => this.Status == "ok";

        public int Count => this.Ticks.Length;
    }

    internal class DeribitQuote
    {
        [JsonProperty("instrument_name")]
        public string InstrumentName { get; set; }

        [JsonProperty("timestamp")]
        public long Timestamp { get; set; }

        [JsonProperty("best_bid_price")]
        public decimal BidPrice { get; set; }

        [JsonProperty("best_bid_amount")]
        public decimal BidSize { get; set; }

        [JsonProperty("best_ask_price")]
        public decimal AskPrice { get; set; }

        [JsonProperty("best_ask_amount")]
        public decimal AskSize { get; set; }
    }

    internal class DeribitDailyInfo
    {
        [JsonProperty("tick")]
        public long Timestamp { get; set; }
    }

    internal class DeribitTickerStats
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

    internal class DeribitGreeks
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

    internal class DeribitTicker
    {
        [JsonProperty("instrument_name")]
        public string InstrumentName { get; set; }

        [JsonProperty("timestamp")]
        public long Timestamp { get; set; }

        [JsonProperty("underlying_index")]
        public string UnderlyingIndex { get; set; }

        [JsonProperty("underlying_price")]
        public decimal UnderlyingPrice { get; set; }

        [JsonProperty("open_interest")]
        public decimal OpenInterest { get; set; }

        [JsonProperty("stats")]
        public DeribitTickerStats Stats { get; set; } = new();

        [JsonProperty("best_ask_price")]
        public decimal? BestAsk { get; set; }

        [JsonProperty("best_ask_amount")]
        public decimal? BestAskAmount { get; set; }

        [JsonProperty("best_bid_price")]
        public decimal? BestBid { get; set; }

        [JsonProperty("best_bid_amount")]
        public decimal? BestBidAmount { get; set; }

        [JsonProperty("last_price")]
        public decimal? LastPrice { get; set; }

        [JsonProperty("greeks")]
        public DeribitGreeks Greeks { get; set; }

        [JsonProperty("mark_iv")]
        public double DefaultIV { get; set; }

        [JsonProperty("mark_price")]
        public decimal MarkPrice { get; set; }
    }

    /// <summary>One level: [action, price, amount].</summary>
    [JsonConverter(typeof(DeribitOrderBookItemConverter))]
    internal class DeribitOrderBookItem
    {
        public DeribitOrderBookAction Type { get; set; }

        public decimal Price { get; set; }

        public decimal Size { get; set; }
    }

    internal class DeribitOrderBookItemConverter : JsonConverter<DeribitOrderBookItem>
    {
        public override DeribitOrderBookItem ReadJson(JsonReader reader, Type objectType, DeribitOrderBookItem existingValue, bool hasExistingValue, JsonSerializer serializer)
        {
            var array = JArray.Load(reader);
            return new DeribitOrderBookItem
            {
                Type = array[0].ToObject<DeribitOrderBookAction>(serializer),
                Price = array[1].Value<decimal>(),
                Size = array[2].Value<decimal>()
            };
        }

        public override void WriteJson(JsonWriter writer, DeribitOrderBookItem value, JsonSerializer serializer) =>
            serializer.Serialize(writer, new object[] { value.Type, value.Price, value.Size });
    }

    internal class DeribitOrderBook
    {
        [JsonProperty("instrument_name")]
        public string InstrumentName { get; set; }

        [JsonProperty("timestamp")]
        public long Timestamp { get; set; }

        [JsonProperty("asks")]
        public DeribitOrderBookItem[] Asks { get; set; } = Array.Empty<DeribitOrderBookItem>();

        [JsonProperty("bids")]
        public DeribitOrderBookItem[] Bids { get; set; } = Array.Empty<DeribitOrderBookItem>();
    }

    /// <summary>What the socket client keeps per subscribed instrument: its channels and last quote and ticker.</summary>
    internal class DeribitInstrumentState
    {
        public List<string> ChannelSubs { get; } = new();

        public bool IsUsedForSynthetic { get; set; }

        public bool IsTickerSelfSubscribed { get; set; }

        public bool HasSubscriptions => this.ChannelSubs.Count > 0 || this.IsUsedForSynthetic;

        public DeribitQuote LastQuote { get; set; }

        public decimal UnderlyingPrice { get; set; }

        /// <summary>The last ticker, the instrument's day bar.</summary>
        public DeribitTicker DayBar { get; set; }

        /// <summary>Keeps the ticker; true when it is the first or its day values changed.</summary>
        public bool UpdateTicker(DeribitTicker ticker)
        {
            var previous = this.DayBar;
            this.DayBar = ticker;
            return previous == null
                || previous.LastPrice != ticker.LastPrice
                || previous.BestBid != ticker.BestBid
                || previous.BestAsk != ticker.BestAsk
                || previous.OpenInterest != ticker.OpenInterest
                || previous.DefaultIV != ticker.DefaultIV;
        }
    }
}
