/*
 * Carries one batch of real-time data for a contract as a protobuf-net message: quotes,
 * corrections, market values and requests for quotation. Optional members add a trade date,
 * snapshot flag, collapsing level, detailed DOM, market state and price scale. The repeated
 * members are getter-only lists created with the object, so protobuf-net appends into them while
 * reading and they are never null. Optional scalars use the nullable backing field pattern with
 * ShouldSerialize and Reset methods, and unknown fields are kept in the extension object.
 */
using ProtoBuf;
using System.Collections.Generic;

namespace MarketData2
{
    [global::ProtoBuf.ProtoContract()]
    public class RealTimeMarketData : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"contract_id")]
        public uint ContractId { get; set; }
        
        private long? __pbn__QuotesTradeDate;
        [global::ProtoBuf.ProtoMember(18, IsRequired = false, Name=@"quotes_trade_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long QuotesTradeDate
        {
          get => __pbn__QuotesTradeDate ?? default(long);
          set => __pbn__QuotesTradeDate = value;
        }
        public bool ShouldSerializeQuotesTradeDate() => __pbn__QuotesTradeDate != null;
        public void ResetQuotesTradeDate() => __pbn__QuotesTradeDate = null;
        
        /// <summary>
        /// Appended to on deserialization, so merging a second message into the same object adds
        /// its quotes after the existing ones rather than replacing them.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name=@"quotes")]
        public List<MarketData2.Quote> Quotes { get; } = new List<MarketData2.Quote>();

        /// <summary>
        /// Holds the same Quote type as Quotes but under tag 7, so the two lists stay separate on
        /// the wire.
        /// </summary>
        [global::ProtoBuf.ProtoMember(7, Name=@"corrections")]
        public List<MarketData2.Quote> Corrections { get; } = new List<MarketData2.Quote>();

        [global::ProtoBuf.ProtoMember(5, Name=@"market_values")]
        public List<MarketData2.MarketValues> MarketValues { get; } = new List<MarketData2.MarketValues>();

        [global::ProtoBuf.ProtoMember(6, Name=@"requests_for_quotation")]
        public List<MarketData2.Rfq> RequestsForQuotations { get; } = new List<MarketData2.Rfq>();

        private bool? __pbn__IsSnapshot;
        /// <summary>
        /// Reads false both when the sender sent false and when it left the flag out;
        /// ShouldSerializeIsSnapshot separates the two cases.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"is_snapshot")]
        public bool IsSnapshot
        {
          get => __pbn__IsSnapshot ?? default(bool);
          set => __pbn__IsSnapshot = value;
        }
        public bool ShouldSerializeIsSnapshot() => __pbn__IsSnapshot != null;
        public void ResetIsSnapshot() => __pbn__IsSnapshot = null;

        private uint? __pbn__CollapsingLevel;
        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"collapsing_level")]
        public uint CollapsingLevel
        {
          get => __pbn__CollapsingLevel ?? default(uint);
          set => __pbn__CollapsingLevel = value;
        }
        public bool ShouldSerializeCollapsingLevel() => __pbn__CollapsingLevel != null;
        public void ResetCollapsingLevel() => __pbn__CollapsingLevel = null;

        /// <summary>
        /// Null when absent, and then not written; the same holds for MarketState below.
        /// </summary>
        [global::ProtoBuf.ProtoMember(16, IsRequired = false, Name=@"detailed_dom")]
        public MarketData2.DetailedDOM DetailedDom { get; set; }

        [global::ProtoBuf.ProtoMember(17, IsRequired = false, Name=@"market_state")]
        public MarketData2.MarketState MarketState { get; set; }

        private double? __pbn__CorrectPriceScale;
        [global::ProtoBuf.ProtoMember(19, IsRequired = false, Name=@"correct_price_scale")]
        public double CorrectPriceScale
        {
          get => __pbn__CorrectPriceScale ?? default(double);
          set => __pbn__CorrectPriceScale = value;
        }
        public bool ShouldSerializeCorrectPriceScale() => __pbn__CorrectPriceScale != null;
        public void ResetCorrectPriceScale() => __pbn__CorrectPriceScale = null;
    }
}
