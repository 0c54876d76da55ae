/*
 * Defines the protobuf-net contract for replies to backtesting requests. Every reply derives from
 * BacktestingResponseBase, which carries a RequestId string. The ProtoInclude tags on the base and
 * on the generic history base decide which concrete type a receiver rebuilds. History-style
 * replies pass through two levels: a base tag picks a closed BacktestingResponseGetHistoryBase<T>,
 * and that type's own tag then picks the sealed class.
 */
using System.Collections.Generic;
using ProtoBuf;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace ConsoleTransportProtocol
{
    /// <summary>
    /// The ProtoInclude numbers share this contract's field space with RequestId at tag 1, so they
    /// must not reuse 1. Renumbering any of them stops data written by the other side from
    /// decoding.
    /// </summary>
    [ProtoContract]
    [ProtoInclude(2, typeof(BacktestingResponseCalculatePnL))]
    [ProtoInclude(3, typeof(BacktestingResponseGetHistoryBase<HistoryItem>))]
    [ProtoInclude(4, typeof(BacktestingResponseGetHistoryBase<MessageTrade>))]
    [ProtoInclude(5, typeof(BacktestingResponseGetHistoryBase<MessageOrderHistory>))]
    [ProtoInclude(6, typeof(BacktestingResponseStartBactesting))]
    public abstract class BacktestingResponseBase
    {
        protected BacktestingResponseBase()
        { }

        [ProtoMember(1)]
        public string RequestId
        { get; set; }
    }

    [ProtoContract]
    public sealed class BacktestingResponseStartBactesting : BacktestingResponseBase
    {
        [ProtoMember(1)]
        public ConnectionResult ConnectionResult
        { get; set; }
    }

    [ProtoContract]
    public sealed class BacktestingResponseCalculatePnL : BacktestingResponseBase
    {
        [ProtoMember(2)]
        public PnL Result
        { get; set; }
    }

    [ProtoContract]
    [ProtoInclude(7, typeof(BacktestingResponseGetHistory))]
    [ProtoInclude(8, typeof(BacktestingResponseGetUserTrades))]
    [ProtoInclude(9, typeof(BacktestingResponseGetOrdersHistory))]
    public abstract class BacktestingResponseGetHistoryBase<T> : BacktestingResponseBase
    {
        /// <summary>
        /// In protobuf-net each subtype's members sit in their own nested message, so History can
        /// use tag 1 here while RequestId keeps tag 1 on the base.
        /// </summary>
        [ProtoMember(1)]
        public List<T> History
        { get; set; }
    }

    [ProtoContract]
    public sealed class BacktestingResponseGetHistory : BacktestingResponseGetHistoryBase<HistoryItem>
    {
        public BacktestingResponseGetHistory()
        { }
    }

    [ProtoContract]
    public sealed class BacktestingResponseGetUserTrades : BacktestingResponseGetHistoryBase<MessageTrade>
    {
        public BacktestingResponseGetUserTrades()
        { }
    }

    [ProtoContract]
    public sealed class BacktestingResponseGetOrdersHistory : BacktestingResponseGetHistoryBase<MessageOrderHistory>
    {
        public BacktestingResponseGetOrdersHistory()
        { }
    }


}
