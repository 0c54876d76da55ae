/*
 * Holds deserialized account data: an account balance summary with its per-instrument position
 * balances, and a single executed trade. Each JsonProperty attribute maps a response key onto a
 * property with a public getter and setter backed by a private field, so the deserializer fills
 * the objects directly. The balance types offer FormattedCurrency as a computed view of the raw
 * instrument name. The trade converts its millisecond creation timestamp to UTC on demand.
 */
namespace CryptoComVendor.API.Models
{
    using System;
    using Newtonsoft.Json;
    using CryptoComVendor.API;
    using CryptoComVendor.API.Enums;
    using static CryptoComVendor.API.Strings.Literals;

    /// <summary>
    /// Totals across the account. PositionBalances holds the per-instrument breakdown as nested
    /// objects of the type below.
    /// </summary>
    internal class CryptoComBalance : CryptoComObject
    {
        private double available;
        private double margin;
        private double initMargin;
        private double maintenanceMargin;
        private double positionCost;
        private double cash;
        private double sessionUnrealizedPnl;
        private double sessionRealizedPnl;
        private CryptoComPositionBalance[] positionBalances;
        private string currency;
        private bool isLiquidating;

        [JsonProperty("total_available_balance")]
        public double Available
        {
            get => available;
            set => available = value;
        }

        [JsonProperty("total_margin_balance")]
        public double Margin
        {
            get => margin;
            set => margin = value;
        }

        [JsonProperty("total_initial_margin")]
        public double InitMargin
        {
            get => initMargin;
            set => initMargin = value;
        }

        [JsonProperty("total_maintenance_margin")]
        public double MaintenanceMargin
        {
            get => maintenanceMargin;
            set => maintenanceMargin = value;
        }

        [JsonProperty("total_position_cost")]
        public double PositionCost
        {
            get => positionCost;
            set => positionCost = value;
        }

        [JsonProperty("total_cash_balance")]
        public double Cash
        {
            get => cash;
            set => cash = value;
        }

        [JsonProperty("total_session_unrealized_pnl")]
        public double SessionUnlealizedPnl
        {
            get => sessionUnrealizedPnl;
            set => sessionUnrealizedPnl = value;
        }

        [JsonProperty("total_session_realized_pnl")]
        public double SessionRealizedPnl
        {
            get => sessionRealizedPnl;
            set => sessionRealizedPnl = value;
        }

        [JsonProperty("position_balances")]
        public CryptoComPositionBalance[] PositionBalances
        {
            get => positionBalances;
            set => positionBalances = value;
        }

        [JsonProperty("instrument_name")]
        public string Currency
        {
            get => currency;
            set => currency = value;
        }

        /// <summary>
        /// Computed from the current Currency value on each read rather than stored, so it follows
        /// any later change to Currency.
        /// </summary>
        public string FormattedCurrency => FormatCurrency(Currency);

        [JsonProperty("is_liquidating")]
        public bool IsLiquidating
        {
            get => isLiquidating;
            set => isLiquidating = value;
        }

        /// <summary>
        /// Joins Currency, the Separator() literal and Available. Available.ToString() with no
        /// arguments formats with the current culture, so the decimal mark can differ between
        /// machines.
        /// </summary>
        public override string ToString() => $"{Currency}{Separator()}{Available.ToString()}";
    }

    /// <summary>
    /// One entry of PositionBalances. Like the summary, it takes its currency from the
    /// instrument_name key and exposes a formatted view of it.
    /// </summary>
    internal class CryptoComPositionBalance : CryptoComObject
    {
        private double quantity;
        private double collateralWeight;
        private double collateralAmount;
        private double marketValue;
        private double maxWithdrawalBalance;
        private string currency;

        [JsonProperty("quantity")]
        public double Quantity
        {
            get => quantity;
            set => quantity = value;
        }

        [JsonProperty("collateral_weight")]
        public double CollateralWeight
        {
            get => collateralWeight;
            set => collateralWeight = value;
        }

        [JsonProperty("collateral_amount")]
        public double CollateralAmount
        {
            get => collateralAmount;
            set => collateralAmount = value;
        }

        [JsonProperty("market_value")]
        public double MarketValue
        {
            get => marketValue;
            set => marketValue = value;
        }

        [JsonProperty("max_withdrawal_balance")]
        public double MaxWithdrawalBalance
        {
            get => maxWithdrawalBalance;
            set => maxWithdrawalBalance = value;
        }

        [JsonProperty("instrument_name")]
        public string Currency
        {
            get => currency;
            set => currency = value;
        }

        public string FormattedCurrency => FormatCurrency(Currency);
    }

    /// <summary>
    /// One executed trade. Side, Price and Quantity describe the fill, and OrderId carries the
    /// order_id key of the order it belongs to.
    /// </summary>
    internal class CryptoComTrade : CryptoComEntity
    {
        private string accountId;
        private CryptoComSide side;
        private string symbolId;
        private double fee;
        private string id;
        private double price;
        private double quantity;
        private string orderId;

        /// <summary>
        /// Internal fields filled directly by the deserializer through their attributes;
        /// CreationTimeUTC reads createTime as Unix milliseconds.
        /// </summary>
        [JsonProperty("create_time")]
        internal long createTime;

        /// <summary>
        /// The nanosecond timestamp is only stored here; CreationTimeUTC derives from createTime
        /// alone.
        /// </summary>
        [JsonProperty("create_time_ns")]
        internal long createTimeNs;

        [JsonProperty("account_id")]
        public string AccountId
        {
            get => accountId;
            set => accountId = value;
        }

        [JsonProperty("side")]
        public CryptoComSide Side
        {
            get => side;
            set => side = value;
        }

        [JsonProperty("instrument_name")]
        public string SymbolId
        {
            get => symbolId;
            set => symbolId = value;
        }

        [JsonProperty("fees")]
        public double Fee
        {
            get => fee;
            set => fee = value;
        }

        [JsonProperty("trade_id")]
        public string Id
        {
            get => id;
            set => id = value;
        }

        [JsonProperty("traded_price")]
        public double Price
        {
            get => price;
            set => price = value;
        }

        [JsonProperty("traded_quantity")]
        public double Quantity
        {
            get => quantity;
            set => quantity = value;
        }

        [JsonProperty("order_id")]
        public string OrderId
        {
            get => orderId;
            set => orderId = value;
        }

        /// <summary>
        /// Treats createTime as milliseconds since the Unix epoch, so 1500 yields 1.5 seconds past
        /// the epoch in UTC. An unset value of 0 gives the epoch itself.
        /// </summary>
        public DateTime CreationTimeUTC => DateTimeOffset.FromUnixTimeMilliseconds(createTime).UtcDateTime;
    }
}
