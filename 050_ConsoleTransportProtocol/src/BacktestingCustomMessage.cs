/*
 * Defines the envelope and the platform custom messages sent back over the console transport.
 * TransportMessage holds a standard platform Message and a backtesting reply as two optional
 * members. Because protobuf-net writes nothing for a null member, a receiver sees only those that
 * were set. The three CustomMessage subclasses carry a result snapshot, a strategy log line and
 * strategy metrics, and each reports its own MessageId.
 */
using System;
using System.Collections.Generic;
using ProtoBuf;
using TradingPlatform.BusinessLayer;
using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace ConsoleTransportProtocol
{
    [ProtoContract]
    public sealed class TransportMessage
    {
        [ProtoMember(1)]
        public Message StandartMessage
        { get; set; }

        [ProtoMember(2)]
        public BacktestingResponseBase BacktestingCustormMessage
        { get; set; }
    }
     
    [ProtoContract]
    public sealed class BacktestingResultCustormMessage : CustomMessage
    {
        /// <summary>
        /// The custom messages here use the distinct ids 17, 5 and 6, and each MessageId returns
        /// its class's value.
        /// </summary>
        public const int MESSAGE_ID = 17;

        public override int MessageId => MESSAGE_ID;

        [ProtoMember(1)]
        public SnapshotData Result
        {
            get;
            set;
        }
    }
         
    [ProtoContract]
    public sealed class StrategyLogCustomMessage : CustomMessage
    {
        public const int MESSAGE_ID = 5;
        public override int MessageId => 5;

        [ProtoMember(1)]
        public DateTime Time
        { get; set; }
        [ProtoMember(2)]
        public string Event
        { get; set; }
        [ProtoMember(3)]
        public LoggingLevel EventType
        { get; set; }
    }


    [ProtoContract]
    public sealed class StrategyMetricsCustomMessage : CustomMessage
    {
        public const int MESSAGE_ID = 6;
        public override int MessageId => 6;

        [ProtoMember(1)]
        public List<StrategyMetric> Metrics
        { get; set; }
    }

}
