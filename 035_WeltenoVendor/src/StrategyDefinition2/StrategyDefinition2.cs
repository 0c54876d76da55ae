using ProtoBuf;
using System.Collections.Generic;
using System.ComponentModel;

#pragma warning disable CS1591, CS0612, CS3021
// This file is auto generated based on a schema defined in strategy.proto
// It is only partial and contains only required types.

namespace StrategyDefinition2
{
		/// <summary>
		/// Spread strategy definition. Only node_index is required. The other scalars are
		/// presence-tracked, so an unset value is omitted rather than sent as zero.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class StrategyDefinition : global::ProtoBuf.IExtensible
		{
				/// <summary>
				/// Keeps undeclared strategy fields so they survive a read and a rewrite.
				/// </summary>
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				/// <summary>
				/// An omitted flag reads as false. Use ShouldSerializeAggregation to tell that
				/// apart from an explicit false.
				/// </summary>
				private bool? __pbn__Aggregation;
				[global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"aggregation")]
				public bool Aggregation
				{
					get => __pbn__Aggregation ?? default;
					set => __pbn__Aggregation = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property Aggregation</summary>
				public bool ShouldSerializeAggregation() => __pbn__Aggregation != null;
				/// <summary>Resets the child instance for the property Aggregation to the default value</summary>
				public void ResetAggregation() => __pbn__Aggregation = null;
				
				/// <summary>
				/// Null means the strategy has no exchange strategy on the wire.
				/// </summary>
				[global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"exchange_strategy")]
				public ExchangeStrategy ExchangeStrategy { get; set; }
				
				/// <summary>
				/// Field 9 is the highest number used here. A new field needs 10 or higher.
				/// </summary>
				private bool? __pbn__NativeSpread;
				[global::ProtoBuf.ProtoMember(9, IsRequired = false, Name = @"native_spread")]
				public bool NativeSpread
				{
					get => __pbn__NativeSpread ?? default;
					set => __pbn__NativeSpread = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property NativeSpread</summary>
				public bool ShouldSerializeNativeSpread() => __pbn__NativeSpread != null;
				/// <summary>Resets the child instance for the property NativeSpread to the default value</summary>
				public void ResetNativeSpread() => __pbn__NativeSpread = null;
				
				/// <summary>
				/// Absent reads as 0.0, which is not a usable tick size. Check
				/// ShouldSerializeTickSize before dividing by it or rounding to it.
				/// </summary>
				private double? __pbn__TickSize;
				[global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"tick_size")]
				public double TickSize
				{
					get => __pbn__TickSize ?? default;
					set => __pbn__TickSize = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property TickSize</summary>
				public bool ShouldSerializeTickSize() => __pbn__TickSize != null;
				/// <summary>Resets the child instance for the property TickSize to the default value</summary>
				public void ResetTickSize() => __pbn__TickSize = null;
				
				/// <summary>
				/// Absent reads as 0.0, so a missing offset and a zero offset behave the same
				/// unless presence is checked.
				/// </summary>
				private double? __pbn__PriceOffset;
				[global::ProtoBuf.ProtoMember(4, IsRequired = false, Name = @"price_offset")]
				public double PriceOffset
				{
					get => __pbn__PriceOffset ?? default;
					set => __pbn__PriceOffset = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property PriceOffset</summary>
				public bool ShouldSerializePriceOffset() => __pbn__PriceOffset != null;
				/// <summary>Resets the child instance for the property PriceOffset to the default value</summary>
				public void ResetPriceOffset() => __pbn__PriceOffset = null;
				
				/// <summary>
				/// Wire field 5 carries a raw uint rather than RoundLegMode, so values outside 1 to
				/// 3 pass through unchecked. Casting to the enum is left to the caller.
				/// </summary>
				private uint? __pbn__round_leg_mode;
				/// <summary>
				/// No Name is given, so the member name round_leg_mode is used for it as it stands.
				/// </summary>
				[global::ProtoBuf.ProtoMember(5, IsRequired = false)]
				public uint round_leg_mode
				{
					// Unset reads as 0, which matches no RoundLegMode member.
					get => __pbn__round_leg_mode ?? default;
					set => __pbn__round_leg_mode = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property round_leg_mode</summary>
				public bool ShouldSerializeround_leg_mode() => __pbn__round_leg_mode != null;
				/// <summary>Resets the child instance for the property round_leg_mode to the default value</summary>
				public void Resetround_leg_mode() => __pbn__round_leg_mode = null;
				
				/// <remarks>node_index is required.</remarks>
				[global::ProtoBuf.ProtoMember(6, IsRequired = true, Name = @"node_index")]
				public uint NodeIndex { get; set; }
				
				/// <summary>
				/// Optional free text. Null backing means omitted.
				/// </summary>
				private string __pbn__UserDescription;
				[global::ProtoBuf.ProtoMember(8, IsRequired = false, Name = @"user_description")]
				[global::System.ComponentModel.DefaultValue("")]
				public string UserDescription
				{
					get => __pbn__UserDescription ?? "";
					set => __pbn__UserDescription = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property UserDescription</summary>
				public bool ShouldSerializeUserDescription() => __pbn__UserDescription != null;
				/// <summary>Resets the child instance for the property UserDescription to the default value</summary>
				public void ResetUserDescription() => __pbn__UserDescription = null;
				
				/// <summary>
				/// Nodes are kept in wire order. NodeIndex is a plain uint, and nothing here checks
				/// it against this list's bounds.
				/// </summary>
				private readonly global::System.Collections.Generic.List<StrategyNodeDefinition> _node_definitions = new global::System.Collections.Generic.List<StrategyNodeDefinition>();
				[global::ProtoBuf.ProtoMember(7, Name = @"node_definitions")]
				public global::System.Collections.Generic.List<StrategyNodeDefinition> NodeDefinitions => _node_definitions;

				/// <summary>
				/// Values start at 1. Zero has no member, so 0 from round_leg_mode means unset or
				/// unknown.
				/// </summary>
				[global::ProtoBuf.ProtoContract()]
				public enum RoundLegMode
				{
						[global::ProtoBuf.ProtoEnum(Name = @"ROUND_LEG_MODE_DOWN")]
						RoundLegModeDown = 1,
						[global::ProtoBuf.ProtoEnum(Name = @"ROUND_LEG_MODE_UP")]
						RoundLegModeUp = 2,
						[global::ProtoBuf.ProtoEnum(Name = @"ROUND_LEG_MODE_MATH")]
						RoundLegModeMath = 3,
				}
		
		}

		[global::ProtoBuf.ProtoContract()]
		public class ExchangeStrategy : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				/// <summary>
				/// Optional string in field 1. An empty result from the getter can mean omitted or
				/// sent empty.
				/// </summary>
				private string __pbn__RequestedQuareviaType;
				[global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"requested_quarevia_type")]
				[global::System.ComponentModel.DefaultValue("")]
				public string RequestedQuareviaType
				{
					get => __pbn__RequestedQuareviaType ?? "";
					set => __pbn__RequestedQuareviaType = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property RequestedQuareviaType</summary>
				public bool ShouldSerializeRequestedQuareviaType() => __pbn__RequestedQuareviaType != null;
				/// <summary>Resets the child instance for the property RequestedQuareviaType to the default value</summary>
				public void ResetRequestedQuareviaType() => __pbn__RequestedQuareviaType = null;
		
		}

}

#pragma warning restore CS1591, CS0612, CS3021
