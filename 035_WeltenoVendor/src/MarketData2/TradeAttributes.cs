/*
 * Holds optional details of a trade as a protobuf-net message: buyer and seller numbers, trade
 * type and match id strings, and an agreement time. Each scalar and string has a nullable backing
 * field that its ShouldSerialize method checks before writing. A 0 or empty string from the
 * getters may therefore mean either unset or sent as such. Unknown fields are kept in the
 * extension object.
 */
using ProtoBuf;
using System;
using System.ComponentModel;

namespace MarketData2
{
    [global::ProtoBuf.ProtoContract()]
    public class TradeAttributes : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        private int? __pbn__Buyer;
        /// <summary>
        /// ZigZag encoding keeps negative numbers short on the wire; the same holds for Seller.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name=@"buyer", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int Buyer
        {
          get => __pbn__Buyer ?? default(int);
          set => __pbn__Buyer = value;
        }
        public bool ShouldSerializeBuyer() => __pbn__Buyer != null;
        public void ResetBuyer() => __pbn__Buyer = null;

        private int? __pbn__Seller;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"seller", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int Seller
        {
          get => __pbn__Seller ?? default(int);
          set => __pbn__Seller = value;
        }
        public bool ShouldSerializeSeller() => __pbn__Seller != null;
        public void ResetSeller() => __pbn__Seller = null;

        /// <summary>
        /// Unset reads as an empty string through the getter, yet a value set to an empty string
        /// still counts as set and is written.
        /// </summary>
        private string __pbn__TradeType;
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"trade_type")]
        [global::System.ComponentModel.DefaultValue("")]
        public string TradeType
        {
          get => __pbn__TradeType ?? "";
          set => __pbn__TradeType = value;
        }
        public bool ShouldSerializeTradeType() => __pbn__TradeType != null;
        public void ResetTradeType() => __pbn__TradeType = null;

        private string __pbn__MatchId;
        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"match_id")]
        [global::System.ComponentModel.DefaultValue("")]
        public string MatchId
        {
          get => __pbn__MatchId ?? "";
          set => __pbn__MatchId = value;
        }
        public bool ShouldSerializeMatchId() => __pbn__MatchId != null;
        public void ResetMatchId() => __pbn__MatchId = null;

        /// <summary>
        /// WellKnown format writes the value as a google.protobuf.Timestamp. With no backing field
        /// or ShouldSerialize method, a null value is what leaves the field out.
        /// </summary>
        [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name=@"agreement_time_utc", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public global::System.DateTime? AgreementTimeUtc { get; set; }
    }
}
