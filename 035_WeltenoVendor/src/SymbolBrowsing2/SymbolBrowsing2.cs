using ProtoBuf;
using System;
using System.Collections.Generic;
using System.ComponentModel;

#pragma warning disable CS1591, CS0612, CS3021
// This file is auto generated based on a schema defined in symbol_browsing.proto
// It is only partial and contains only required types.

namespace SymbolBrowsing2
{
		/// <summary>
		/// Wire contract for one tradable symbol. Field numbers, not declaration order, define the
		/// wire layout, so numbers must never be reused or renumbered even when members are moved.
		/// Field numbers 1 to 17 are all taken here. A new member needs 18 or higher.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class Symbol : global::ProtoBuf.IExtensible
		{
				/// <summary>
				/// Holds fields this partial contract does not declare, so unknown data read from
				/// the service is kept and written back out on reserialization instead of being
				/// dropped.
				/// </summary>
				private global::ProtoBuf.IExtension __pbn__extensionData;
				/// <summary>
				/// Explicit interface implementation that protobuf-net calls to reach the extension
				/// store. The store is created lazily, and only when createIfMissing is true.
				/// </summary>
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				/// <remarks>id is required.</remarks>
				[global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"id")]
				public string Id { get; set; }
				
				/// <remarks>name is required.</remarks>
				[global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = @"name")]
				public string Name { get; set; }
				
				/// <remarks>description is required.</remarks>
				[global::ProtoBuf.ProtoMember(3, IsRequired = true, Name = @"description")]
				public string Description { get; set; }
				
				/// <summary>
				/// A null backing field means "not received / not set". The public getter hides
				/// that by returning an empty string, so use ShouldSerializeCfiCode to tell an
				/// absent value from a sent empty one.
				/// </summary>
				private string __pbn__CfiCode;
				/// <summary>
				/// Still serialized under field 4 despite being obsolete. Removing the member would
				/// make incoming values land in extension data instead of this property.
				/// </summary>
				[global::ProtoBuf.ProtoMember(4, IsRequired = false, Name = @"cfi_code")]
				[global::System.ComponentModel.DefaultValue("")]
				[global::System.Obsolete]
				public string CfiCode
				{
					// Reading never yields null. Assigning null clears presence, the same as
					// ResetCfiCode.
					get => __pbn__CfiCode ?? "";
					set => __pbn__CfiCode = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property CfiCode</summary>
				public bool ShouldSerializeCfiCode() => __pbn__CfiCode != null;
				/// <summary>Resets the child instance for the property CfiCode to the default value</summary>
				public void ResetCfiCode() => __pbn__CfiCode = null;
				
				/// <summary>
				/// Nullable so that an explicit false can be sent and told apart from an omitted
				/// field. The getter reports false in both cases.
				/// </summary>
				private bool? __pbn__HasChildSymbols;
				[global::ProtoBuf.ProtoMember(5, IsRequired = false, Name = @"has_child_symbols")]
				public bool HasChildSymbols
				{
					// Absent reads as false. Callers that must know whether the service sent the
					// flag need ShouldSerializeHasChildSymbols.
					get => __pbn__HasChildSymbols ?? default;
					set => __pbn__HasChildSymbols = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property HasChildSymbols</summary>
				public bool ShouldSerializeHasChildSymbols() => __pbn__HasChildSymbols != null;
				/// <summary>Resets the child instance for the property HasChildSymbols to the default value</summary>
				public void ResetHasChildSymbols() => __pbn__HasChildSymbols = null;
				
				/// <summary>
				/// Presence-tracked flag. Field number 6 is not skipped: it belongs to
				/// ContractMetadata, declared further down.
				/// </summary>
				private bool? __pbn__Deleted;
				[global::ProtoBuf.ProtoMember(7, IsRequired = false, Name = @"deleted")]
				public bool Deleted
				{
					// An omitted deleted field reads as false, so a symbol counts as live unless
					// the service says otherwise.
					get => __pbn__Deleted ?? default;
					set => __pbn__Deleted = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property Deleted</summary>
				public bool ShouldSerializeDeleted() => __pbn__Deleted != null;
				/// <summary>Resets the child instance for the property Deleted to the default value</summary>
				public void ResetDeleted() => __pbn__Deleted = null;
				
				/// <summary>
				/// Stored as a signed 64-bit value with no unit or epoch fixed here. Any conversion
				/// to a date belongs to the caller.
				/// </summary>
				private long? __pbn__LastTradingDate;
				/// <summary>
				/// ZigZag encoding keeps small negative numbers short on the wire. Changing
				/// DataFormat would break compatibility with the peer for this field. For example,
				/// -1 encodes as 1 and 1 as 2.
				/// </summary>
				[global::ProtoBuf.ProtoMember(8, IsRequired = false, Name = @"last_trading_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
				[global::System.Obsolete]
				public long LastTradingDate
				{
					// Absent reads as 0. Check ShouldSerializeLastTradingDate before treating 0 as
					// a real value.
					get => __pbn__LastTradingDate ?? default;
					set => __pbn__LastTradingDate = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property LastTradingDate</summary>
				public bool ShouldSerializeLastTradingDate() => __pbn__LastTradingDate != null;
				/// <summary>Resets the child instance for the property LastTradingDate to the default value</summary>
				public void ResetLastTradingDate() => __pbn__LastTradingDate = null;
				
				/// <summary>
				/// Obsolete string kept for wire compatibility. A null backing field means the
				/// field is omitted on write.
				/// </summary>
				private string __pbn__MaturityMonthYear;
				[global::ProtoBuf.ProtoMember(9, IsRequired = false, Name = @"maturity_month_year")]
				[global::System.ComponentModel.DefaultValue("")]
				[global::System.Obsolete]
				public string MaturityMonthYear
				{
					get => __pbn__MaturityMonthYear ?? "";
					set => __pbn__MaturityMonthYear = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property MaturityMonthYear</summary>
				public bool ShouldSerializeMaturityMonthYear() => __pbn__MaturityMonthYear != null;
				/// <summary>Resets the child instance for the property MaturityMonthYear to the default value</summary>
				public void ResetMaturityMonthYear() => __pbn__MaturityMonthYear = null;
				
				/// <summary>
				/// Obsolete string kept so existing payloads still bind to field 10.
				/// </summary>
				private string __pbn__InstrumentGroupName;
				[global::ProtoBuf.ProtoMember(10, IsRequired = false, Name = @"instrument_group_name")]
				[global::System.ComponentModel.DefaultValue("")]
				[global::System.Obsolete]
				public string InstrumentGroupName
				{
					get => __pbn__InstrumentGroupName ?? "";
					set => __pbn__InstrumentGroupName = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property InstrumentGroupName</summary>
				public bool ShouldSerializeInstrumentGroupName() => __pbn__InstrumentGroupName != null;
				/// <summary>Resets the child instance for the property InstrumentGroupName to the default value</summary>
				public void ResetInstrumentGroupName() => __pbn__InstrumentGroupName = null;
				
				/// <summary>
				/// Not obsolete, unlike its neighbours. An empty result from the getter can mean
				/// either "no parent" or "not sent".
				/// </summary>
				private string __pbn__ParentSymbolId;
				[global::ProtoBuf.ProtoMember(11, IsRequired = false, Name = @"parent_symbol_id")]
				[global::System.ComponentModel.DefaultValue("")]
				public string ParentSymbolId
				{
					// Returns an empty string when unset, so a comparison against an empty string
					// cannot tell the two cases apart.
					get => __pbn__ParentSymbolId ?? "";
					set => __pbn__ParentSymbolId = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property ParentSymbolId</summary>
				public bool ShouldSerializeParentSymbolId() => __pbn__ParentSymbolId != null;
				/// <summary>Resets the child instance for the property ParentSymbolId to the default value</summary>
				public void ResetParentSymbolId() => __pbn__ParentSymbolId = null;
				
				/// <summary>
				/// Field number 13 falls between 11 and 14, and field 12 is the category list
				/// below. The numbering follows the schema, not the declaration order.
				/// </summary>
				private string __pbn__SourceSymbolId;
				[global::ProtoBuf.ProtoMember(13, IsRequired = false, Name = @"source_symbol_id")]
				[global::System.ComponentModel.DefaultValue("")]
				[global::System.Obsolete]
				public string SourceSymbolId
				{
					get => __pbn__SourceSymbolId ?? "";
					set => __pbn__SourceSymbolId = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property SourceSymbolId</summary>
				public bool ShouldSerializeSourceSymbolId() => __pbn__SourceSymbolId != null;
				/// <summary>Resets the child instance for the property SourceSymbolId to the default value</summary>
				public void ResetSourceSymbolId() => __pbn__SourceSymbolId = null;
				
				/// <summary>
				/// The highest field number in this type, even though it is declared before fields
				/// 14, 15, 16 and 6.
				/// </summary>
				private uint? __pbn__Rank;
				[global::ProtoBuf.ProtoMember(17, IsRequired = false, Name = @"rank")]
				public uint Rank
				{
					// Absent reads as 0, which cannot be told apart from a sent rank of 0 without
					// ShouldSerializeRank.
					get => __pbn__Rank ?? default;
					set => __pbn__Rank = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property Rank</summary>
				public bool ShouldSerializeRank() => __pbn__Rank != null;
				/// <summary>Resets the child instance for the property Rank to the default value</summary>
				public void ResetRank() => __pbn__Rank = null;
				
				/// <summary>
				/// Message-typed members have no presence wrapper. Null means the field is absent
				/// and is skipped on write.
				/// </summary>
				[global::ProtoBuf.ProtoMember(14, IsRequired = false, Name = @"product_metadata")]
				public ProductMetadata ProductMetadata { get; set; }
				
				/// <summary>
				/// Type from a sibling namespace. Its wire layout is outside this file, but the
				/// field number here must stay 15.
				/// </summary>
				[global::ProtoBuf.ProtoMember(15, IsRequired = false, Name = @"security_metadata")]
				public Metadata2.SecurityMetadata SecurityMetadata { get; set; }
				
				[global::ProtoBuf.ProtoMember(16, IsRequired = false, Name = @"option_maturity_metadata")]
				public Metadata2.OptionMaturityMetadata OptionMaturityMetadata { get; set; }
				
				/// <summary>
				/// Field 6 is declared last but is serialized in field-number order by
				/// protobuf-net, so its position in the class does not matter.
				/// </summary>
				[global::ProtoBuf.ProtoMember(6, IsRequired = false, Name = @"contract_metadata")]
				public Metadata2.ContractMetadata ContractMetadata { get; set; }
				
				/// <summary>
				/// The list is created once and exposed without a setter. Deserialization appends
				/// to it, so it is never null and is empty when no ids were sent.
				/// </summary>
				private readonly global::System.Collections.Generic.List<string> _category_ids = new global::System.Collections.Generic.List<string>();
				/// <summary>
				/// Repeated field with no IsRequired. An empty list writes nothing to the wire.
				/// </summary>
				[global::ProtoBuf.ProtoMember(12, Name = @"category_ids")]
				public global::System.Collections.Generic.List<string> CategoryIds => _category_ids;
		
		}

		/// <summary>
		/// Category node in the browsing tree. Id, name and can_filter are required. The remaining
		/// fields are optional and presence-tracked.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class SymbolCategory : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				/// <remarks>id is required.</remarks>
				[global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"id")]
				public string Id { get; set; }
				
				/// <remarks>name is required.</remarks>
				[global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = @"name")]
				public string Name { get; set; }
				
				/// <summary>
				/// Optional here, although Symbol.Description is required. An absent value reads as
				/// an empty string.
				/// </summary>
				private string __pbn__Description;
				[global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"description")]
				[global::System.ComponentModel.DefaultValue("")]
				public string Description
				{
					get => __pbn__Description ?? "";
					set => __pbn__Description = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property Description</summary>
				public bool ShouldSerializeDescription() => __pbn__Description != null;
				/// <summary>Resets the child instance for the property Description to the default value</summary>
				public void ResetDescription() => __pbn__Description = null;
				
				/// <summary>
				/// An empty string from the getter covers both an omitted parent and one sent as
				/// empty. Use ShouldSerializeParentId to tell them apart.
				/// </summary>
				private string __pbn__ParentId;
				[global::ProtoBuf.ProtoMember(4, IsRequired = false, Name = @"parent_id")]
				[global::System.ComponentModel.DefaultValue("")]
				public string ParentId
				{
					get => __pbn__ParentId ?? "";
					set => __pbn__ParentId = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property ParentId</summary>
				public bool ShouldSerializeParentId() => __pbn__ParentId != null;
				/// <summary>Resets the child instance for the property ParentId to the default value</summary>
				public void ResetParentId() => __pbn__ParentId = null;
				
				/// <remarks>can_filter is required.</remarks>
				[global::ProtoBuf.ProtoMember(5, IsRequired = true, Name = @"can_filter")]
				public bool CanFilter { get; set; }
				
				/// <summary>
				/// ZigZag-encoded signed id. Absent reads as 0, so a sent 0 needs
				/// ShouldSerializeExchangeId to be recognized.
				/// </summary>
				private int? __pbn__ExchangeId;
				[global::ProtoBuf.ProtoMember(6, IsRequired = false, Name = @"exchange_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
				public int ExchangeId
				{
					get => __pbn__ExchangeId ?? default;
					set => __pbn__ExchangeId = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property ExchangeId</summary>
				public bool ShouldSerializeExchangeId() => __pbn__ExchangeId != null;
				/// <summary>Resets the child instance for the property ExchangeId to the default value</summary>
				public void ResetExchangeId() => __pbn__ExchangeId = null;
				
				/// <summary>
				/// Optional string. Null backing means omitted on write.
				/// </summary>
				private string __pbn__ContributorId;
				[global::ProtoBuf.ProtoMember(7, IsRequired = false, Name = @"contributor_id")]
				[global::System.ComponentModel.DefaultValue("")]
				public string ContributorId
				{
					get => __pbn__ContributorId ?? "";
					set => __pbn__ContributorId = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property ContributorId</summary>
				public bool ShouldSerializeContributorId() => __pbn__ContributorId != null;
				/// <summary>Resets the child instance for the property ContributorId to the default value</summary>
				public void ResetContributorId() => __pbn__ContributorId = null;
				
				/// <summary>
				/// Field 9 is declared before field 8 (deleted). Order in the class has no effect
				/// on the wire.
				/// </summary>
				private uint? __pbn__InstrumentBusinessTypeId;
				[global::ProtoBuf.ProtoMember(9, IsRequired = false, Name = @"instrument_business_type_id")]
				public uint InstrumentBusinessTypeId
				{
					get => __pbn__InstrumentBusinessTypeId ?? default;
					set => __pbn__InstrumentBusinessTypeId = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property InstrumentBusinessTypeId</summary>
				public bool ShouldSerializeInstrumentBusinessTypeId() => __pbn__InstrumentBusinessTypeId != null;
				/// <summary>Resets the child instance for the property InstrumentBusinessTypeId to the default value</summary>
				public void ResetInstrumentBusinessTypeId() => __pbn__InstrumentBusinessTypeId = null;
				
				/// <summary>
				/// Absent reads as false, so the category is treated as not deleted.
				/// </summary>
				private bool? __pbn__Deleted;
				[global::ProtoBuf.ProtoMember(8, IsRequired = false, Name = @"deleted")]
				public bool Deleted
				{
					get => __pbn__Deleted ?? default;
					set => __pbn__Deleted = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property Deleted</summary>
				public bool ShouldSerializeDeleted() => __pbn__Deleted != null;
				/// <summary>Resets the child instance for the property Deleted to the default value</summary>
				public void ResetDeleted() => __pbn__Deleted = null;
		
		}

		/// <summary>
		/// Request for categories. Both fields are optional, and each one is sent only when it has
		/// been assigned.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class SymbolCategoryListRequest : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				/// <summary>
				/// Left unset, nothing is written for field 1. Setting it to an empty string writes
				/// an explicit empty value, which the service may treat differently from an omitted
				/// field.
				/// </summary>
				private string __pbn__CategoryId;
				[global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"category_id")]
				[global::System.ComponentModel.DefaultValue("")]
				public string CategoryId
				{
					get => __pbn__CategoryId ?? "";
					set => __pbn__CategoryId = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property CategoryId</summary>
				public bool ShouldSerializeCategoryId() => __pbn__CategoryId != null;
				/// <summary>Resets the child instance for the property CategoryId to the default value</summary>
				public void ResetCategoryId() => __pbn__CategoryId = null;
				
				/// <summary>
				/// Depth 0 is sent only when assigned explicitly. Otherwise the field is omitted
				/// and the service applies its own default.
				/// </summary>
				private uint? __pbn__Depth;
				[global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"depth")]
				public uint Depth
				{
					get => __pbn__Depth ?? default;
					set => __pbn__Depth = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property Depth</summary>
				public bool ShouldSerializeDepth() => __pbn__Depth != null;
				/// <summary>Resets the child instance for the property Depth to the default value</summary>
				public void ResetDepth() => __pbn__Depth = null;
		
		}

		/// <summary>
		/// Reply holding the category list. It is empty rather than null when the service returns
		/// none.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class SymbolCategoryListReport : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				/// <summary>
				/// Getter-only list. Replace its contents in place, because the list reference
				/// cannot be swapped.
				/// </summary>
				private readonly global::System.Collections.Generic.List<SymbolCategory> _symbol_categories = new global::System.Collections.Generic.List<SymbolCategory>();
				[global::ProtoBuf.ProtoMember(1, Name = @"symbol_categories")]
				public global::System.Collections.Generic.List<SymbolCategory> SymbolCategories => _symbol_categories;
		
		}

		/// <summary>
		/// Single-category request. The id is optional at the wire level even though a lookup
		/// usually needs one.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class SymbolCategoryRequest : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				private string __pbn__CategoryId;
				[global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"category_id")]
				[global::System.ComponentModel.DefaultValue("")]
				public string CategoryId
				{
					get => __pbn__CategoryId ?? "";
					set => __pbn__CategoryId = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property CategoryId</summary>
				public bool ShouldSerializeCategoryId() => __pbn__CategoryId != null;
				/// <summary>Resets the child instance for the property CategoryId to the default value</summary>
				public void ResetCategoryId() => __pbn__CategoryId = null;
		
		}

		/// <summary>
		/// Reply for one category. SymbolCategory is null when the field is absent.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class SymbolCategoryReport : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				[global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"symbol_category")]
				public SymbolCategory SymbolCategory { get; set; }
		
		}

		/// <summary>
		/// Requests categories filtered by a client instrument type code. The mapping of codes is
		/// not defined here.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class SymbolCategoryListByInstrumentTypeRequest : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				/// <summary>
				/// Unsigned, so negative codes cannot be represented. Absent reads as 0.
				/// </summary>
				private uint? __pbn__InstrumentClientType;
				[global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"instrument_client_type")]
				public uint InstrumentClientType
				{
					get => __pbn__InstrumentClientType ?? default;
					set => __pbn__InstrumentClientType = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property InstrumentClientType</summary>
				public bool ShouldSerializeInstrumentClientType() => __pbn__InstrumentClientType != null;
				/// <summary>Resets the child instance for the property InstrumentClientType to the default value</summary>
				public void ResetInstrumentClientType() => __pbn__InstrumentClientType = null;
		
		}

		/// <summary>
		/// Same shape as SymbolCategoryListReport and reuses field 1 for the list.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class SymbolCategoryListByInstrumentTypeReport : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				private readonly global::System.Collections.Generic.List<SymbolCategory> _symbol_categories = new global::System.Collections.Generic.List<SymbolCategory>();
				[global::ProtoBuf.ProtoMember(1, Name = @"symbol_categories")]
				public global::System.Collections.Generic.List<SymbolCategory> SymbolCategories => _symbol_categories;
		
		}

		/// <summary>
		/// Symbol listing request. The category filter, depth and parent are all optional.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class SymbolListRequest : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				/// <summary>
				/// An empty list puts nothing on the wire, so "no category filter" and "filter not
				/// sent" look the same to the service.
				/// </summary>
				private readonly global::System.Collections.Generic.List<string> _category_ids = new global::System.Collections.Generic.List<string>();
				[global::ProtoBuf.ProtoMember(1, Name = @"category_ids")]
				public global::System.Collections.Generic.List<string> CategoryIds => _category_ids;

				/// <summary>
				/// Presence-tracked like SymbolCategoryListRequest.Depth. Explicitly setting 0
				/// sends 0.
				/// </summary>
				private uint? __pbn__Depth;
				[global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"depth")]
				public uint Depth
				{
					get => __pbn__Depth ?? default;
					set => __pbn__Depth = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property Depth</summary>
				public bool ShouldSerializeDepth() => __pbn__Depth != null;
				/// <summary>Resets the child instance for the property Depth to the default value</summary>
				public void ResetDepth() => __pbn__Depth = null;
				
				/// <summary>
				/// An unset value is omitted from the request. An explicit empty string is still
				/// written.
				/// </summary>
				private string __pbn__ParentSymbolId;
				[global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"parent_symbol_id")]
				[global::System.ComponentModel.DefaultValue("")]
				public string ParentSymbolId
				{
					get => __pbn__ParentSymbolId ?? "";
					set => __pbn__ParentSymbolId = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property ParentSymbolId</summary>
				public bool ShouldSerializeParentSymbolId() => __pbn__ParentSymbolId != null;
				/// <summary>Resets the child instance for the property ParentSymbolId to the default value</summary>
				public void ResetParentSymbolId() => __pbn__ParentSymbolId = null;
		
		}

		/// <summary>
		/// Reply with the matching symbols. It is empty rather than null when there are no results.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class SymbolListReport : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				/// <summary>
				/// Deserialization appends into this list, so reusing an instance across reads
				/// accumulates symbols from each read.
				/// </summary>
				private readonly global::System.Collections.Generic.List<Symbol> _symbols = new global::System.Collections.Generic.List<Symbol>();
				[global::ProtoBuf.ProtoMember(1, Name = @"symbols")]
				public global::System.Collections.Generic.List<Symbol> Symbols => _symbols;
		
		}

		/// <summary>
		/// Single-symbol lookup. SymbolId is required and has no null guard, so serializing with it
		/// unset fails the required-field rule.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class SymbolRequest : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				/// <remarks>symbol_id is required.</remarks>
				[global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"symbol_id")]
				public string SymbolId { get; set; }
				
				/// <summary>
				/// When omitted, the flag reads as false, but nothing is sent, so the service
				/// default applies rather than an explicit false.
				/// </summary>
				private bool? __pbn__IncludeDeleted;
				[global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"include_deleted")]
				public bool IncludeDeleted
				{
					get => __pbn__IncludeDeleted ?? default;
					set => __pbn__IncludeDeleted = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property IncludeDeleted</summary>
				public bool ShouldSerializeIncludeDeleted() => __pbn__IncludeDeleted != null;
				/// <summary>Resets the child instance for the property IncludeDeleted to the default value</summary>
				public void ResetIncludeDeleted() => __pbn__IncludeDeleted = null;
		
		}

		/// <summary>
		/// Reply for one symbol. Symbol is null when the field is absent.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class SymbolReport : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				[global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"symbol")]
				public Symbol Symbol { get; set; }
		
		}

		/// <summary>
		/// Only product_id is declared. Any other fields the service sends are kept in the
		/// extension data.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class ProductMetadata : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				private string __pbn__ProductId;
				[global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"product_id")]
				[global::System.ComponentModel.DefaultValue("")]
				public string ProductId
				{
					get => __pbn__ProductId ?? "";
					set => __pbn__ProductId = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property ProductId</summary>
				public bool ShouldSerializeProductId() => __pbn__ProductId != null;
				/// <summary>Resets the child instance for the property ProductId to the default value</summary>
				public void ResetProductId() => __pbn__ProductId = null;
		
		}

		/// <summary>
		/// Product search. The term and category filter are optional, and either one may be left
		/// out.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class ProductSearchRequest : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				/// <summary>
				/// Null means no term is sent. An empty string sends an explicit empty term.
				/// </summary>
				private string __pbn__SearchTerm;
				[global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"search_term")]
				[global::System.ComponentModel.DefaultValue("")]
				public string SearchTerm
				{
					get => __pbn__SearchTerm ?? "";
					set => __pbn__SearchTerm = value;
				}
				/// <summary>Gets a value indicating whether the child instance was populated for the property SearchTerm</summary>
				public bool ShouldSerializeSearchTerm() => __pbn__SearchTerm != null;
				/// <summary>Resets the child instance for the property SearchTerm to the default value</summary>
				public void ResetSearchTerm() => __pbn__SearchTerm = null;
				
				/// <summary>
				/// Repeated filter. Add ids to the existing list, because there is no setter.
				/// </summary>
				private readonly global::System.Collections.Generic.List<string> _category_ids = new global::System.Collections.Generic.List<string>();
				[global::ProtoBuf.ProtoMember(2, Name = @"category_ids")]
				public global::System.Collections.Generic.List<string> CategoryIds => _category_ids;
		
		}

		/// <summary>
		/// Search results reuse the Symbol contract, so every returned item carries Symbol's
		/// required id, name and description.
		/// </summary>
		[global::ProtoBuf.ProtoContract()]
		public class ProductSearchReport : global::ProtoBuf.IExtensible
		{
				private global::ProtoBuf.IExtension __pbn__extensionData;
				global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
					=> global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

				private readonly global::System.Collections.Generic.List<Symbol> _symbols = new global::System.Collections.Generic.List<Symbol>();
				[global::ProtoBuf.ProtoMember(1, Name = @"symbols")]
				public global::System.Collections.Generic.List<Symbol> Symbols => _symbols;
		
		}

}

#pragma warning restore CS1591, CS0612, CS3021
