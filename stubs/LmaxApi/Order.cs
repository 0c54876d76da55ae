// Stand-in for the LMAX .NET API (Com.Lmax.Api.Order): orders, executions and the trading requests. Quantities are
// signed: negative for a sell.
namespace Com.Lmax.Api.Order
{
    public enum OrderType
    {
        MARKET_ORDER, LIMIT_ORDER, STOP_ORDER, STOP_LIMIT, STP, STP_LIM, STP_PRT, CLOSE_OUT_ORDER,
        AggressorStopLossOrder, AggressorTakeProfitOrder, SettlementOrder, UNKNOWN
    }

    public class Order
    {
        public string InstructionId { get; set; }
        public string OriginalInstructionId { get; set; }
        public string OrderId { get; set; }
        public long InstrumentId { get; set; }
        public long AccountId { get; set; }
        public OrderType OrderType { get; set; }
        public TimeInForce TimeInForce { get; set; }
        public decimal Quantity { get; set; }
        public decimal FilledQuantity { get; set; }
        public decimal CancelledQuantity { get; set; }
        public decimal? LimitPrice { get; set; }
        public decimal? StopPrice { get; set; }
        public decimal? StopReferencePrice { get; set; }
        public decimal? StopLossOffset { get; set; }
        public decimal? StopProfitOffset { get; set; }
        public decimal Commission { get; set; }
    }

    public class Execution
    {
        public long ExecutionId { get; set; }
        public decimal Price { get; set; }
        public decimal Quantity { get; set; }
        public decimal CancelledQuantity { get; set; }
        public Order Order { get; set; }
    }

    /// <summary>An order to place: the instruction id is the client's own and comes back on the order's events.</summary>
    public abstract class OrderSpecification
    {
        protected OrderSpecification(string instructionId, long instrumentId, decimal quantity, TimeInForce timeInForce,
            decimal? stopLossPriceOffset, decimal? stopProfitPriceOffset)
        {
            InstructionId = instructionId;
            InstrumentId = instrumentId;
            Quantity = quantity;
            TimeInForce = timeInForce;
            StopLossPriceOffset = stopLossPriceOffset;
            StopProfitPriceOffset = stopProfitPriceOffset;
        }

        public string InstructionId { get; }
        public long InstrumentId { get; }
        public decimal Quantity { get; }
        public TimeInForce TimeInForce { get; }
        public decimal? StopLossPriceOffset { get; }
        public decimal? StopProfitPriceOffset { get; }
        internal abstract string Kind { get; }
        internal virtual decimal? Price => null;
    }

    public class MarketOrderSpecification : OrderSpecification
    {
        public MarketOrderSpecification(string instructionId, long instrumentId, decimal quantity, TimeInForce timeInForce,
            decimal? stopLossPriceOffset, decimal? stopProfitPriceOffset)
            : base(instructionId, instrumentId, quantity, timeInForce, stopLossPriceOffset, stopProfitPriceOffset) { }

        internal override string Kind => "market";
    }

    public class LimitOrderSpecification : OrderSpecification
    {
        public LimitOrderSpecification(string instructionId, long instrumentId, decimal price, decimal quantity, TimeInForce timeInForce,
            decimal? stopLossPriceOffset, decimal? stopProfitPriceOffset)
            : base(instructionId, instrumentId, quantity, timeInForce, stopLossPriceOffset, stopProfitPriceOffset) => LimitPrice = price;

        public decimal LimitPrice { get; }
        internal override string Kind => "limit";
        internal override decimal? Price => LimitPrice;
    }

    public class StopOrderSpecification : OrderSpecification
    {
        public StopOrderSpecification(string instructionId, long instrumentId, decimal stopPrice, decimal quantity, TimeInForce timeInForce,
            decimal? stopLossPriceOffset, decimal? stopProfitPriceOffset)
            : base(instructionId, instrumentId, quantity, timeInForce, stopLossPriceOffset, stopProfitPriceOffset) => StopPrice = stopPrice;

        public decimal StopPrice { get; }
        internal override string Kind => "stop";
        internal override decimal? Price => StopPrice;
    }

    /// <summary>Closes (part of) the position an earlier order opened.</summary>
    public class ClosingOrderSpecification
    {
        public ClosingOrderSpecification(string instructionId, long instrumentId, string originalInstructionId, decimal quantity)
        {
            InstructionId = instructionId;
            InstrumentId = instrumentId;
            OriginalInstructionId = originalInstructionId;
            Quantity = quantity;
        }

        public string InstructionId { get; }
        public long InstrumentId { get; }
        public string OriginalInstructionId { get; }
        public decimal Quantity { get; }
    }

    public class CancelOrderRequest
    {
        public CancelOrderRequest(string instructionId, long instrumentId, string originalInstructionId)
        {
            InstructionId = instructionId;
            InstrumentId = instrumentId;
            OriginalInstructionId = originalInstructionId;
        }

        public string InstructionId { get; }
        public long InstrumentId { get; }
        public string OriginalInstructionId { get; }
    }

    /// <summary>New stop-loss and take-profit offsets for the position an earlier order (its instruction id first) opened.</summary>
    public class AmendStopLossProfitRequest
    {
        public AmendStopLossProfitRequest(long instrumentId, string originalInstructionId, string instructionId,
            decimal? stopLossOffset, decimal? stopProfitOffset)
        {
            InstrumentId = instrumentId;
            InstructionId = instructionId;
            OriginalInstructionId = originalInstructionId;
            StopLossOffset = stopLossOffset;
            StopProfitOffset = stopProfitOffset;
        }

        public long InstrumentId { get; }
        public string InstructionId { get; }
        public string OriginalInstructionId { get; }
        public decimal? StopLossOffset { get; }
        public decimal? StopProfitOffset { get; }
    }
}

namespace Com.Lmax.Api.Position
{
    public class PositionEvent
    {
        public long AccountId { get; set; }
        public long InstrumentId { get; set; }
        public decimal? ValuationPrice { get; set; }
        public decimal ShortUnfilledCost { get; set; }
        public decimal LongUnfilledCost { get; set; }
        public decimal OpenQuantity { get; set; }
        public decimal CumulativeCost { get; set; }
        public decimal OpenCost { get; set; }
    }
}

namespace Com.Lmax.Api.Reject
{
    public class InstructionRejectedEvent
    {
        public string InstructionId { get; set; }
        public long AccountId { get; set; }
        public long InstrumentId { get; set; }
        public string Reason { get; set; }
    }
}

namespace Com.Lmax.Api.MarketData
{
    public enum Resolution { MINUTE, DAY }
    public enum Format { CSV }
    public enum Option { BID, OFFER }

    public class HistoricMarketDataSubscriptionRequest : Internal.SubscriptionRequest
    {
        public HistoricMarketDataSubscriptionRequest() : base("historicMarketData", 0) { }
    }

    public interface IHistoricMarketDataRequest
    {
        long InstructionId { get; }
        long InstrumentId { get; }
        DateTime From { get; }
        DateTime To { get; }
    }

    /// <summary>Bars (open, high, low, close) of one price side at a resolution.</summary>
    public class AggregateHistoricMarketDataRequest : IHistoricMarketDataRequest
    {
        public AggregateHistoricMarketDataRequest(long instructionId, long instrumentId, DateTime from, DateTime to,
            Resolution resolution, Format format, params Option[] options)
        {
            InstructionId = instructionId;
            InstrumentId = instrumentId;
            From = from;
            To = to;
            Resolution = resolution;
            Format = format;
            Options = options;
        }

        public long InstructionId { get; }
        public long InstrumentId { get; }
        public DateTime From { get; }
        public DateTime To { get; }
        public Resolution Resolution { get; }
        public Format Format { get; }
        public Option[] Options { get; }
    }

    /// <summary>The top of the book (bid and ask) as it changed.</summary>
    public class TopOfBookHistoricMarketDataRequest : IHistoricMarketDataRequest
    {
        public TopOfBookHistoricMarketDataRequest(long instructionId, long instrumentId, DateTime from, DateTime to, Format format)
        {
            InstructionId = instructionId;
            InstrumentId = instrumentId;
            From = from;
            To = to;
            Format = format;
        }

        public long InstructionId { get; }
        public long InstrumentId { get; }
        public DateTime From { get; }
        public DateTime To { get; }
        public Format Format { get; }
    }
}
