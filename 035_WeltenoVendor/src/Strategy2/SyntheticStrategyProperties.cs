/*
 * Protobuf message of properties attached to a synthetic strategy order: optional trading
 * parameters, origin and root order ids, a node index and a released flag. Every scalar keeps
 * presence in a nullable backing field, so the getters return "", 0 or false when unset while the
 * ShouldSerialize methods let protobuf-net skip those fields.
 */
using Quarevia;
using ProtoBuf;
using System.ComponentModel;

#nullable disable
namespace Strategy2
{
    [ProtoContract]
    public class SyntheticStrategyProperties :
      global::ProtoBuf.IExtensible
    {
        private IExtension __pbn__extensionData;
        /// <summary>
        /// Null marks these ids unset; the getters turn that into "", and assigning null through a
        /// setter acts like the matching Reset call.
        /// </summary>
        private string __pbn__OriginOrderId;
        private string __pbn__RootOrderId;
        private uint? __pbn__NodeIndex;
        private bool? __pbn__Released;

        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return Extensible.GetExtensionObject(ref this.__pbn__extensionData, createIfMissing);
        }

        /// <summary>
        /// Optional sub-message; null means it is not written.
        /// </summary>
        [ProtoMember(1, Name = "strategy_trading_parameters", IsRequired = false)]
        public StrategyTradingParameters StrategyTradingParameters { get; set; }

        [ProtoMember(2, IsRequired = false, Name = "origin_order_id", DataFormat = DataFormat.Default)]
        [DefaultValue("")]
        public string OriginOrderId
        {
            get => this.__pbn__OriginOrderId ?? "";
            set => this.__pbn__OriginOrderId = value;
        }

        /// <summary>
        /// Reports any non-null value as present, so an explicitly assigned empty string counts as
        /// set.
        /// </summary>
        public bool ShouldSerializeOriginOrderId() => this.__pbn__OriginOrderId != null;

        public void ResetOriginOrderId() => this.__pbn__OriginOrderId = (string)null;

        [ProtoMember(3, IsRequired = false, Name = "root_order_id", DataFormat = DataFormat.Default)]
        [DefaultValue("")]
        public string RootOrderId
        {
            get => this.__pbn__RootOrderId ?? "";
            set => this.__pbn__RootOrderId = value;
        }

        public bool ShouldSerializeRootOrderId() => this.__pbn__RootOrderId != null;

        public void ResetRootOrderId() => this.__pbn__RootOrderId = (string)null;

        [ProtoMember(4, IsRequired = false, Name = "node_index", DataFormat = DataFormat.TwosComplement)]
        public uint NodeIndex
        {
            get => this.__pbn__NodeIndex ?? 0U;
            set => this.__pbn__NodeIndex = new uint?(value);
        }

        public bool ShouldSerializeNodeIndex() => this.__pbn__NodeIndex.HasValue;

        public void ResetNodeIndex() => this.__pbn__NodeIndex = new uint?();

        /// <summary>
        /// Unset reads false; call ResetReleased rather than assigning false to make the field
        /// absent again.
        /// </summary>
        [ProtoMember(5, IsRequired = false, Name = "released", DataFormat = DataFormat.Default)]
        public bool Released
        {
            get => this.__pbn__Released ?? false;
            set => this.__pbn__Released = new bool?(value);
        }

        public bool ShouldSerializeReleased() => this.__pbn__Released.HasValue;

        public void ResetReleased() => this.__pbn__Released = new bool?();
    }
}
