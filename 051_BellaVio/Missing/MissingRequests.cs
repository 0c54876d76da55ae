using BellaVio.API;
using Newtonsoft.Json;

// Requests of the client ValratecMqttClient whose classes are not in the repository (the part's Korean-named copy of the client
// names them but their definitions are absent). Their message names and field names are this build's own: each
// message name is a marker made from the class name, since the real ones are hidden.
namespace 낭
{
    /// <summary>Security definitions of a list of symbols.</summary>
    internal class SecurityDefinitionsRequest : OutgoingMessage
    {
        [JsonProperty("EXCH_SYMS")]
        public string[] Symbols { get; set; }

        public SecurityDefinitionsRequest()
        {
            Message = "{SecurityDefinitionsRequest}";
        }
    }

    /// <summary>Bar history as indicator series (volume, OHLC, tick count) of a symbol, by ticks or by period.</summary>
    internal class IndicatorsHistoryRequest : OutgoingMessage
    {
        [JsonProperty("EXCH_SYM")]
        public string SymbolId { get; set; }

        [JsonProperty("TICKS_COUNT")]
        public int? TicksCount { get; set; }

        [JsonProperty("PERIOD")]
        public ValratecHistoryPeriod? Period { get; set; }

        [JsonProperty("PERIOD_MULTIPLIER")]
        public int? PeriodMultiplier { get; set; }

        [JsonProperty("INDICATORS")]
        public IndicatorSubscription[] Indicators { get; set; }

        public IndicatorsHistoryRequest(string symbolId, long maxBars)
        {
            Message = "{IndicatorsHistoryRequest}";
            SymbolId = symbolId;
            Indicators = new[] { a.v.넆(), a.v.냨(), a.v.냺(), a.v.낳(), a.v.냈(), a.v.낛() }
                .Select(label => new IndicatorSubscription { IndicatorLabel = label, MaxBars = maxBars })
                .ToArray();
        }
    }

    /// <summary>Trades of symbols' time ranges.</summary>
    internal class TimeAndSalesRequest : OutgoingMessage
    {
        [JsonProperty("PARAMETERS")]
        public TimeAndSalesRange[] Parameters { get; set; }

        public TimeAndSalesRequest()
        {
            Message = "{TimeAndSalesRequest}";
        }
    }

    internal class TimeAndSalesRange
    {
        [JsonProperty("EXCH_SYM")]
        public string SymbolId { get; set; }

        [JsonProperty("FROM_DATE")]
        public long FromDate { get; set; }

        [JsonProperty("TO_DATE")]
        public long ToDate { get; set; }

        [JsonProperty("MAX_LIMIT")]
        public int MaxLimit { get; set; }

        [JsonProperty("PREFER_EARLIER")]
        public bool PreferEarlier { get; set; }
    }

    /// <summary>Subscribes or unsubscribes symbols' quotes, trades or depth.</summary>
    internal class MarketDataSubscriptionRequest : OutgoingMessage
    {
        [JsonProperty("SUBSCRIBE")]
        public bool Subscribe { get; set; }

        [JsonProperty("SUBSCRIPTION_TYPE")]
        public ValratecSubscriptionType SubscriptionType { get; set; }

        [JsonProperty("SYMBOLS")]
        public string[] Symbols { get; set; }

        public MarketDataSubscriptionRequest(bool subscribe)
        {
            Message = "{MarketDataSubscriptionRequest}";
            Subscribe = subscribe;
        }
    }
}
