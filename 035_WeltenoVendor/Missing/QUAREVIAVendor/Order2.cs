// Order messages of the web API (namespace Order2) that the repository's Order2 files name and lack: the order
// itself, its status with transactions and fills, the request envelope and the modify request. Written from the
// vendor's use (QUAREVIAVendor.Trading/OrderRequests/Converters/TradesAndReports/Messaging.cs); field numbers are this program's own.
using System;
using System.Collections.Generic;
using ProtoBuf;

namespace Order2
{
    [ProtoContract]
    public class Order
    {
        public enum Side
        {
            SideBuy = 1,
            SideSell = 2,
        }

        public enum OrderType
        {
            OrderTypeMkt = 1,
            OrderTypeLmt = 2,
            OrderTypeStp = 3,
            OrderTypeStl = 4,
        }

        public enum Duration
        {
            DurationDay = 1,
            DurationGtc = 2,
            DurationGtd = 3,
            DurationGtt = 4,
            DurationFak = 5,
            DurationFok = 6,
            DurationAto = 7,
            DurationAtc = 8,
        }

        /// <summary>Execution instructions; the vendor's "Algorithmic" setting sends 2 (iceberg) and 4 (trailing).</summary>
        public enum ExecInstruction
        {
            ExecInstructionNone = 0,
            ExecInstructionAon = 1,
            ExecInstructionIceberg = 2,
            ExecInstructionQt = 3,
            ExecInstructionTrail = 4,
        }

        public enum TrailingPeg
        {
            TrailingPegBestBid = 1,
            TrailingPegBestAsk = 2,
            TrailingPegLastTrade = 3,
        }

        public enum OpenCloseInstruction
        {
            OpenCloseInstructionOpen = 1,
            OpenCloseInstructionClose = 2,
            OpenCloseInstructionAutomatic = 3,
        }

        [ProtoMember(1)] public int AccountId { get; set; }
        [ProtoMember(2)] public uint ContractId { get; set; }
        [ProtoMember(3)] public string ClOrderId { get; set; }
        [ProtoMember(4)] public uint order_type { get; set; }
        [ProtoMember(5)] public uint duration { get; set; }
        [ProtoMember(6)] public uint side { get; set; }
        [ProtoMember(7)] public Quarevia.Decimal Qty { get; set; }
        [ProtoMember(8)] public long ScaledLimitPrice { get; set; }
        [ProtoMember(9)] public long ScaledStopPrice { get; set; }
        [ProtoMember(10, DataFormat = DataFormat.WellKnown)] public DateTime? WhenUtcTimestamp { get; set; }
        [ProtoMember(11, DataFormat = DataFormat.WellKnown)] public DateTime? GoodThruUtcTimestamp { get; set; }
        [ProtoMember(12)] public long GoodThruDate { get; set; }
        [ProtoMember(13)] public uint[] ExecInstructions { get; set; }
        [ProtoMember(14)] public uint trailing_peg { get; set; }
        [ProtoMember(15)] public int ScaledTrailOffset { get; set; }
        [ProtoMember(16)] public Quarevia.Decimal VisibleQty { get; set; }
        [ProtoMember(17)] public Quarevia.Decimal MinVisibleQty { get; set; }
        [ProtoMember(18, DataFormat = DataFormat.WellKnown)] public DateTime? ActivationUtcTimestamp { get; set; }
        [ProtoMember(19, DataFormat = DataFormat.WellKnown)] public DateTime? SuspensionUtcTimestamp { get; set; }
        [ProtoMember(20)] public uint open_close_instruction { get; set; }
        [ProtoMember(21)] public List<UserAttribute> UserAttributes { get; } = new();
    }

    /// <summary>A free name/value pair kept with an order (the vendor keeps the order comment in one).</summary>
    [ProtoContract]
    public class UserAttribute
    {
        [ProtoMember(1)] public string Name { get; set; }
        [ProtoMember(2)] public string Value { get; set; }
    }

    /// <summary>One order request: its id and exactly one operation.</summary>
    [ProtoContract]
    public class OrderRequest
    {
        [ProtoMember(1)] public uint RequestId { get; set; }
        [ProtoMember(2)] public NewOrder NewOrder { get; set; }
        [ProtoMember(3)] public ModifyOrder ModifyOrder { get; set; }
        [ProtoMember(4)] public CancelOrder CancelOrder { get; set; }
        [ProtoMember(5)] public NewCompoundOrder NewCompoundOrder { get; set; }
        [ProtoMember(6)] public LiquidateAll LiquidateAll { get; set; }
        [ProtoMember(7)] public CancelAllOrders CancelAllOrders { get; set; }
        [ProtoMember(8)] public GoFlat GoFlat { get; set; }
    }

    [ProtoContract]
    public class ModifyOrder
    {
        [ProtoMember(1)] public string OrderId { get; set; }
        [ProtoMember(2)] public int AccountId { get; set; }
        [ProtoMember(3)] public string OrigClOrderId { get; set; }
        [ProtoMember(4)] public string ClOrderId { get; set; }
        [ProtoMember(5, DataFormat = DataFormat.WellKnown)] public DateTime? WhenUtcTimestamp { get; set; }
        [ProtoMember(6)] public Quarevia.Decimal Qty { get; set; }
        [ProtoMember(7)] public long ScaledLimitPrice { get; set; }
        [ProtoMember(8)] public long ScaledStopPrice { get; set; }
        [ProtoMember(9)] public uint Duration { get; set; }
        [ProtoMember(10, DataFormat = DataFormat.WellKnown)] public DateTime? GoodThruUtcTimestamp { get; set; }
        [ProtoMember(11)] public Quarevia.Decimal VisibleQty { get; set; }
        [ProtoMember(12)] public Quarevia.Decimal MinVisibleQty { get; set; }
        [ProtoMember(13, DataFormat = DataFormat.WellKnown)] public DateTime? ActivationUtcTimestamp { get; set; }
        [ProtoMember(14)] public bool RemoveActivationTime { get; set; }
        [ProtoMember(15)] public bool RemoveSuspensionUtcTime { get; set; }
        [ProtoMember(16, DataFormat = DataFormat.WellKnown)] public DateTime? SuspensionUtcTimestamp { get; set; }
    }

    /// <summary>
    /// The state of one order. <see cref="Status"/> holds a Shared1.OrderStatus.Status value; a snapshot status
    /// answers a trade subscription (its ids in <see cref="SubscriptionIds"/>), a live one reports a change.
    /// </summary>
    [ProtoContract]
    public class OrderStatus
    {
        [ProtoMember(1)] public List<uint> SubscriptionIds { get; } = new();
        [ProtoMember(2)] public bool IsSnapshot { get; set; }
        [ProtoMember(3)] public uint Status { get; set; }
        [ProtoMember(4)] public string OrderId { get; set; }
        [ProtoMember(5)] public string ChainOrderId { get; set; }
        [ProtoMember(6, DataFormat = DataFormat.WellKnown)] public DateTime? StatusUtcTimestamp { get; set; }
        [ProtoMember(7)] public Quarevia.Decimal FillQty { get; set; }
        [ProtoMember(8)] public Quarevia.Decimal RemainingQty { get; set; }
        [ProtoMember(9)] public long ScaledAvgFillPrice { get; set; }
        [ProtoMember(10)] public List<TransactionStatus> TransactionStatuses { get; } = new();
        [ProtoMember(11)] public int AccountId { get; set; }
        [ProtoMember(12)] public Order Order { get; set; }
        [ProtoMember(13)] public List<Metadata2.ContractMetadata> ContractMetadatas { get; } = new();
        [ProtoMember(14)] public CompoundOrderStructure CompoundOrderStructure { get; set; }
        [ProtoMember(15)] public Commission FillCommission { get; set; }
    }

    /// <summary>One transaction of an order; <see cref="Status"/> holds a Shared1.TransactionStatus.Status value
    /// (11 is a fill, with its <see cref="Trades"/>). The previous-order values are optional.</summary>
    [ProtoContract]
    public class TransactionStatus
    {
        [ProtoMember(1)] public uint Status { get; set; }
        [ProtoMember(2, DataFormat = DataFormat.WellKnown)] public DateTime? TransUtcTimestamp { get; set; }
        [ProtoMember(3)] public string TextMessage { get; set; }
        [ProtoMember(4)] public Quarevia.Decimal FillQty { get; set; }
        [ProtoMember(5)] public List<Trade> Trades { get; } = new();
        [ProtoMember(6)] public Commission FillCommission { get; set; }
        [ProtoMember(7)] public Quarevia.Decimal PrevOrderQty { get; set; }

        [ProtoMember(8)] public long ScaledFillPrice { get => scaledFillPrice ?? 0; set => scaledFillPrice = value; }
        public bool ShouldSerializeScaledFillPrice() => scaledFillPrice != null;
        private long? scaledFillPrice;

        [ProtoMember(9)] public long ScaledPrevLimitPrice { get => scaledPrevLimitPrice ?? 0; set => scaledPrevLimitPrice = value; }
        public bool ShouldSerializeScaledPrevLimitPrice() => scaledPrevLimitPrice != null;
        private long? scaledPrevLimitPrice;

        [ProtoMember(10)] public long ScaledPrevStopPrice { get => scaledPrevStopPrice ?? 0; set => scaledPrevStopPrice = value; }
        public bool ShouldSerializeScaledPrevStopPrice() => scaledPrevStopPrice != null;
        private long? scaledPrevStopPrice;

        [ProtoMember(11)] public uint PrevOrderType { get => prevOrderType ?? 0; set => prevOrderType = value; }
        public bool ShouldSerializePrevOrderType() => prevOrderType != null;
        private uint? prevOrderType;

        [ProtoMember(12)] public uint PrevDuration { get => prevDuration ?? 0; set => prevDuration = value; }
        public bool ShouldSerializePrevDuration() => prevDuration != null;
        private uint? prevDuration;

        [ProtoMember(13)] public long PrevGoodThruDate { get => prevGoodThruDate ?? 0; set => prevGoodThruDate = value; }
        public bool ShouldSerializePrevGoodThruDate() => prevGoodThruDate != null;
        private long? prevGoodThruDate;
    }

    /// <summary>One fill of an order.</summary>
    [ProtoContract]
    public class Trade
    {
        [ProtoMember(1)] public string TradeId { get; set; }
        [ProtoMember(2)] public Quarevia.Decimal Qty { get; set; }
        [ProtoMember(3)] public long ScaledPrice { get; set; }
        [ProtoMember(4, DataFormat = DataFormat.WellKnown)] public DateTime? TradeUtcTimestamp { get; set; }
        [ProtoMember(5)] public uint OpenCloseEffect { get; set; }
    }
}
