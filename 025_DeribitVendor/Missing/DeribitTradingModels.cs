// The private (account and trading) models of the Deribit JSON-RPC API, written from their reader DeribitTradingVendor
// and the signed client 냎냃 (src/_/__.nst.cs), which parses the account summary, open orders and positions into them.
// Field names are those the part's own models use for the same fields (Entities/Position, Common/JSONEndPoints,
// API/UserInfo), else the exchange's public API names.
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

    /// <summary>The margin and P/L figures of one currency, as the user.portfolio channel pushes them.</summary>
    internal class DeribitPortfolio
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

    /// <summary>The account summary of one currency (private/get_account_summary, extended): the portfolio plus the user.</summary>
    internal class DeribitAccountSummary : DeribitPortfolio
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("username")]
        public string UserName { get; set; }

        /// <summary>Takes the margin and P/L figures of a newer portfolio push; the user fields stay.</summary>
        public void Update(DeribitPortfolio portfolio)
        {
            this.Balance = portfolio.Balance;
            this.AvaliableBalance = portfolio.AvaliableBalance;
            this.Equity = portfolio.Equity;
            this.MarginBalance = portfolio.MarginBalance;
            this.MaintenanceMargin = portfolio.MaintenanceMargin;
            this.InitialMargin = portfolio.InitialMargin;
            this.DeltaTotal = portfolio.DeltaTotal;
            this.FuturesPL = portfolio.FuturesPL;
            this.FuturesSessionRpl = portfolio.FuturesSessionRpl;
            this.FuturesSessionUpl = portfolio.FuturesSessionUpl;
            this.SessionFunding = portfolio.SessionFunding;
            this.SessionRpl = portfolio.SessionRpl;
            this.SessionUpl = portfolio.SessionUpl;
            this.TotalPL = portfolio.TotalPL;
        }
    }

    internal class DeribitOrder
    {
        [JsonProperty("order_id")]
        public string OrderId { get; set; }

        [JsonProperty("instrument_name")]
        public string InstrumentName { get; set; }

        [JsonProperty("label")]
        public string Label { get; set; }

        /// <summary>Null for a market order.</summary>
        [JsonProperty("price")]
        public decimal? Price { get; set; }

        [JsonProperty("direction")]
        public DeribitDirection Direction { get; set; }

        [JsonProperty("time_in_force")]
        public DeribitTimeInForce TIF { get; set; }

        [JsonProperty("amount")]
        public decimal Amount { get; set; }

        [JsonProperty("filled_amount")]
        public decimal FilledAmount { get; set; }

        [JsonProperty("order_state")]
        public DeribitOrderState OrderState { get; set; }

        [JsonProperty("order_type")]
        public DeribitOrderType OrderType { get; set; }

        [JsonProperty("stop_price")]
        public decimal StopPrice { get; set; }

        [JsonProperty("last_update_timestamp")]
        public long LastUpdateTimestamp { get; set; }

        [JsonProperty("post_only")]
        public bool PostOnly { get; set; }

        [JsonProperty("reduce_only")]
        public bool ReduceOnly { get; set; }

        [JsonProperty("trigger")]
        public DeribitTriggerType TriggerType { get; set; } = DeribitTriggerType.None;
    }

    internal class DeribitPosition
    {
        [JsonProperty("instrument_name")]
        public string InstrumentName { get; set; }

        [JsonProperty("direction")]
        public DeribitDirection Direction { get; set; }

        /// <summary>Signed: negative for a short position.</summary>
        [JsonProperty("size")]
        public decimal Size { get; set; }

        [JsonProperty("average_price")]
        public decimal AveragePrice { get; set; }

        [JsonProperty("estimated_liquidation_price")]
        public decimal? EstimatedLiquidationPrice { get; set; }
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
