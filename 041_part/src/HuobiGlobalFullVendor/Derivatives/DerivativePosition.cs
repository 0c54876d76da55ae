/*
 * Holds one derivatives position as read from JSON, and derives three things from it: an identity
 * key, an active flag and a change test. Id joins the contract code with LONG or SHORT, so the two
 * sides of one contract get separate keys. HasChanged compares volume and Price, which is the open
 * average, against another snapshot of the same position.
 */
using HuobiGlobalFullVendor.API;
using Newtonsoft.Json;

namespace HuobiGlobalFullVendor.Derivatives {
    internal class DerivativePosition {
        [JsonProperty("Symbol")]
        public string Symbol {
            get; set;
        }

        [JsonProperty("contract_code")]
        public string ContractCode {
            get; set;
        }

        /// <summary>
        /// 持仓，所持有的仓位
        /// </summary>
        [JsonProperty("volume")]
        public double Volume {
            get; set;
        }

        [JsonProperty("available")]
        public double Available {
            get; set;
        }

        [JsonProperty("frozen")]
        public double Frozen {
            get; set;
        }

        /// <summary>
        /// 开仓均价，即所持仓位的开仓均价
        /// </summary>
        [JsonProperty("cost_open")]
        public double CostOpen {
            get; set;
        }

        /// <summary>
        /// 持仓均价，即所持仓位的持仓均价
        /// </summary>
        [JsonProperty("cost_hold")]
        public double PositionPrice {
            get; set;
        }

        [JsonProperty("last_price")]
        public double LastPrice {
            get; set;
        }

        /// <summary>
        /// 当前杠杆倍数
        /// </summary>
        [JsonProperty("lever_rate")]
        public int LeverRate {
            get; set;
        }

        /// <summary>
        /// 仓位保证金
        /// </summary>
        [JsonProperty("position_margin")]
        public double Margin {
            get; set;
        }

        /// <summary>
        /// Direction of positions.
        /// </summary>
        [JsonProperty("direction")]
        public HoubiGlobalSide Side {
            get; set;
        }

        /// <summary>
        /// 已实现盈亏
        /// </summary>
        [JsonProperty("profit")]
        public double Profit {
            get; set;
        }

        /// <summary>
        /// 未实现盈亏
        /// </summary>
        [JsonProperty("profit_unreal")]
        public double UnrealProfit {
            get; set;
        }

        /// <summary>
        /// Returns true if the position has not zero volume
        /// </summary>
        public bool IsActive => Volume > 0;

        /// <summary>
        /// Any Side other than Buy gives SHORT, and no separator is added, so "BTC-USDT" with Buy
        /// gives "BTC-USDTLONG". The member is virtual, so subclasses can extend the key.
        /// </summary>
        public virtual string Id => ContractCode + (Side == HoubiGlobalSide.Buy ? "LONG" : "SHORT");

        /// <summary>
        /// Price reads the open average (cost_open), not PositionPrice (cost_hold), so HasChanged
        /// reacts only to changes in the open average.
        /// </summary>
        public double Price => CostOpen;

        /// <summary>
        /// Uses exact double inequality, so any difference in Volume or Price counts as a change.
        /// Margin, profits, LastPrice and the other fields are ignored. A null other throws a
        /// NullReferenceException on member access.
        /// </summary>
        internal virtual bool HasChanged<TPosition>(TPosition other)
            where
                TPosition : DerivativePosition => Volume != other.Volume || Price != other.Price;
    }
}
