/*
 * Maps one order record from JSON, adding account, side, prices, fee rates, fill totals and timing
 * to the members inherited from CryptoComOrderBase. Timestamps arrive as raw integers and become
 * UTC DateTime values only when read, while execution instructions stay a raw string array that
 * IsPostOnly searches. Status, order type and time in force are nullable, so a record lacking them
 * leaves null, and IsPartialFilled then reads false instead of failing.
 */
using CryptoComVendor.API.Enums;
using Newtonsoft.Json;

namespace CryptoComVendor.API.Objects {

    internal class CryptoComOrder : CryptoComOrderBase {
        #region Constants
        /// <summary>
        /// The exact, case-sensitive token IsPostOnly looks for inside ExecInstructions.
        /// </summary>
        internal const string PostOnlyExecInstruction = "POST_ONLY";
        #endregion
        #region Properties
        [JsonProperty("account_id")]
        public string AccountId {
            get => accountId;
            set => accountId = value;
        }

        /// <summary>
        /// Nullable so that a response without status still deserializes; IsPartialFilled treats
        /// null as not active.
        /// </summary>
        [JsonProperty("status")]
        public CryptoComOrderStatus? Status {
            get => status;
            set => status = value;
        }

        /// <summary>
        /// Not nullable: a record without side keeps the enum's default value rather than null.
        /// </summary>
        [JsonProperty("side")]
        public CryptoComSide Side {
            get => side;
            set => side = value;
        }

        [JsonProperty("trigger_price")]
        public double TriggerPrice {
            get => triggerPrice;
            set => triggerPrice = value;
        }

        [JsonProperty("limit_price")]
        public double Price {
            get => price;
            set => price = value;
        }

        [JsonProperty("order_value")]
        public double OrderValue {
            get => orderValue;
            set => orderValue = value;
        }

        [JsonProperty("maker_fee_rate")]
        public double MakerFeeRate {
            get => makerFeeRate;
            set => makerFeeRate = value;
        }

        [JsonProperty("taker_fee_rate")]
        public double TakerFeeRate {
            get => takerFeeRate;
            set => takerFeeRate = value;
        }

        [JsonProperty("quantity")]
        public double Quantity {
            get => quantity;
            set => quantity = value;
        }

        [JsonProperty("ref_price")]
        public double RefPrice {
            get => refPrice;
            set => refPrice = value;
        }

        [JsonProperty("order_id")]
        public string Id {
            get => id;
            set => id = value;
        }

        [JsonProperty("client_oid")]
        public string ClientId {
            get => clientId;
            set => clientId = value;
        }

        /// <summary>
        /// Read from the payload but used by no member here; CreationTimeUTC converts the
        /// millisecond CreateTime instead.
        /// </summary>
        [JsonProperty("create_time_ns")]
        internal long CreateTimeNs { get; set; }

        /// <summary>
        /// Unix milliseconds; a missing key leaves 0, so CreationTimeUTC then reports the Unix
        /// epoch.
        /// </summary>
        [JsonProperty("create_time")]
        internal long CreateTime { get; set; }

        [JsonIgnore]
        public DateTime CreationTimeUTC => DateTimeOffset.FromUnixTimeMilliseconds(CreateTime).UtcDateTime;

        [JsonProperty("update_time")]
        internal long UpdateTime { get; set; }

        [JsonIgnore]
        public DateTime UpdateTimeUTC => DateTimeOffset.FromUnixTimeMilliseconds(UpdateTime).UtcDateTime;

        [JsonProperty("order_type")]
        public CryptoComOrderType? Type {
            get => type;
            set => type = value;
        }

        [JsonProperty("instrument_name")]
        public string SymbolId {
            get => symbolId;
            set => symbolId = value;
        }

        /// <summary>
        /// Quantity filled so far; IsPartialFilled tests it against zero.
        /// </summary>
        [JsonProperty("cumulative_quantity")]
        public double CumulativeQuantity {
            get => cumulativeQuantity;
            set => cumulativeQuantity = value;
        }

        [JsonProperty("cumulative_value")]
        public double CumulativeValue {
            get => cumulativeValue;
            set => cumulativeValue = value;
        }

        [JsonProperty("cumulative_fee")]
        public double CumulativeFee {
            get => cumulativeFee;
            set => cumulativeFee = value;
        }

        [JsonProperty("avg_price")]
        public double AveragePrice {
            get => averagePrice;
            set => averagePrice = value;
        }

        [JsonProperty("fee_instrument_name")]
        public string FeeCurrency {
            get => feeCurrency;
            set => feeCurrency = value;
        }

        [JsonProperty("time_in_force")]
        public CryptoComTimeInForce? TimeInForce {
            get => timeInForce;
            set => timeInForce = value;
        }

        /// <summary>
        /// Internal but still filled from JSON because the JsonProperty attribute opts it in; null
        /// when the key is absent.
        /// </summary>
        [JsonProperty("exec_inst")]
        internal string[] ExecInstructions { get; set; }

        /// <summary>
        /// No instruction array gives false, and the match is on whole array entries, so POST_ONLY
        /// must appear as its own element.
        /// </summary>
        [JsonIgnore]
        public bool IsPostOnly => ExecInstructions?.Contains(PostOnlyExecInstruction) ?? false;

        /// <summary>
        /// True only while the order is Active and something has filled, e.g. Active with 0.5 of 2
        /// filled; any other status, or Active with nothing filled, gives false.
        /// </summary>
        [JsonIgnore]
        public bool IsPartialFilled => Status == CryptoComOrderStatus.Active && CumulativeQuantity > 0;
        #endregion
        #region Fields
        private string accountId;
        private CryptoComOrderStatus? status;
        private CryptoComSide side;
        private double triggerPrice;
        private double price;
        private double orderValue;
        private double makerFeeRate;
        private double takerFeeRate;
        private double quantity;
        private double refPrice;
        private string id;
        private string clientId;
        private CryptoComOrderType? type;
        private string symbolId;
        private double cumulativeQuantity;
        private double cumulativeValue;
        private double cumulativeFee;
        private double averagePrice;
        private string feeCurrency;
        private CryptoComTimeInForce? timeInForce;
        #endregion
    }
}
