// The private (account and trading) models of the Deribit JSON-RPC API, written from their reader DeribitTradingVendor
// and the signed client DeribitApiClient (src/_/DeribitApiClient.cs), which parses the account summary, open orders and positions into them.
// Field names are those the part's own models use for the same fields (Entities/Position, Common/JSONEndPoints,
// API/UserInfo), else the exchange's public API names. The account summary, order and position are the part's API/UserInfo, Common/Order and
// Entities/Position (aliases).
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using TradingPlatform.BusinessLayer;

namespace DeribitVendor
{
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum DeribitOrderState
    {
        [EnumMember(Value = "open")] Open,
        [EnumMember(Value = "filled")] Filled,
        [EnumMember(Value = "rejected")] Rejected,
        [EnumMember(Value = "cancelled")] Cancelled,
        [EnumMember(Value = "untriggered")] Untriggered,
        [EnumMember(Value = "triggered")] Triggered,
    }

    internal enum DeribitReportType
    {
        Deposits,
        Withdrawals,
        Funding,
    }

    /// <summary>The margin and P/L figures of one currency, as the user.portfolio channel pushes them: the base the part's
    /// account summary (API/UserInfo) names and the repository lacks.</summary>
    internal class UserMargin
    {
        [JsonProperty("currency")]
        public string Currency { get; set; }

        [JsonProperty("balance")]
        public decimal Balance { get; set; }

        [JsonProperty("available_funds")]
        public decimal AvaliableBalance { get; set; }

        [JsonProperty("equity")]
        public decimal Equity { get; set; }

        [JsonProperty("margin_balance")]
        public decimal MarginBalance { get; set; }

        [JsonProperty("maintenance_margin")]
        public decimal MaintenanceMargin { get; set; }

        [JsonProperty("initial_margin")]
        public decimal InitialMargin { get; set; }

        [JsonProperty("delta_total")]
        public decimal DeltaTotal { get; set; }

        [JsonProperty("futures_pl")]
        public decimal FuturesPL { get; set; }

        [JsonProperty("futures_session_rpl")]
        public decimal FuturesSessionRpl { get; set; }

        [JsonProperty("futures_session_upl")]
        public decimal FuturesSessionUpl { get; set; }

        [JsonProperty("session_funding")]
        public decimal SessionFunding { get; set; }

        [JsonProperty("session_rpl")]
        public decimal SessionRpl { get; set; }

        [JsonProperty("session_upl")]
        public decimal SessionUpl { get; set; }

        [JsonProperty("total_pl")]
        public decimal TotalPL { get; set; }
    }

    /// <summary>One push of the user.changes channel: the orders, positions and trades one event changed.</summary>
    internal class DeribitUserChanges
    {
        [JsonProperty("instrument_name")]
        public string InstrumentName { get; set; }

        [JsonProperty("orders")]
        public DeribitOrder[] Orders { get; set; }

        [JsonProperty("positions")]
        public DeribitPosition[] Positions { get; set; }

        [JsonProperty("trades")]
        public DeribitTrade[] Trades { get; set; }

        public bool HasOrders => this.Orders is { Length: > 0 };

        public bool HasPositions => this.Positions is { Length: > 0 };

        public bool HasTrades => this.Trades is { Length: > 0 };
    }
}
