/*
 * Readonly message objects that package IBApi values (Contract, Order, OrderState,
 * ContractDetails, TickAttrib) with the ids, prices, sizes and text they arrive with, each set
 * once in a constructor. Several types reuse a base for shared ids. Open and completed orders
 * inherit OrderId from IBMessageNextValidId. Generic ticks, market depth and PnL updates inherit
 * RequestId from IBMessageRequestEnd, so a ticker id given to their constructors is read back as
 * RequestId. The end markers have no fields and are told apart by type alone.
 */
using System.Collections.Generic;
using IBApi;

namespace InteractiveBrokersVendor
{
    /// <summary>
    /// Carries only an order id; IBMessageOpenOrder, and through it IBMessageCompletedOrder,
    /// inherit OrderId from here.
    /// </summary>
    internal class IBMessageNextValidId : IBMessage
    {
        public readonly int OrderId;

        public IBMessageNextValidId(int orderId)
        {
            OrderId = orderId;
        }
    }

    /// <summary>
    /// Bundles the IBApi Contract, Order and OrderState for one order id; it is not sealed, so
    /// IBMessageCompletedOrder reuses all four fields.
    /// </summary>
    internal class IBMessageOpenOrder : IBMessageNextValidId
    {
        public readonly Contract Contract;
        public readonly Order Order;
        public readonly OrderState OrderState;

        public IBMessageOpenOrder(int orderId, Contract contract, Order order, OrderState orderState)
            : base(orderId)
        {
            Contract = contract;
            Order = order;
            OrderState = orderState;
        }
    }

    /// <summary>
    /// Adds no fields over IBMessageOpenOrder, so the payload is identical and only the type tells
    /// a completed order apart from an open one.
    /// </summary>
    internal sealed class IBMessageCompletedOrder : IBMessageOpenOrder
    {
        public IBMessageCompletedOrder(int orderId, Contract contract, Order order, OrderState orderState)
            : base(orderId, contract, order, orderState) { }
    }

    /// <summary>
    /// Has no fields; the type alone carries the meaning, as with IBMessageCompletedOrderEnd.
    /// </summary>
    internal sealed class IBMessageOpenOrderEnd : IBMessage
    {
        public IBMessageOpenOrderEnd() { }
    }

    internal sealed class IBMessageCompletedOrderEnd : IBMessage
    {
        public IBMessageCompletedOrderEnd() { }
    }

    /// <summary>
    /// Holds a single RequestId and is also the base of the tick-generic, market-depth and PnL
    /// messages, which store their ticker or request id here.
    /// </summary>
    internal class IBMessageRequestEnd : IBMessage
    {
        public readonly int RequestId;

        public IBMessageRequestEnd(int requestId)
        {
            RequestId = requestId;
        }
    }

    internal sealed class IBMessageScannerParameters : IBMessage
    {
        public readonly string Xml;

        public IBMessageScannerParameters(string xml)
        {
            Xml = xml;
        }
    }

    /// <summary>
    /// Keeps a scanner result's request id and rank together with the matched ContractDetails and
    /// the four text fields exactly as passed in.
    /// </summary>
    internal sealed class IBMessageScannerData : IBMessage
    {
        public readonly int reqId;
        public readonly int rank;
        public readonly ContractDetails contractDetails;
        public readonly string distance;
        public readonly string benchmark;
        public readonly string projection;
        public readonly string legsStr;

        public IBMessageScannerData(int reqId, int rank, ContractDetails? contractDetails, string? distance, string? benchmark, string? projection, string? legsStr)
        {
            this.reqId = reqId;
            this.rank = rank;
            this.contractDetails = contractDetails;
            this.distance = distance;
            this.benchmark = benchmark;
            this.projection = projection;
            this.legsStr = legsStr;
        }
    }

    internal sealed class IBMessageScannerDataEnd : IBMessage
    {
        public readonly int reqId;

        public IBMessageScannerDataEnd(int reqId)
        {
            this.reqId = reqId;
        }
    }

    internal sealed class IBMessageSecurityDifinitionOptionParameter : IBMessage
    {
        public readonly int reqId;
        public readonly string? exchange;
        public readonly int underlyingConId;
        public readonly string? tradingClass;
        public readonly string? multiplier;
        /// <summary>
        /// The constructor stores the caller's HashSet itself rather than a copy, so later changes
        /// to that set show through here; the same holds for strikes.
        /// </summary>
        public readonly HashSet<string> expirations;
        public readonly HashSet<double> strikes;

        public IBMessageSecurityDifinitionOptionParameter(int reqId, string? exchange, int underlyingConId, string? tradingClass, string? multiplier, HashSet<string> expirations, HashSet<double> strikes)
        {
            this.reqId = reqId;
            this.underlyingConId = underlyingConId;
            this.tradingClass = tradingClass;
            this.multiplier = multiplier;
            this.expirations = expirations;
            this.strikes = strikes;
            this.exchange = exchange;
        }
    }

    internal sealed class IBMessageTickGeneric : IBMessageRequestEnd
    {
        public readonly int TickType;
        public readonly double Value;

        /// <summary>
        /// The tickerId is stored as the inherited RequestId and field becomes TickType, so readers
        /// find the ticker through RequestId, unlike IBMessageTickPrice, which has its own
        /// TickerId.
        /// </summary>
        public IBMessageTickGeneric(int tickerId, int field, double value)
            : base(tickerId)
        {
            TickType = field;
            Value = value;
        }
    }

    internal sealed class IBMessageTickPrice : IBMessage
    {
        public readonly int TickerId;
        public readonly int TickType;
        public readonly double Price;
        public readonly TickAttrib Attribs;

        public IBMessageTickPrice(int tickerId, int field, double price, TickAttrib attribs)
        {
            TickerId = tickerId;
            TickType = field;
            Price = price;
            Attribs = attribs;
        }
    }

    internal sealed class IBMessageTickSize : IBMessage
    {
        public readonly int TickerId;
        public readonly int TickType;
        public readonly decimal Size;

        public readonly int CanAutoExcecute;

        public IBMessageTickSize(int tickerId, int field, decimal size)
        {
            TickerId = tickerId;
            TickType = field;
            Size = size;
        }
    }

    internal sealed class IBMessageTickString : IBMessage
    {
        public readonly int TickerId;
        public readonly int TickType;
        public readonly string Value;

        public IBMessageTickString(int tickerId, int field, string value)
        {
            TickerId = tickerId;
            TickType = field;
            Value = value;
        }
    }

    internal class IBMessageUpdateMarketDepth : IBMessageRequestEnd
    {
        public readonly int Position;
        public readonly int Operation;
        public readonly int Side;
        public readonly double Price;
        public readonly decimal Size;

        /// <summary>
        /// The tickerId lands in the inherited RequestId; position, operation, side, price and size
        /// are kept as given, with Size as decimal and Price as double.
        /// </summary>
        public IBMessageUpdateMarketDepth(int tickerId, int position, int operation, int side, double price, decimal size)
            : base(tickerId)
        {
            Position = position;
            Operation = operation;
            Side = side;
            Price = price;
            Size = size;
        }
    }

    internal sealed class IBMessageUpdateMarketDepthL2 : IBMessageUpdateMarketDepth
    {
        public readonly string MarketMaker;
        public readonly bool IsSmartDepth;

        /// <summary>
        /// Extends the base depth update with a market maker and a smart-depth flag, passing the
        /// six shared values up unchanged.
        /// </summary>
        public IBMessageUpdateMarketDepthL2(int tickerId, int position, int operation, int side, double price, decimal size, string? marketMaker, bool isSmartDepth)
            : base(tickerId, position, operation, side, price, size)
        {
            MarketMaker = marketMaker;
            IsSmartDepth = isSmartDepth;
        }
    }

    internal class IBMessageUpdatePnl : IBMessageRequestEnd
    {
        public readonly double DailyPnL;
        public readonly double UnrealizedPnL;
        public readonly double RealizedPnL;

        /// <summary>
        /// Daily, unrealized and realized figures are kept as doubles under the inherited
        /// RequestId; IBMessageUpdatePnlSingle builds on these three.
        /// </summary>
        public IBMessageUpdatePnl(int reqId, double dailyPnL, double unrealizedPnL, double realizedPnL)
            : base(reqId)
        {
            DailyPnL = dailyPnL;
            UnrealizedPnL = unrealizedPnL;
            RealizedPnL = realizedPnL;
        }
    }

    internal sealed class IBMessageUpdatePnlSingle : IBMessageUpdatePnl
    {
        public readonly decimal Pos;
        public readonly double Value;

        /// <summary>
        /// Argument order differs from field order: pos comes before the three PnL figures and
        /// value comes last, so callers must match this parameter list.
        /// </summary>
        public IBMessageUpdatePnlSingle(int reqId, decimal pos, double dailyPnL, double unrealizedPnL, double realizedPnL, double value)
            : base(reqId, dailyPnL, unrealizedPnL, realizedPnL)
        {
            Pos = pos;
            Value = value;
        }
    }
}
