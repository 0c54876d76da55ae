/*
 * Base shape for a derivative trade as read by Newtonsoft.Json, mapping snake_case keys such as
 * "trade_fee", "trade_volume" and "trade_price" onto fee, volume, price, role and profit
 * properties. Trade id and creation time are virtual and read-only, so a derived record can take
 * them from other JSON fields; here they come from "trade_id" and "created_at".
 */
namespace 낰
{
    using 낣;
    using Newtonsoft.Json;
    using System;

    internal class DerivativeTrade
    {
        /// <summary>
        /// TradeId and CreateTime have no setters, so these attributed fields are the only way JSON
        /// supplies their values.
        /// </summary>
        [JsonProperty("trade_id")]
        internal string tradeId;
        private double fee;
        private string feeAsset;
        private double volume;
        private double price;
        [JsonProperty("created_at")]
        internal long? createdAt;
        private string role;
        private double profit;
        private double realProfit;

        public DerivativeTrade()
        {
        }

        public virtual string TradeId =>
            this.tradeId;

        [JsonProperty("trade_fee")]
        public double Fee
        {
            get => 
                this.fee;
            set => 
                this.fee = value;
        }

        [JsonProperty("fee_asset")]
        public string FeeAsset
        {
            get => 
                this.feeAsset;
            set => 
                this.feeAsset = value;
        }

        [JsonProperty("trade_volume")]
        public double Volume
        {
            get => 
                this.volume;
            set => 
                this.volume = value;
        }

        [JsonProperty("trade_price")]
        public double Price
        {
            get => 
                this.price;
            set => 
                this.price = value;
        }

        /// <summary>
        /// With no "created_at" this returns default(DateTime), which is DateTime.MinValue;
        /// otherwise the value is read as Unix milliseconds and converted to UTC, so 1000 becomes
        /// one second past the Unix epoch.
        /// </summary>
        public virtual DateTime CreateTime
        {
            get
            {
                if (!this.createdAt.HasValue)
                {
                    return new DateTime();
                }
                return DateTimeOffset.FromUnixTimeMilliseconds(this.createdAt.Value).UtcDateTime;
            }
        }

        [JsonProperty("role")]
        public string Role
        {
            get => 
                this.role;
            set => 
                this.role = value;
        }

        [JsonProperty("profit")]
        public double Profit
        {
            get => 
                this.profit;
            set => 
                this.profit = value;
        }

        [JsonProperty("real_profit")]
        public double RealProfit
        {
            get => 
                this.realProfit;
            set => 
                this.realProfit = value;
        }
    }
}
