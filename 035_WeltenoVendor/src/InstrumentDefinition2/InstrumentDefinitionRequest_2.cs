/*
 * InstrumentDefinitionRequest wraps an InstrumentDefinition with an optional account id, and
 * InstrumentDefinitionReport carries a ContractMetadata; both are protobuf-net contracts that keep
 * unknown fields in their extension objects.
 */
using ProtoBuf;
using System.Diagnostics.CodeAnalysis;
using Metadata2;

namespace InstrumentDefinition2
{
    #pragma warning disable CS1591, CS0612, CS3021, IDE1006
        [ProtoContract()]
        public class InstrumentDefinitionRequest : IExtensible
        {
              private IExtension __pbn__extensionData;
              IExtension IExtensible.GetExtensionObject(bool createIfMissing)
                  => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

              /// <summary>
              /// Null leaves tag 1 out; a non-null definition is written as a nested message even
              /// when none of its fields are set.
              /// </summary>
              [ProtoMember(1, Name = @"instrument_definition")]
              public InstrumentDefinition InstrumentDefinition { get; set; }

              /// <summary>
              /// ZigZag keeps negative ids short; an absent id reads as 0, so
              /// ShouldSerializeAccountId tells whether an account was really given.
              /// </summary>
              [ProtoMember(2, Name = @"account_id", DataFormat = DataFormat.ZigZag)]
              public int AccountId
              {
                get => __pbn__AccountId ?? default(int);
                set => __pbn__AccountId = value;
              }
              public bool ShouldSerializeAccountId() => __pbn__AccountId != null;
              public void ResetAccountId() => __pbn__AccountId = null;
              private int? __pbn__AccountId;
        }
    
        [ProtoContract()]
        public class InstrumentDefinitionReport : IExtensible
        {
              private IExtension __pbn__extensionData;
              IExtension IExtensible.GetExtensionObject(bool createIfMissing)
                  => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

              [ProtoMember(1, Name = @"contract_metadata")]
              public ContractMetadata ContractMetadata { get; set; }
        }
    
    #pragma warning restore CS1591, CS0612, CS3021, IDE1006
}
