// The trading side's balance and balance message are the part's models: a token's balance is WooXConnector's
// WooXBalanceItem (the client fills in its token and available balance, the vendor its value in USD), the private
// stream's balance message is the balances reply WooXBalances (it only makes the balances be read again).
global using WooXBalance = WooXConnector.Models.WooXBalanceItem;
global using WooXBalanceUpdate = WooXVendor.Models.WooXBalances;
// A symbol's ticker (close and mark price: the vendor's cross rates and position mark prices) is the part's WooXTicker.
global using WooXTickerInfo = WooXVendor.Models.WooXTicker;
using System;
using Newtonsoft.Json;
using WooXVendor.Models.Private;

namespace WooXVendor.API
{
    // The trading side's exchange models, written from WooXTradingVendor's uses (the part's other model generations
    // bind other keys and lack these members). Keys are the members' names (matched without regard to case); times
    // are Unix milliseconds.

    /// <summary>
    /// What regular orders, stream execution reports and algo orders share: the part's order base (API/Core, symbol,
    /// type, side, price, quantity, position side, status, visible quantity) with the ids, fills, tag and time.
    /// </summary>
    internal abstract class WooXOrderBase : Core.WooXOrderBase
    {
        public string OrderId { get; set; }
        public double? AveragePrice { get; set; }
        public double? Executed { get; set; }
        public string OrderTag { get; set; }
        [JsonProperty("reduceOnly")]
        public bool IsReduceOnly { get; set; }
        public long? Timestamp { get; set; }
        public DateTime? Time => Timestamp.HasValue ? TimeConverter.FromTimestamp(Timestamp) : null;
    }

    /// <summary>An execution (a fill): a stream report or a row of the trade history.</summary>
    internal interface IWooXExecution
    {
        string Symbol { get; }
        string OrderId { get; }
        WooXOrderType? Type { get; }
        WooXSide? Side { get; }
        DateTime? Time { get; }
        string TradeId { get; }
        double? ExecutedPrice { get; }
        double? ExecutedQuantity { get; }
        string OrderTag { get; }
        double? Fee { get; }
        string FeeAsset { get; }
    }

    /// <summary>A regular order of the order lists (open orders, orders history).</summary>
    internal class WooXOrder : WooXOrderBase
    {
    }

    /// <summary>The private stream's report of a regular order's change (with its fill, where it filled).</summary>
    internal class WooXExecutionReport : WooXOrderBase, IWooXExecution
    {
        public string TradeId { get; set; }
        public double? ExecutedPrice { get; set; }
        public double? ExecutedQuantity { get; set; }
        public double? Fee { get; set; }
        public string FeeAsset { get; set; }
    }

    /// <summary>An algo order (stop, take-profit/stop-loss, trailing, positional TP/SL) with its child legs.</summary>
    internal class WooXAlgoOrderItem : WooXOrderBase
    {
        public WooXAlgoOrderType? AlgoType { get; set; }
        public WooXAlgoOrderItem[] ChildOrders { get; set; }
        public double? TriggerPrice { get; set; }
        public double? CallbackValue { get; set; }
        public double? ExtremePrice { get; set; }
        public bool IsActivated { get; set; }
        public double? ActivatedPrice { get; set; }
        public string RootAlgoOrderId { get; set; }
    }

    /// <summary>The private stream's report of an algo order's change (with its fill, where it filled).</summary>
    internal class WooXAlgoOrder : WooXAlgoOrderItem, IWooXExecution
    {
        public string TradeId { get; set; }
        public double? ExecutedPrice { get; set; }
        public double? ExecutedQuantity { get; set; }
        public double? Fee { get; set; }
        public string FeeAsset { get; set; }
    }

    /// <summary>The account (WooXAccountInfo's settings and fee rates, the account id and alias).</summary>
    internal class WooXAccount : global::WooXVendor.API.Models.WooXAccountInfo
    {
    }

    /// <summary>A position of the private stream.</summary>
    internal class WooXPositionUpdate : WooXPosition
    {
    }

    /// <summary>A token of the exchange's token list (the public assets list).</summary>
    internal class WooXTokenInfo : WooXAsset
    {
    }

    /// <summary>How far a paged history load is (0..100).</summary>
    internal class WooXProgress
    {
        public WooXProgress(float progressPercent) => this.ProgressPercent = progressPercent;

        public float ProgressPercent { get; }
    }

    /// <summary>The answer to a placed order: the new order's id.</summary>
    internal class WooXOrderResponse : WooXResponseData
    {
        [JsonProperty("data")]
        public WooXOrderResult Data { get; set; }

        public string OrderId => this.Data?.OrderId;
    }

    internal class WooXOrderResult
    {
        public string OrderId { get; set; }
    }
}
