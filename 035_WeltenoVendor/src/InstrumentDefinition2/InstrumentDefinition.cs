/*
 * Describes an instrument as a protobuf-net message in which every field is optional. When a field
 * is not sent, strings read as an empty string, numbers as 0 and the maturity as null. Each scalar
 * keeps a nullable backing field with ShouldSerialize and Reset methods, so an explicitly assigned
 * value is written even when it equals the default, while a reset field is left off the wire.
 * Unknown fields are kept in the extension object.
 */
using ProtoBuf;
using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;

namespace InstrumentDefinition2
{
    #pragma warning disable CS1591, CS0612, CS3021, IDE1006
        [ProtoContract()]
        public class InstrumentDefinition : IExtensible
        {
              private IExtension __pbn__extensionData;
              IExtension IExtensible.GetExtensionObject(bool createIfMissing)
                  => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

              /// <summary>
              /// A null backing field means absent; assigning any string, even an empty one, makes
              /// ShouldSerializeUnderlyingContractSymbol true and writes tag 1, while
              /// ResetUnderlyingContractSymbol leaves it out again.
              /// </summary>
              [ProtoMember(1, Name = @"underlying_contract_symbol")]
              [global::System.ComponentModel.DefaultValue("")]
              public string UnderlyingContractSymbol
              {
                get => __pbn__UnderlyingContractSymbol ?? "";
                set => __pbn__UnderlyingContractSymbol = value;
              }
              public bool ShouldSerializeUnderlyingContractSymbol() => __pbn__UnderlyingContractSymbol != null;
              public void ResetUnderlyingContractSymbol() => __pbn__UnderlyingContractSymbol = null;
              private string __pbn__UnderlyingContractSymbol;

              /// <summary>
              /// A bare number with no enum here to name it; absent and 0 both read as 0, so only
              /// its ShouldSerialize method tells them apart.
              /// </summary>
              [ProtoMember(2, Name = @"quarevia_instrument_type", DataFormat = DataFormat.Default)]
              public uint QuareviaInstrumentType
              {
                get => __pbn__QuareviaInstrumentType ?? default(uint);
                set => __pbn__QuareviaInstrumentType = value;
              }
              public bool ShouldSerializeQuareviaInstrumentType() => __pbn__QuareviaInstrumentType != null;
              public void ResetQuareviaInstrumentType() => __pbn__QuareviaInstrumentType = null;
              private uint? __pbn__QuareviaInstrumentType;

              /// <summary>
              /// WellKnown writes a DateTime as a google.protobuf.Timestamp; because the property
              /// is nullable, null is the absent state and it needs no ShouldSerialize pair.
              /// </summary>
              [ProtoMember(3, Name = @"maturity_timestamp", DataFormat = DataFormat.WellKnown)]
              public DateTime? MaturityTimestamp { get; set; }

              /// <summary>
              /// Same rule as UnderlyingContractSymbol: unset reads as an empty string and is not
              /// written.
              /// </summary>
              [ProtoMember(4, Name = @"exchange_instrument_type")]
              [global::System.ComponentModel.DefaultValue("")]
              public string ExchangeInstrumentType
              {
                get => __pbn__ExchangeInstrumentType ?? "";
                set => __pbn__ExchangeInstrumentType = value;
              }
              public bool ShouldSerializeExchangeInstrumentType() => __pbn__ExchangeInstrumentType != null;
              public void ResetExchangeInstrumentType() => __pbn__ExchangeInstrumentType = null;
              private string __pbn__ExchangeInstrumentType;

              /// <summary>
              /// SettlementMethod, ExerciseStyle and PricingConvention are bare uint codes read as
              /// 0 when absent; an explicit 0 is still sent.
              /// </summary>
              [ProtoMember(5, Name = @"settlement_method", DataFormat = DataFormat.Default)]
              public uint SettlementMethod
              {
                get => __pbn__SettlementMethod ?? default(uint);
                set => __pbn__SettlementMethod = value;
              }
              public bool ShouldSerializeSettlementMethod() => __pbn__SettlementMethod != null;
              public void ResetSettlementMethod() => __pbn__SettlementMethod = null;
              private uint? __pbn__SettlementMethod;

              /// <summary>
              /// A double is written as a fixed 8-byte value; a strike explicitly set to 0 is sent,
              /// a reset one is not, and both read as 0.
              /// </summary>
              [ProtoMember(6, Name = @"strike")]
              public double Strike
              {
                get => __pbn__Strike ?? default(double);
                set => __pbn__Strike = value;
              }
              public bool ShouldSerializeStrike() => __pbn__Strike != null;
              public void ResetStrike() => __pbn__Strike = null;
              private double? __pbn__Strike;

              [ProtoMember(7, Name = @"exercise_style", DataFormat = DataFormat.Default)]
              public uint ExerciseStyle
              {
                get => __pbn__ExerciseStyle ?? default(uint);
                set => __pbn__ExerciseStyle = value;
              }
              public bool ShouldSerializeExerciseStyle() => __pbn__ExerciseStyle != null;
              public void ResetExerciseStyle() => __pbn__ExerciseStyle = null;
              private uint? __pbn__ExerciseStyle;

              [ProtoMember(8, Name = @"pricing_convention", DataFormat = DataFormat.Default)]
              public uint PricingConvention
              {
                get => __pbn__PricingConvention ?? default(uint);
                set => __pbn__PricingConvention = value;
              }
              public bool ShouldSerializePricingConvention() => __pbn__PricingConvention != null;
              public void ResetPricingConvention() => __pbn__PricingConvention = null;
              private uint? __pbn__PricingConvention;
        }
    
    #pragma warning restore CS1591, CS0612, CS3021, IDE1006
}
