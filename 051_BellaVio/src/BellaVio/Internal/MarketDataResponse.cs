/*
 * One market data message can carry trades, quotes and depth snapshots together; a key missing
 * from the JSON leaves its array null.
 */
using Newtonsoft.Json;
using 낭;
using BellaVio.Data;

namespace BellaVio.Internal {
    internal class MarketDataResponse : ResponseMessage {

        [JsonProperty("TRADES")]
        public TradeRecord[] Trades { get; set; }

        [JsonProperty("QUOTES")]
        public 낭낫[] Quotes { get; set; }

        [JsonProperty("DEPTHS")]
        public DepthSnapshot[] Depths { get; set; }
    }
}
