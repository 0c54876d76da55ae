/*
 * Protobuf request pairing a required StrategyDefinition with an optional account id and a list of
 * exchange-specific named values.
 */
using ProtoBuf;
using Shared1;
using StrategyDefinition2;
using System.Collections.Generic;

#nullable disable
namespace Strategy2
{
    [ProtoContract]
    public class StrategyDefinitionRequest :
      global::ProtoBuf.IExtensible
    {
        private IExtension __pbn__extensionData;
        private int? __pbn__AccountId;

        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return Extensible.GetExtensionObject(ref this.__pbn__extensionData, createIfMissing);
        }

        [ProtoMember(1, Name = "strategy_definition", IsRequired = true)]
        public StrategyDefinition2.StrategyDefinition StrategyDefinition { get; set; }

        /// <summary>
        /// ZigZag keeps small negative ids short on the wire: -1 goes out as varint 1.
        /// </summary>
        [ProtoMember(2, IsRequired = false, Name = "account_id", DataFormat = DataFormat.ZigZag)]
        public int AccountId
        {
            get => this.__pbn__AccountId ?? 0;
            set => this.__pbn__AccountId = new int?(value);
        }

        /// <summary>
        /// protobuf-net writes tag 2 only when this returns true, so an explicitly assigned 0 is
        /// sent but an id that was never set is not.
        /// </summary>
        public bool ShouldSerializeAccountId() => this.__pbn__AccountId.HasValue;

        /// <summary>
        /// Clears presence; afterwards the getter yields 0 and the field is left out.
        /// </summary>
        public void ResetAccountId() => this.__pbn__AccountId = new int?();

        [ProtoMember(3, Name = "exchange_extra_attributes")]
        public List<NamedValue> ExchangeExtraAttributes { get; } = new List<NamedValue>();
    }
}
