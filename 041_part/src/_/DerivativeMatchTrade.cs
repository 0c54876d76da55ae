/*
 * Holds one derivative match-trade record read by Newtonsoft.Json, adding direction, offset, order
 * id, symbol and contract code to what DerivativeTrade already maps. It replaces the two virtual
 * base members with its own JSON fields: TradeId returns "match_id" instead of "trade_id", and
 * CreateTime reads "create_date" as Unix milliseconds, falling back to the base "created_at"
 * handling only when "create_date" is absent.
 */
namespace 낣
{
    using 낰;
    using HuobiGlobalFullVendor.API;
    using Newtonsoft.Json;
    using System;

    internal class DerivativeMatchTrade : DerivativeTrade
    {
        private HoubiGlobalSide side;
        private HoubiGlobalDirevativeOrderOffset offset;
        private string orderId;
        private string symbol;
        private string contractCode;
        /// <summary>
        /// The base "trade_id" field is still filled during deserialization, but for this type
        /// TradeId ignores it and returns this value.
        /// </summary>
        [JsonProperty("match_id")]
        internal string matchId;
        [JsonProperty("create_date")]
        internal long? createDate;

        public DerivativeMatchTrade()
        {
        }

        [JsonProperty("direction")]
        public HoubiGlobalSide Side
        {
            get => 
                this.side;
            set => 
                this.side = value;
        }

        [JsonProperty("offset")]
        public HoubiGlobalDirevativeOrderOffset Offset
        {
            get => 
                this.offset;
            set => 
                this.offset = value;
        }

        [JsonProperty("order_id_str")]
        public string OrderId
        {
            get => 
                this.orderId;
            set => 
                this.orderId = value;
        }

        [JsonProperty("symbol")]
        public string Symbol
        {
            get => 
                this.symbol;
            set => 
                this.symbol = value;
        }

        [JsonProperty("contract_code")]
        public string ContractCode
        {
            get => 
                this.contractCode;
            set => 
                this.contractCode = value;
        }

        public override string TradeId =>
            this.matchId;

        /// <summary>
        /// A create_date of 1000 gives one second past the Unix epoch in UTC; with no create_date
        /// the base getter runs, which returns DateTime.MinValue if created_at is missing too.
        /// </summary>
        public override DateTime CreateTime
        {
            get
            {
                if (!this.createDate.HasValue)
                {
                    return base.CreateTime;
                }
                return DateTimeOffset.FromUnixTimeMilliseconds(this.createDate.Value).UtcDateTime;
            }
        }
    }
}
