/*
 * Holds a futures position bound from JSON, mostly as nullable numbers so that absent fields stay
 * null, and derives a position key, an opening time and a side from them. Update merges a
 * 납.PositionChangeEvent into an existing instance. GetPositionId builds the same key statically
 * from a symbol, so code that has only a symbol can compute the key of a stored position.
 */
namespace 냬
{
    using Newtonsoft.Json;

    internal class PositionData
    {
        /// <summary>
        /// Bound directly as a field, unlike most members, which sit behind attributed properties
        /// with private backing fields.
        /// </summary>
        [JsonProperty("id")]
        internal string id;
        private string symbol;
        private double? realLeverage;
        /// <summary>
        /// Epoch milliseconds, read through OpenTime.
        /// </summary>
        [JsonProperty("openingTimestamp")]
        internal long? openingTimestamp;
        private double? currentQty;
        private double? currentComm;
        private double? unrealisedCost;
        private double? realisedGrossCost;
        private double? realisedCost;
        private bool isOpen;
        private double? realisedGrossPnl;
        private double? realisedPnl;
        private double? unrealisedPnl;
        private double? unrealisedPnlPcnt;
        private double? avgEntryPrice;
        private string settleCurrency;
        private double? liquidationPrice;
        private double? maintenanceMargin;
        private double? margin;

        /// <summary>
        /// Recomputed from Symbol on each read, so changing Symbol changes the key.
        /// </summary>
        public string PositionId => GetPositionId(Symbol);

        [JsonProperty("symbol")]
        public string Symbol
        {
            get { return symbol; }
            set { symbol = value; }
        }

        [JsonProperty("realLeverage")]
        public double? RealLeverage
        {
            get { return realLeverage; }
            set { realLeverage = value; }
        }

        /// <summary>
        /// A null openingTimestamp gives default(DateTime); otherwise 2000 becomes two seconds past
        /// the Unix epoch, in UTC.
        /// </summary>
        public System.DateTime OpenTime => openingTimestamp == null ? default : System.DateTimeOffset.FromUnixTimeMilliseconds(openingTimestamp.Value).UtcDateTime;

        [JsonProperty("currentQty")]
        public double? CurrentQty
        {
            get { return currentQty; }
            set { currentQty = value; }
        }

        [JsonProperty("currentComm")]
        public double? CurrentComm
        {
            get { return currentComm; }
            set { currentComm = value; }
        }

        [JsonProperty("unrealisedCost")]
        public double? UnrealisedCost
        {
            get { return unrealisedCost; }
            set { unrealisedCost = value; }
        }

        [JsonProperty("realisedGrossCost")]
        public double? RealisedGrossCost
        {
            get { return realisedGrossCost; }
            set { realisedGrossCost = value; }
        }

        [JsonProperty("realisedCost")]
        public double? RealisedCost
        {
            get { return realisedCost; }
            set { realisedCost = value; }
        }

        [JsonProperty("isOpen")]
        public bool IsOpen
        {
            get { return isOpen; }
            set { isOpen = value; }
        }

        [JsonProperty("realisedGrossPnl")]
        public double? RealisedGrossPnl
        {
            get { return realisedGrossPnl; }
            set { realisedGrossPnl = value; }
        }

        [JsonProperty("realisedPnl")]
        public double? RealisedPnl
        {
            get { return realisedPnl; }
            set { realisedPnl = value; }
        }

        [JsonProperty("unrealisedPnl")]
        public double? UnrealisedPnl
        {
            get { return unrealisedPnl; }
            set { unrealisedPnl = value; }
        }

        [JsonProperty("unrealisedPnlPcnt")]
        public double? UnrealisedPnlPcnt
        {
            get { return unrealisedPnlPcnt; }
            set { unrealisedPnlPcnt = value; }
        }

        [JsonProperty("avgEntryPrice")]
        public double? AvgEntryPrice
        {
            get { return avgEntryPrice; }
            set { avgEntryPrice = value; }
        }

        [JsonProperty("settleCurrency")]
        public string SettleCurrency
        {
            get { return settleCurrency; }
            set { settleCurrency = value; }
        }

        [JsonProperty("liquidationPrice")]
        public double? LiquidationPrice
        {
            get { return liquidationPrice; }
            set { liquidationPrice = value; }
        }

        /// <summary>
        /// The JSON name posMaint differs from the property name, so searches by wire name must use
        /// posMaint.
        /// </summary>
        [JsonProperty("posMaint")]
        public double? MaintenanceMargin
        {
            get { return maintenanceMargin; }
            set { maintenanceMargin = value; }
        }

        /// <summary>
        /// Bound from the JSON field posInit.
        /// </summary>
        [JsonProperty("posInit")]
        public double? Margin
        {
            get { return margin; }
            set { margin = value; }
        }

        /// <summary>
        /// A lifted comparison with null is false, so a null, 0 or negative quantity such as -2
        /// gives 냃낿, and only a positive one such as 3 gives 넊낮.
        /// </summary>
        public PositionSide Side => CurrentQty > 0 ? PositionSide.넊낮 : PositionSide.냃낿; // Check whether CurrentQty is greater than 0

        // Updates the remaining values from a change event.
        internal void Update(납.PositionChangeEvent value)
        {
            // Only non-null values overwrite, so an event carrying just RealisedPnl leaves the
            // other six unchanged. CurrentQty, AvgEntryPrice, the margins and the remaining fields
            // are never touched here, so Side and PositionId stay as before.
            if (value.RealisedGrossCost != null) RealisedGrossCost = value.RealisedGrossCost;
            if (value.RealisedGrossPnl != null) RealisedGrossPnl = value.RealisedGrossPnl;
            if (value.RealisedPnl != null) RealisedPnl = value.RealisedPnl;
            if (value.UnrealisedCost != null) UnrealisedCost = value.UnrealisedCost;
            if (value.UnrealisedPnl != null) UnrealisedPnl = value.UnrealisedPnl;
            if (value.LiquidationPrice != null) LiquidationPrice = value.LiquidationPrice;
            if (value.UnrealisedPnlPcnt != null) UnrealisedPnlPcnt = value.UnrealisedPnlPcnt;
        }

        // Unique position key for a contract.
        internal static string GetPositionId(string value)
        {
            // Appends a.ai.냈() to the symbol; C# concatenation treats a null value as empty, so
            // the result is then just that appended value.
            return value + a.ai.냈();
        }
    }
}
