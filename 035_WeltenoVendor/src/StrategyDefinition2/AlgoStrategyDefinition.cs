/*
 * Protobuf message pairing an abbreviation with a definition text for one algo strategy. Both
 * strings keep presence through null backing fields: the getters return "" when unset,
 * ShouldSerialize reports any non-null value as present, and Reset sets them back to null.
 */
using Quarevia;
using ProtoBuf;
using System.ComponentModel;

namespace StrategyDefinition2
{
    [ProtoContract]
    public class AlgoStrategyDefinition :
      global::ProtoBuf.IExtensible
    {
        private IExtension __pbn__extensionData;
        private string __pbn__Abbreviation;
        private string __pbn__Definition;

        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return Extensible.GetExtensionObject(ref this.__pbn__extensionData, createIfMissing);
        }

        [ProtoMember(1, Name = "abbreviation")]
        [DefaultValue("")]
        public string Abbreviation
        {
            get => this.__pbn__Abbreviation ?? "";
            // Assigning null here clears presence just as ResetAbbreviation does.
            set => this.__pbn__Abbreviation = value;
        }

        public bool ShouldSerializeAbbreviation() => this.__pbn__Abbreviation != null;

        public void ResetAbbreviation() => this.__pbn__Abbreviation = (string)null;

        /// <summary>
        /// Same null-as-unset rule as Abbreviation; an assigned "" counts as present.
        /// </summary>
        [ProtoMember(2, Name = "definition")]
        [DefaultValue("")]
        public string Definition
        {
            get => this.__pbn__Definition ?? "";
            set => this.__pbn__Definition = value;
        }

        public bool ShouldSerializeDefinition() => this.__pbn__Definition != null;

        public void ResetDefinition() => this.__pbn__Definition = (string)null;
    }
}
