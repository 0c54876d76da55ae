/*
 * Protobuf message of per-leg order settings for one strategy node: a required node index plus an
 * optional account id, open/close instruction and speculation type. Each optional field pairs a
 * nullable backing field with a ShouldSerialize method that protobuf-net checks before writing and
 * a Reset method that returns it to unset.
 */
using ProtoBuf;

#nullable disable
namespace Strategy2
{
    [ProtoContract]
    public class StrategyOrderLegParameters :
      global::ProtoBuf.IExtensible
    {
        private IExtension __pbn__extensionData;
        private int? __pbn__AccountId;
        private uint? __pbn__OpenCloseInstruction;
        private uint? __pbn__SpeculationType;

        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return Extensible.GetExtensionObject(ref this.__pbn__extensionData, createIfMissing);
        }

        /// <summary>
        /// Required, so protobuf-net writes it even when it is 0.
        /// </summary>
        [ProtoMember(1, Name = "node_index", IsRequired = true)]
        public uint NodeIndex { get; set; }

        /// <summary>
        /// ZigZag-encoded: an id of -2 is written as varint 3.
        /// </summary>
        [ProtoMember(2, IsRequired = false, Name = "account_id", DataFormat = DataFormat.ZigZag)]
        public int AccountId
        {
            get => this.__pbn__AccountId ?? 0;
            set => this.__pbn__AccountId = new int?(value);
        }

        public bool ShouldSerializeAccountId() => this.__pbn__AccountId.HasValue;

        public void ResetAccountId() => this.__pbn__AccountId = new int?();

        /// <summary>
        /// Unset reads as 0; only ShouldSerializeOpenCloseInstruction tells that apart from an
        /// explicit 0.
        /// </summary>
        [ProtoMember(3, IsRequired = false, Name = "open_close_instruction", DataFormat = DataFormat.TwosComplement)]
        public uint OpenCloseInstruction
        {
            get => this.__pbn__OpenCloseInstruction ?? 0U;
            set => this.__pbn__OpenCloseInstruction = new uint?(value);
        }

        public bool ShouldSerializeOpenCloseInstruction() => this.__pbn__OpenCloseInstruction.HasValue;

        public void ResetOpenCloseInstruction() => this.__pbn__OpenCloseInstruction = new uint?();

        /// <summary>
        /// Same presence rules as OpenCloseInstruction; the raw uint passes through with no range
        /// check.
        /// </summary>
        [ProtoMember(4, IsRequired = false, Name = "speculation_type", DataFormat = DataFormat.TwosComplement)]
        public uint SpeculationType
        {
            get => this.__pbn__SpeculationType ?? 0U;
            set => this.__pbn__SpeculationType = new uint?(value);
        }

        public bool ShouldSerializeSpeculationType() => this.__pbn__SpeculationType.HasValue;

        public void ResetSpeculationType() => this.__pbn__SpeculationType = new uint?();
    }
}
