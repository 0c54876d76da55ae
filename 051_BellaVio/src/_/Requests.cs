/*
 * Defines request payloads sent as outgoing messages. Each class derives from OutgoingMessage, and
 * its constructor sets Message to a value taken from a.v. The JsonProperty attributes give the key
 * that Json.NET writes each field under. Callers fill the other properties after construction,
 * except where a constructor argument or an init-only setter fixes them.
 */
using Newtonsoft.Json;
using BellaVio.Models;

namespace 낭
{
    internal class AccountTypeRequest : OutgoingMessage
    {
        [JsonProperty("ACCOUNT")]
        public string Account { get; set; }

        [JsonProperty("TYPE")]
        public string Type { get; set; }

        public AccountTypeRequest()
        {
            Message = a.v.낒낞();
        }
    }

    internal class OrderRecordSearchRequest : OutgoingMessage
    {
        /// <summary>
        /// The setters are internal, so only code in this assembly can fill these search fields.
        /// </summary>
        [JsonProperty("ORDER_RECORD_SEARCH")]
        public string OrderRecordSearch { get; internal set; }
        [JsonProperty("ORDER_RECORD_ID")]
        public string RecordId { get; internal set; }
        [JsonProperty("ACCOUNT")]
        public string Account { get; internal set; }

        public OrderRecordSearchRequest()
        {
            Message = a.v.낒낮();
        }
    }

    internal class AccountDataRequest : OutgoingMessage
    {
        [JsonProperty("ACCOUNT")]
        public string Account { get; set; }

        public AccountDataRequest()
        {
            Message = a.v.낭낿();
        }
    }

    internal class AccountStateRequest : OutgoingMessage
    {
        [JsonProperty("ACCOUNT")]
        public string Account { get; set; }

        public AccountStateRequest()
        {
            Message = a.v.낭낒();
        }
    }

    /// <summary>
    /// It has no fields of its own, so the request is told apart only by its Message value.
    /// </summary>
    internal class BasicRequest : OutgoingMessage
    {
        public BasicRequest()
        {
            Message = a.v.낭낭();
        }
    }

    internal class StrategySelectorRequest : OutgoingMessage
    {
        /// <summary>
        /// This nested object uses camel-case keys, unlike the upper-case keys of the requests.
        /// </summary>
        [JsonProperty("STRATEGY_SELECTOR")]
        public StrategySelector StrategySelector { get; set; }

        public StrategySelectorRequest()
        {
            Message = a.v.낭넌();
        }
    }

    /// <summary>
    /// This is a plain nested payload, not an OutgoingMessage. It has no Message and is sent only
    /// inside StrategySelectorRequest.
    /// </summary>
    internal class StrategySelector
    {
        [JsonProperty("traderId")]
        public string TraderId { get; set; }

        [JsonProperty("wantsStopped")]
        public bool WantsStopped { get; set; }

        [JsonProperty("wantsActive")]
        public bool WantsActive { get; set; }
    }

    internal class OrderRequestsBatchRequest : OutgoingMessage
    {
        /// <summary>
        /// Sends several order updates in one message, whereas SingleOrderRequest carries one
        /// update under ORDER_REQUEST.
        /// </summary>
        [JsonProperty("ORDER_REQUESTS")]
        public ValratecOrderUpdateModel[] OrderRequests { get; set; }

        public OrderRequestsBatchRequest()
        {
            Message = a.v.낭냶();
        }
    }

    internal class SingleOrderRequest : OutgoingMessage
    {
        [JsonProperty("ORDER_REQUEST")]
        public ValratecOrderUpdateModel OrderRequest { get; set; }

        public SingleOrderRequest()
        {
            Message = a.v.낭냎();
        }
    }

    internal class MarketGroupRequest : OutgoingMessage
    {
        /// <summary>
        /// The property named Exchange is written under the SYMBOL key, as it is in
        /// SymbolOrGroupRequest.
        /// </summary>
        [JsonProperty("SYMBOL")]
        public string Exchange { get; set; }

        [JsonProperty("MARKET_GROUP")]
        public string MarketGroup { get; set; }

        public MarketGroupRequest()
        {
            Message = a.v.낭낰();
        }
    }

    internal class SymbolRequest : OutgoingMessage
    {
        /// <summary>
        /// The property is get-only and set only by the constructor, so the symbol is fixed once
        /// the request is built. Json.NET still writes public get-only properties.
        /// </summary>
        [JsonProperty("EXCH_SYM")]
        public string Symbol { get; }

        public SymbolRequest(string symbol)
        {
            Message = a.v.낭낣();
            Symbol = symbol;
        }
    }

    internal class OptionChainRequest : OutgoingMessage
    {
        [JsonProperty("EXCH_SYM")]
        public string ExchangeSymbol { get; set; }

        [JsonProperty("MARKET_GROUP")]
        public string MarketGroup { get; set; }

        /// <summary>
        /// These are non-nullable value fields, so if left unset they hold 0 and false rather than
        /// null.
        /// </summary>
        [JsonProperty("OPTION_TYPE")]
        public int OptionType { get; set; }

        [JsonProperty("NEAR_MONEY")]
        public bool NearMoney { get; set; }

        public OptionChainRequest()
        {
            Message = a.v.낭냯();
        }
    }

    internal class SymbolOrGroupRequest : OutgoingMessage
    {
        [JsonProperty("SYMBOL")]
        public string Exchange { get; set; }

        [JsonProperty("SYMBOL_OR_GROUP")]
        public string SymbolOrGroup { get; set; }

        public SymbolOrGroupRequest()
        {
            Message = a.v.낭냬();
        }
    }

    internal class SymbolSearchRequest : OutgoingMessage
    {
        [JsonProperty("PREFER_ACTIVE")]
        public bool PreferActive { get; set; }

        [JsonProperty("MAX_COUNT")]
        public int MaxCount { get; set; }

        [JsonProperty("SEARCH_VALUE")]
        public string SearchFilter { get; set; }

        public SymbolSearchRequest()
        {
            Message = a.v.낭납();
        }
    }

    internal class UpdateRateRequest : OutgoingMessage
    {
        /// <summary>
        /// Init-only: the rate can be set only in an object initializer, for example new
        /// UpdateRateRequest { MaxUpdatesPerSecond = 10 }, and stays fixed afterward.
        /// </summary>
        [JsonProperty("MAX_UPDATES_PER_SECOND")]
        public int MaxUpdatesPerSecond { get; init; }

        public UpdateRateRequest()
        {
            Message = a.v.낭낷();
        }
    }
}
