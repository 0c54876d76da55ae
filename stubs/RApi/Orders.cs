// Stand-in for the R|API order types: an order line (com.prideren.rapi.LineInfo) as the order system keeps it, its
// reports (fill, reject, cancel, ...), brackets and the replays of orders, brackets and executions.
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace com.prideren.rapi
{
    public class LineInfo
    {
        public object Context { get; set; }
        public AccountInfo Account { get; set; }
        public string OrderNum { get; set; }
        public string OriginalOrderNum { get; set; }
        public string ExchOrdId { get; set; }
        public string Exchange { get; set; }
        public string Symbol { get; set; }
        public string BuySellType { get; set; }
        public string OrderType { get; set; }
        public string OrderDuration { get; set; }
        public string Status { get; set; }
        public string CompletionReason { get; set; }
        public int QuantityToFill { get; set; }
        public int Filled { get; set; }
        public int Unfilled { get; set; }
        public double PriceToFill { get; set; } = double.NaN;
        public double TriggerPrice { get; set; } = double.NaN;
        public double AvgFillPrice { get; set; } = double.NaN;
        public CmpOperator TriggerCmpOperator { get; set; }
        public int TriggerPriceId { get; set; }
        public int TrailByTicks { get; set; }
        public int TrailByPriceId { get; set; }
        public int CancelAfter { get; set; }
        public int CancelSsboe { get; set; }
        public int CancelUsecs { get; set; }
        public string ToMarketOnReject { get; set; }
        public string LinkedOrderNums { get; set; }
        public string Remarks { get; set; }
        public string UserMsg { get; set; }
        public int Ssboe { get; set; }
        public int Usecs { get; set; }

        internal LineInfo Copy() => (LineInfo)MemberwiseClone();
    }

    /// <summary>What the order system reports about an order; the report kinds below add their own fields.</summary>
    public class OrderReport
    {
        public object Context { get; set; }
        public AccountInfo Account { get; set; }
        public string OrderNum { get; set; }
        public string Exchange { get; set; }
        public string Symbol { get; set; }
        public string BuySellType { get; set; }
        public string OrderType { get; set; }
        public string ReportType { get; set; }
        public string Text { get; set; }
        public string UserMsg { get; set; }
        public int Ssboe { get; set; }
        public int Usecs { get; set; }
    }

    public class OrderFillReport : OrderReport
    {
        public string ReportId { get; set; }
        public string LiquidityIndicator { get; set; }
        public double FillPrice { get; set; }
        public int FillSize { get; set; }
        public int TotalFilled { get; set; }
        public string PositionDisposition { get; set; }
    }

    public class OrderFailureReport : OrderReport { public int CancelledSize { get; set; } public int FillSize { get; set; } }
    public class OrderRejectReport : OrderReport { public int RejectedSize { get; set; } }
    public class OrderCancelReport : OrderReport { public int CancelledSize { get; set; } }
    public class OrderBustReport : OrderReport { }
    public class OrderModifyReport : OrderReport { }
    public class OrderNotCancelledReport : OrderReport { }
    public class OrderNotModifiedReport : OrderReport { }
    public class OrderStatusReport : OrderReport { }
    public class OrderTradeCorrectReport : OrderReport { }
    public class OrderTriggerPulledReport : OrderReport { }
    public class OrderTriggerReport : OrderReport { }
    public class SodReport : OrderReport { }

    public class BracketInfo
    {
        public AccountInfo Account { get; set; }
        public string OrderNum { get; set; }
        public bool TrailingStop { get; set; }
        public List<BracketTier> Targets { get; set; } = new();
        public List<BracketTier> Stops { get; set; } = new();
    }

    public class OrderReplayInfo { public object Context { get; set; } public AccountInfo Account { get; set; } public IList<LineInfo> Orders { get; set; } = new List<LineInfo>(); }
    public class BracketReplayInfo { public object Context { get; set; } public AccountInfo Account { get; set; } public Collection<BracketInfo> Brackets { get; set; } = new(); }
    public class ExecutionReplayInfo { public object Context { get; set; } public AccountInfo Account { get; set; } public List<OrderFillReport> Executions { get; set; } = new(); }
}
