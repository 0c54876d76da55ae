global using TradingPlatform.BusinessLayer.Utils;
global using ProtoProtocol;
// The contract cache src/DxFeedTpProvider/MarketData/Symbols.cs names its client DxFeedClient: the wire client (its
// GetContract by symbol and by id, ConnectionName).
global using DxFeedClient = MelviRio.WSSClient;
// The wire client's own types that src/MelviRio/WSSClient.cs names and the part does not hold, written from their
// callers: the connection config, the order/bracket reply, order parameters, the report delegates, the interface.
using TradingPlatform.BusinessLayer;

namespace MelviRio
{
    /// <summary>Where the trading socket connects and the token it logs in with (from the login reply).</summary>
    internal class Config
    {
        public string Wss { get; set; }
        public string Token { get; set; }
    }

    /// <summary>The orders and brackets of one InfoMsg or report batch, or a bracket insert reply.</summary>
    internal class OrdersAndBracketsResponse
    {
        public IList<BracketInfoMsg> BracketsInfos { get; set; } = new List<BracketInfoMsg>();
        public IList<OrderInfoMsg> OrderInfos { get; set; } = new List<OrderInfoMsg>();
        public long RequestId { get; set; }
        /// <summary>A reason set by the reply itself (a bracket insert report).</summary>
        public string OverrideError { get; set; }

        /// <summary>The reply's error: its own reason, else the reasons of refused orders and brackets.</summary>
        public string FormattedError
        {
            get
            {
                if (!string.IsNullOrEmpty(this.OverrideError))
                    return this.OverrideError;
                var reasons = (this.OrderInfos ?? new List<OrderInfoMsg>())
                    .Where(o => o.OrderState is OrderInfoMsg.OrderStateEnum.Error or OrderInfoMsg.OrderStateEnum.ErrorModify)
                    .Select(o => o.Reason)
                    .Concat((this.BracketsInfos ?? new List<BracketInfoMsg>()).Where(b => b.BracketState == BracketInfoMsg.BracketStateEnum.Error).Select(b => b.Reason))
                    .Where(r => !string.IsNullOrEmpty(r))
                    .ToList();
                return reasons.Count == 0 ? null : string.Join("; ", reasons);
            }
        }
    }

    /// <summary>The order waiter of the wire client, joined to the part's OrderResponseWaiter.</summary>
    internal class ProviderListener : 낗.OrderResponseWaiter
    {
        public ProviderListener(long requestId) : base(requestId)
        {
        }

        public bool VerifyResponse(OrdersAndBracketsResponse response) => this.Accepts(response);
    }

    internal class NewOrderParams
    {
        public long AccountId { get; set; }
        public long ContractId { get; set; }
        public double TriggerPrice { get; set; }
        public OrderTypeEnum OrderType { get; set; }
        public double Price { get; set; }
        public int Quantity { get; set; }
        public int SeqClientId { get; set; }
        public List<BracketParam> StopLossList { get; } = new();
        public List<BracketParam> TakeProfitList { get; } = new();
    }

    internal class ModifyOrderParams
    {
        public long AccNumber { get; set; }
        public long ContractId { get; set; }
        public long OrgServerId { get; set; }
        public int? Quantity { get; set; }
        public double? TriggerPrice { get; set; }
        public double? Price { get; set; }
        public int? NewSeqClientId { get; set; }
        public bool NeedUpdateParentOrder { get; set; }
        public bool NeedPlaceBrackets => this.InsertStopBrackets.Count > 0 || this.InsertTargetBrackets.Count > 0;
        public bool NeedModifyBrackets => this.ModifyBrackets.Count > 0;
        public List<BracketParam> InsertStopBrackets { get; } = new();
        public List<BracketParam> InsertTargetBrackets { get; } = new();
        public Dictionary<long, BracketParam> ModifyBrackets { get; } = new();
    }

    internal delegate void BalanceAddedHandler(BalanceMsg balance);
    internal delegate void OrderAddedHandler(OrdersAndBracketsResponse response);
    internal delegate void TradeReportAddedHandler(TradeReportMsg report);
    internal delegate void FillTradeReportAddedHandler(FillTradeReportMsg report);
    internal delegate void PositionChangedHandler(PositionInfoMsg position);
    internal delegate void DailyPlAddedHandler(DailyPlRespMsg dailyPl);

    internal interface IWSSClient
    {
        event BalanceAddedHandler BalanceAdded;
        event OrderAddedHandler OrderAdded;
        event TradeReportAddedHandler TradeReportAdded;
        event FillTradeReportAddedHandler FillTradeReportAdded;
        event PositionChangedHandler PositionChanged;
        event DailyPlAddedHandler DailyPlAdded;
        bool IsConnected { get; }
        TimeSpan PingTime { get; }
        TimeSpan RoundTripTime { get; }
        string ConnectionName { get; }
    }
}

namespace 낗
{
    /// <summary>The check an order waiter makes on a reply before it takes it.</summary>
    internal interface IResponseFilter
    {
        bool Accepts(MelviRio.OrdersAndBracketsResponse response);
    }
}
