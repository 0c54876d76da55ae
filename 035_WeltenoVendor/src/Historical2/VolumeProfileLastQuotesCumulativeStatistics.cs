/*
 * Defines two protobuf-net messages for volume profile data. The first holds last ask and bid
 * prices plus ask and bid trade volumes; the second holds one price level with its volume
 * breakdown. Optional scalars sit in nullable backing fields, which the ShouldSerialize methods
 * check so the serializer can tell an unset value from an explicit zero. The getters hide the null
 * by returning zero. Fields from the wire that these classes do not declare are kept in each
 * instance's extension data and written back on reserialization.
 */
using ProtoBuf;
using System;

namespace Historical2
{
    [global::ProtoBuf.ProtoContract()]
    public class VolumeProfileLastQuotesCumulativeStatistics : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Store for fields whose numbers this class does not declare; GetExtensionObject only
        /// allocates it when called with createIfMissing true.
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
        
        /// <summary>
        /// ZigZag encoding keeps negative prices short on the wire: -3 maps to 5 and 3 to 6, where
        /// a plain varint would spend ten bytes on any negative long.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name=@"scaled_last_ask_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledLastAskPrice
        {
            get => __pbn__ScaledLastAskPrice ?? default(long);
            set => __pbn__ScaledLastAskPrice = value;
        }
        /// <summary>
        /// protobuf-net calls this to decide whether to write the field, so assigning 0 still sends
        /// it while a never-set or reset value is skipped.
        /// </summary>
        public bool ShouldSerializeScaledLastAskPrice() => __pbn__ScaledLastAskPrice != null;
        public void ResetScaledLastAskPrice() => __pbn__ScaledLastAskPrice = null;
        private long? __pbn__ScaledLastAskPrice;
      
        [global::ProtoBuf.ProtoMemberAttribute(2, IsRequired = false, Name = @"scaled_last_bid_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledLastBidPrice
        {
            get => __pbn__ScaledLastBidPrice ?? default(long);
            set => __pbn__ScaledLastBidPrice = value;
        }
        public bool ShouldSerializeScaledLastBidPrice() => __pbn__ScaledLastBidPrice != null;
        public void ResetScaledLastBidPrice() => __pbn__ScaledLastBidPrice = null;
        private long? __pbn__ScaledLastBidPrice;
      
        /// <summary>
        /// Field numbers run 3, 5, 4, 6 in declaration order; the wire format matches by number, so
        /// reordering members is harmless but renumbering breaks existing payloads. Obsolete only
        /// makes the compiler warn on use; the field is still read and written.
        /// </summary>
        [global::ProtoBuf.ProtoMemberAttribute(3, IsRequired = false, Name=@"scaled_ask_trade_volume")]
        [Obsolete]
        public double ScaledAskTradeVolume
        {
            get => __pbn__ScaledAskTradeVolume ?? default(double);
            set => __pbn__ScaledAskTradeVolume = value;
        }
        public bool ShouldSerializeScaledAskTradeVolume() => __pbn__ScaledAskTradeVolume != null;
        public void ResetScaledAskTradeVolume() => __pbn__ScaledAskTradeVolume = null;
        private double? __pbn__ScaledAskTradeVolume;

        [global::ProtoBuf.ProtoMemberAttribute(5, IsRequired = false, Name=@"ask_trade_volume")]
        public double AskTradeVolume
        {
            get => __pbn__AskTradeVolume ?? default(double);
            set => __pbn__AskTradeVolume = value;
        }
        public bool ShouldSerializeAskTradeVolume() => __pbn__AskTradeVolume != null;
        public void ResetAskTradeVolume() => __pbn__AskTradeVolume = null;
        private double? __pbn__AskTradeVolume;
      
        [global::ProtoBuf.ProtoMemberAttribute(4, IsRequired = false, Name=@"scaled_bid_trade_volume")]
        [Obsolete]
        public double ScaledBidTradeVolume
        {
            get => __pbn__ScaledBidTradeVolume ?? default(double);
            set => __pbn__ScaledBidTradeVolume = value;
        }
        public bool ShouldSerializeScaledBidTradeVolume() => __pbn__ScaledBidTradeVolume != null;
        public void ResetScaledBidTradeVolume() => __pbn__ScaledBidTradeVolume = null;
        private double? __pbn__ScaledBidTradeVolume;

        [global::ProtoBuf.ProtoMemberAttribute(6, IsRequired = false, Name=@"bid_trade_volume")]
        public double BidTradeVolume
        {
            get => __pbn__BidTradeVolume ?? default(double);
            set => __pbn__BidTradeVolume = value;
        }
        public bool ShouldSerializeBidTradeVolume() => __pbn__BidTradeVolume != null;
        public void ResetBidTradeVolume() => __pbn__BidTradeVolume = null;
        private double? __pbn__BidTradeVolume;
    }

    [global::ProtoBuf.ProtoContract()]
    public class VolumeProfileItem : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
        
        /// <summary>
        /// Required, so it is written even when the price is zero; unlike the optional members it
        /// has no nullable backing field and cannot express absence.
        /// </summary>
        [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = true, Name=@"scaled_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledPrice { get; set; }

        [global::ProtoBuf.ProtoMemberAttribute(2, IsRequired = false, Name=@"scaled_volume")]
        [Obsolete]
        public ulong ScaledVolume
        {
            get => __pbn__ScaledVolume ?? default(ulong);
            set => __pbn__ScaledVolume = value;
        }
        public bool ShouldSerializeScaledVolume() => __pbn__ScaledVolume != null;
        public void ResetScaledVolume() => __pbn__ScaledVolume = null;
        private ulong? __pbn__ScaledVolume;

        /// <summary>
        /// Reference-typed nested message: null means absent and is not written, so no
        /// ShouldSerialize method is needed.
        /// </summary>
        [global::ProtoBuf.ProtoMemberAttribute(3, IsRequired = false, Name=@"volume")]
        public Quarevia.Decimal Volume { get; set; }


        [global::ProtoBuf.ProtoMemberAttribute(4, IsRequired = false, Name=@"ask_volume")]
        public Quarevia.Decimal AskVolume { get; set; }
      
        [global::ProtoBuf.ProtoMemberAttribute(5, IsRequired = false, Name=@"bid_volume")]
        public Quarevia.Decimal BidVolume { get; set; }

        /// <summary>
        /// Unlike AskTickVolume and BidTickVolume, which are nested Decimal messages, the total
        /// tick count is a plain uint stored as a varint.
        /// </summary>
        [global::ProtoBuf.ProtoMemberAttribute(6, IsRequired = false, Name=@"tick_volume")]
        public uint TickVolume
        {
            get => __pbn__TickVolume ?? default(uint);
            set => __pbn__TickVolume = value;
        }
        public bool ShouldSerializeTickVolume() => __pbn__TickVolume != null;
        public void ResetTickVolume() => __pbn__TickVolume = null;
        private uint? __pbn__TickVolume;
      
        [global::ProtoBuf.ProtoMemberAttribute(7, IsRequired = false, Name=@"ask_tick_volume")]
        public Quarevia.Decimal AskTickVolume { get; set; }
      
        [global::ProtoBuf.ProtoMemberAttribute(8, IsRequired = false, Name=@"bid_tick_volume")]
        public Quarevia.Decimal BidTickVolume { get; set; }

    }
}
