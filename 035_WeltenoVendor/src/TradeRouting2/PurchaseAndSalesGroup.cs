// ****************************************
// This code was generated from proto files
// Please don't edit it manually!
// ****************************************
namespace TradeRouting2
{
    [ProtoBuf.ProtoContractAttribute()]
    public class PurchaseAndSalesGroup : ProtoBuf.IExtensible
    {
        private ProtoBuf.IExtension __pbn__extensionData;
        ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// IsRequired makes protobuf-net write Id and RealizedProfitLoss on every serialization,
        /// even when they are 0. These two fields have no nullable backing to mark them as unset.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = "id", DataFormat = global::ProtoBuf.DataFormat.ZigZag, IsRequired = true)]
        public int Id { get; set; }
        [global::ProtoBuf.ProtoMember(2, Name = "realized_profit_loss", IsRequired = true)]
        public double RealizedProfitLoss { get; set; }
        /// <summary>
        /// The list is getter-only and starts empty, so it is never null. Deserialization adds
        /// matched trades to it, and callers fill it rather than replace it.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, Name = "matched_trades")]
        public System.Collections.Generic.List<MatchedTrade> MatchedTrades { get; } = new System.Collections.Generic.List<MatchedTrade>();
    }
}
