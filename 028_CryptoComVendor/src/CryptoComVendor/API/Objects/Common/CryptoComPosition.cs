/*
 * Maps one position record from JSON into nullable numeric fields and derives side, average entry
 * price, basket and open-position flags from them. Quantity, OpenPositionCost and SymbolType drive
 * every derived member, so a value missing from the payload changes those results rather than
 * failing deserialization. HasSameState compares two snapshots on symbol, open cost and quantity
 * only, which lets callers tell when a position changed while ignoring price and PnL movement.
 */
using CryptoComVendor.API.Enums;
using Newtonsoft.Json;

namespace CryptoComVendor.API.Objects.Common {

    internal partial class CryptoComPosition {
        #region Properties
        /// <summary>
        /// Id is just SymbolId, so positions are keyed by instrument name alone and AccountId plays
        /// no part in it.
        /// </summary>
        [JsonIgnore]
        public string Id => SymbolId;

        [JsonProperty("account_id")]
        public string AccountId {
            get => accountId;
            set => accountId = value;
        }

        [JsonProperty("instrument_name")]
        public string SymbolId {
            get => symbolId;
            set => symbolId = value;
        }

        [JsonProperty("quantity")]
        public double? Quantity {
            get => quantity;
            set => quantity = value;
        }

        [JsonProperty("liquidation_price")]
        public double? LiquidationPrice {
            get => liquidationPrice;
            set => liquidationPrice = value;
        }

        [JsonProperty("session_unrealized_pnl")]
        public double? SessionUnlealizedPnl {
            get => sessionUnrealizedPnl;
            set => sessionUnrealizedPnl = value;
        }

        [JsonProperty("mark_price")]
        public double? MarkPrice {
            get => markPrice;
            set => markPrice = value;
        }

        /// <summary>
        /// Milliseconds since the Unix epoch; a missing key leaves 0, which UpdateTimeUTC turns
        /// into the epoch itself.
        /// </summary>
        [JsonProperty("update_timestamp_ms")]
        internal long UpdateTimestamp { get; set; }

        [JsonIgnore]
        public DateTime UpdateTimeUTC => DateTimeOffset.FromUnixTimeMilliseconds(UpdateTimestamp).UtcDateTime;

        [JsonProperty("session_pnl")]
        public double? SessionPnl {
            get => sessionPnl;
            set => sessionPnl = value;
        }

        [JsonProperty("open_position_pnl")]
        public double? Pnl {
            get => pnl;
            set => pnl = value;
        }

        [JsonProperty("cost")]
        public double? Cost {
            get => cost;
            set => cost = value;
        }

        [JsonProperty("open_pos_cost")]
        public double? OpenPositionCost {
            get => openPositionCost;
            set => openPositionCost = value;
        }

        [JsonProperty("type")]
        public string SymbolType {
            get => symbolType;
            set => symbolType = value;
        }

        /// <summary>
        /// Any quantity above zero is Buy; zero, negative and null quantities all give Sell,
        /// because a lifted comparison with null is false.
        /// </summary>
        [JsonIgnore]
        public CryptoComSide Side => Quantity > 0 ? CryptoComSide.Buy : CryptoComSide.Sell;

        /// <summary>
        /// Divides open cost by quantity in decimal, e.g. cost 500 over quantity 10 gives 50; a
        /// null in either gives null, and a zero quantity makes the decimal division throw
        /// DivideByZeroException.
        /// </summary>
        [JsonIgnore]
        public double? AveragePrice => OpenPositionCost == null || Quantity == null ? default(double?) : (double?)((decimal)OpenPositionCost.Value / (decimal)Quantity);

        [JsonIgnore]
        public bool IsBasket => SymbolType == BASKET_POSITION_SYMBOL_TYPE;

        /// <summary>
        /// A null OpenPositionCost is not equal to 0, so it counts as open unless the position is a
        /// basket.
        /// </summary>
        [JsonIgnore]
        public bool IsOpenPosition => OpenPositionCost != 0 && !IsBasket;
        #endregion
        #region Fields
        private string accountId;
        private string symbolId;
        private double? quantity;
        private double? liquidationPrice;
        private double? sessionUnrealizedPnl;
        private double? markPrice;
        private double? sessionPnl;
        private double? pnl;
        private double? cost;
        private double? openPositionCost;
        private string symbolType;
        #endregion
        #region Methods
        /// <summary>
        /// Nulls compare equal to each other here, so two snapshots that both lack a quantity
        /// match; other must not be null because its members are read directly.
        /// </summary>
        internal bool HasSameState(CryptoComPosition other) {
            if (Id == other.Id && OpenPositionCost == other.OpenPositionCost) {
                return Quantity == other.Quantity;
            }
            return false;
        }
        #endregion
    }
}
