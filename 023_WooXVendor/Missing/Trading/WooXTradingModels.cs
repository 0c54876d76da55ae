// The trading side's balance and balance message are the part's models: a token's balance is WooXConnector's
// WooXBalanceItem (the client fills in its token and available balance, the vendor its value in USD), the private
// stream's balance message is the balances reply WooXBalances (it only makes the balances be read again).
global using WooXBalance = WooXConnector.Models.WooXBalanceItem;
global using WooXBalanceUpdate = WooXVendor.Models.WooXBalances;
// A symbol's ticker (close and mark price: the vendor's cross rates and position mark prices) is the part's WooXTicker.
global using WooXTickerInfo = WooXVendor.Models.WooXTicker;
// An algo order (stop, take-profit/stop-loss, trailing, positional TP/SL) with its child legs, as the algo order lists
// give it and the private stream reports its change (with its fill), is the part's API/Models/WooXAlgoOrder.
global using WooXAlgoOrderItem = WooXVendor.API.Models.WooXAlgoOrder;
using System;
using Newtonsoft.Json;
using WooXVendor.Models.Private;

namespace WooXVendor.API
{
    // The trading side's exchange models, written from WooXTradingVendor's uses (the part's other model generations
    // bind other keys and lack these members). Keys are the members' names (matched without regard to case); times
    // are Unix milliseconds.

    /// <summary>
    /// The regular orders and stream execution reports: the part's order base (API/Core, symbol, type, side, price,
    /// quantity, position side, status, visible quantity) with the ids, fills, tag and time (IWooXOrder).
    /// </summary>
    internal abstract class WooXOrderBase : Core.WooXOrderBase, IWooXOrder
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

    /// <summary>
    /// What regular and algo orders share (the part's order models implement it): the order base's fields with the
    /// id, the average price and executed quantity, the tag, reduce-only and the time.
    /// </summary>
    internal interface IWooXOrder
    {
        string Symbol { get; }
        WooXOrderType? Type { get; }
        WooXSide? Side { get; }
        double? Quantity { get; }
        double? Price { get; }
        WooXOrderStatus? Status { get; }
        double? Visible { get; }
        string OrderId { get; }
        double? AveragePrice { get; }
        double? Executed { get; }
        string OrderTag { get; }
        bool IsReduceOnly { get; }
        DateTime? Time { get; }
    }

    /// <summary>
    /// An algo order's report (API/Models/WooXAlgoOrder): the private stream's algo report carries its fill, so it is
    /// an execution.
    /// </summary>
    internal interface IWooXAlgoOrderInfo : IWooXExecution
    {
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
