/*
 * Describes a close-position request. Only the instrument id and the order id go into the JSON;
 * the margin flag stays in code.
 */
using Newtonsoft.Json;

namespace CryptoComVendor.API.Entities
{
    class ClosePositionInfo
    {
        /// <summary>
        /// `SymbolId` reads `Id` from this symbol at serialization time, so a null symbol fails
        /// only then.
        /// </summary>
        private readonly ICryptoComInstrument Symbol;

        [JsonProperty("instrument_name")]
        internal string SymbolId => this.Symbol.Id;

        [JsonProperty("order_id")]
        public string OrderId { get; private set; }

        [JsonIgnore]
        public bool IsMarginTradingRequest { get; set; }

        public ClosePositionInfo(ICryptoComInstrument symbol, string orderId, bool isMarginTradingRequest)
        {
            this.Symbol = symbol;
            this.OrderId = orderId;
            this.IsMarginTradingRequest = isMarginTradingRequest;
        }
    }
}
