/*
 * Deserializes a futures order reply, adding futures fields such as values, sizes, leverage, stop
 * and close flags, status and settle currency on top of OrderReplyBase. The derived members
 * combine these with base members: the update time is converted from milliseconds, the IsSLTP
 * tests read IsStopOrder, TimeInForce and OrderType from the base, and the fill test overrides the
 * base's. A FilledSize of 0 reports the order as unfilled even when FilledValue is nonzero,
 * because ?? only skips nulls.
 */
namespace 납
{
    using 냬냔 = 냬.냬냔;
    using 냬냨 = 냬.냬냨;

    using Newtonsoft.Json;

    internal class FuturesOrder : OrderReplyBase
    {
        private double? orderValue;
        private double? filledValue;
        private double? filledSize;
        private bool stopTriggered;
        private double? leverage;
        private bool forceHold;
        private bool closeOrder;
        private bool reduceOnly;
        private bool isActive;
        private string settleCurrency;
        private string status;
        /// <summary>
        /// Nullable, so an absent stopPriceType stays null rather than taking the enum's first
        /// value.
        /// </summary>
        private 냬냔? stopPriceType;

        /// <summary>
        /// Kept as raw epoch milliseconds bound straight from updatedAt; UpdatedAt converts it for
        /// callers.
        /// </summary>
        [JsonProperty("updatedAt")]
        internal long? updatedAt;

        [JsonProperty("value")]
        public double? Value
        {
            get { return orderValue; }
            set { orderValue = value; }
        }

        [JsonProperty("filledValue")]
        public double? FilledValue
        {
            get { return filledValue; }
            set { filledValue = value; }
        }

        [JsonProperty("filledSize")]
        public double? FilledSize
        {
            get { return filledSize; }
            set { filledSize = value; }
        }

        [JsonProperty("stopPriceType")]
        public 냬냔? StopPriceType { get => stopPriceType; set => stopPriceType = value; }

        [JsonProperty("stopTriggered")]
        public bool IsStopTriggered
        {
            get { return stopTriggered; }
            set { stopTriggered = value; }
        }

        [JsonProperty("leverage")]
        public double? Leverage
        {
            get { return leverage; }
            set { leverage = value; }
        }

        [JsonProperty("forceHold")]
        public bool IsForceHold
        {
            get { return forceHold; }
            set { forceHold = value; }
        }

        [JsonProperty("closeOrder")]
        public bool IsCloseOrder
        {
            get { return closeOrder; }
            set { closeOrder = value; }
        }

        [JsonProperty("reduceOnly")]
        public bool IsReduceOnly
        {
            get { return reduceOnly; }
            set { reduceOnly = value; }
        }

        [JsonProperty("isActive")]
        public bool IsActive
        {
            get { return isActive; }
            set { isActive = value; }
        }

        [JsonProperty("settleCurrency")]
        public string SettleCurrency
        {
            get { return settleCurrency; }
            set { settleCurrency = value; }
        }

        [JsonProperty("status")]
        public string Status
        {
            get { return status; }
            set { status = value; }
        }

        /// <summary>
        /// A missing updatedAt yields default(DateTime) rather than throwing, so DateTime.MinValue
        /// stands for an unknown time.
        /// </summary>
        public System.DateTime UpdatedAt => updatedAt == null ? default : System.DateTimeOffset.FromUnixTimeMilliseconds(updatedAt.Value).UtcDateTime;

        /// <summary>
        /// True only when all three hold: a stop order, no time in force, and order type 냬냨.냃냋.
        /// </summary>
        internal bool IsSLTP => IsStopOrder && TimeInForce == null && OrderType == 냬냨.냃냋;

        /// <summary>
        /// Narrows IsSLTP to orders without the closeOrder flag, so a close order never counts
        /// here.
        /// </summary>
        internal bool IsPartialSLTP => IsSLTP && !IsCloseOrder;

        /// <summary>
        /// Filled size is used when present, else filled value. If both are null, the order
        /// reports not filled.
        /// </summary>
        public override bool IsFilled => (FilledSize ?? FilledValue ?? 0) != 0;
    }
}
