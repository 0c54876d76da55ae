/*
 * Defines the protobuf-net requests that drive a backtest: start and stop it, step or pace the
 * history player, subscribe or unsubscribe symbols, and ask for PnL, trades, order history,
 * history or a cancellation. Every type serializes through BacktestingRequestBase, whose
 * ProtoInclude tags tell the reader which sealed class to create. Several requests carry a
 * RequestId string, and replies carry one of their own on BacktestingResponseBase.
 */
using ProtoBuf;
using System;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;

namespace ConsoleTransportProtocol
{
    /// <summary>
    /// Each ProtoInclude number is the wire identity of its request type. Changing or reusing one
    /// makes a peer decode a different class or fail.
    /// </summary>
    [ProtoContract]
    [ProtoInclude(1, typeof(BacktestingRequestStartBacktesting))]
    [ProtoInclude(2, typeof(BacktestingRequestStopBacktesting))]
    [ProtoInclude(4, typeof(BacktestingRequestHistoryPlayerStep))]
    [ProtoInclude(5, typeof(BacktestingRequestSetBackTestingSpeed))]
    [ProtoInclude(6, typeof(BacktestingRequestSubscribeSymbol))]
    [ProtoInclude(7, typeof(BacktestingRequestUnSubscribeSymbol))]
    [ProtoInclude(8, typeof(BacktestingRequestCalculatePnL))]
    [ProtoInclude(9, typeof(BacktestingRequestUserTrades))]
    [ProtoInclude(10, typeof(BacktestingRequestOrdersHistory))]
    [ProtoInclude(11, typeof(BacktestingRequestHistory))]
    [ProtoInclude(12, typeof(BacktestingRequestCancel))]
    public abstract class BacktestingRequestBase { }

    /// <summary>
    /// BactestingParameters and StrategyParameters are nested contracts, written as sub-messages
    /// under tags 1 and 2 of this subtype.
    /// </summary>
    [ProtoContract]
    public sealed class BacktestingRequestStartBacktesting:BacktestingRequestBase
    { 
        [ProtoMember(1)]
        public BactestingParameters BackTestingParameters
        { get; set; } 

        [ProtoMember(2)]
        public StrategyParameters StrategyParameters
        { get; set; }

        [ProtoMember(3)]
        public bool QuickBacktestingMode
        { get; set; }
        
        [ProtoMember(4)]
        public SettingItemTimeZone SelectedTimeZone
        { get; set; }
    }

    /// <summary>
    /// Stop and player-step requests have no fields, so the ProtoInclude tag that names the type is
    /// the whole message.
    /// </summary>
    [ProtoContract]
    public sealed class BacktestingRequestStopBacktesting : BacktestingRequestBase
    { }

   

    [ProtoContract]
    public sealed class BacktestingRequestHistoryPlayerStep : BacktestingRequestBase
    { }

    /// <summary>
    /// Besides being sent on its own, this type is embedded as BactestingParameters.Speed. One
    /// shape therefore carries both a later speed change and the speed given at start.
    /// </summary>
    [ProtoContract]
    public sealed class BacktestingRequestSetBackTestingSpeed : BacktestingRequestBase
    {
        [ProtoMember(1)]
        public HistoryPlayerSpeed BackTestingSpeed
        { get; set; }

        [ProtoMember(2)]
        public TimeSpan Delay
        { get; set; }
    }

    /// <summary>
    /// Subscribe and unsubscribe have identical members and tags; only their ProtoInclude tags (6
    /// and 7) tell them apart on the wire.
    /// </summary>
    [ProtoContract]
    public sealed class BacktestingRequestSubscribeSymbol : BacktestingRequestBase
    {
        [ProtoMember(1)]
        public string SymbolId
        { get; set; }

        [ProtoMember(2)]
        public SubscribeQuoteType SubscribeType
        { get; set; }
    }

    [ProtoContract]
    public sealed class BacktestingRequestUnSubscribeSymbol : BacktestingRequestBase
    {
        [ProtoMember(1)]
        public string SymbolId
        { get; set; }

        [ProtoMember(2)]
        public SubscribeQuoteType SubscribeType
        { get; set; }
    }

    /// <summary>
    /// All members are plain values under fixed tags 1 to 8. A new member needs an unused tag above
    /// 8 so that peers built against the current layout still read the rest.
    /// </summary>
    [ProtoContract]
    public sealed class BacktestingRequestCalculatePnL : BacktestingRequestBase
    {
        [ProtoMember(1)]
        public String RequestId { get; set; }

        [ProtoMember(2)]
        public String SymbolId { get; set; }

        [ProtoMember(3)]
        public String AccountId { get; set; }

        [ProtoMember(4)]
        public String PositionId { get; set; }

        [ProtoMember(5)]
        public double Quantity { get; set; }

        [ProtoMember(6)]
        public Side Side { get; set; }

        [ProtoMember(7)]
        public double OpenPrice { get; set; }

        [ProtoMember(8)]
        public double ClosePrice { get; set; }
    }
     
    /// <summary>
    /// User trades and order history requests share the same members and tags and differ only by
    /// ProtoInclude tag (9 and 10).
    /// </summary>
    [ProtoContract]
    public sealed class BacktestingRequestUserTrades : BacktestingRequestBase
    {
        [ProtoMember(1)]
        public String RequestId { get; set; }
        
        [ProtoMember(2)]
        public DateTime From { get; set; }

        [ProtoMember(3)]
        public DateTime To { get; set; }
    }

    [ProtoContract]
    public sealed class BacktestingRequestOrdersHistory : BacktestingRequestBase
    {
        [ProtoMember(1)]
        public String RequestId { get; set; }

        [ProtoMember(2)]
        public DateTime From { get; set; }

        [ProtoMember(3)]
        public DateTime To { get; set; }
    }

    [ProtoContract]
    public sealed class BacktestingRequestHistory : BacktestingRequestBase
    {
        [ProtoMember(1)]
        public String RequestId { get; set; }

        [ProtoMember(2)]
        public String SymbolId { get; set; }

        [ProtoMember(3)]
        public HistoryType HistoryType { get; set; }
        
        [ProtoMember(4)]
        public DateTime FromTime { get; set; }

        [ProtoMember(5)]
        public DateTime ToTime  { get; set; }
    }

    /// <summary>
    /// A cancel request carries nothing but a RequestId string.
    /// </summary>
    [ProtoContract]
    public sealed class BacktestingRequestCancel : BacktestingRequestBase
    {
        [ProtoMember(1)]
        public String RequestId { get; set; }
    }

    

}
