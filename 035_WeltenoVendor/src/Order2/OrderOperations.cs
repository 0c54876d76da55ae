/*
 * Defines the protobuf-net message contracts for order operations: activating and suspending
 * orders, grouping orders into compound trees, liquidating or flattening positions, querying order
 * entitlements and describing cross-order allocations. Each class only holds data, and
 * protobuf-net reads and writes it by the field numbers in its ProtoMember attributes. Those
 * numbers, not property names or declaration order, define the wire format. Optional scalars live
 * in nullable backing fields whose getters return a default, and the paired ShouldSerialize and
 * Reset methods let protobuf-net and callers tell an unset field from one set to that default.
 * Every class implements IExtensible, so fields this contract does not declare are kept on read
 * and written back out.
 */
using global::System;
using global::ProtoBuf;
using global::System.Collections.Generic;

namespace Order2
{
    /// <summary>
    /// Message naming an existing order by OrderId and AccountId, together with two client order
    /// ids, OrigClOrderId and ClOrderId. The first four fields are required, so protobuf-net writes
    /// them even when AccountId is 0.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ActivateOrder : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Holds fields read from the wire that this contract does not declare. GetExtensionObject
        /// creates it only when createIfMissing is true, so it stays null for messages that carried
        /// no unknown fields.
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;
        /// <summary>
        /// Implemented explicitly, so the method is reachable only through an IExtensible reference
        /// and not as a public member of the message.
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"order_id")]
        public string OrderId { get; set; }

        /// <summary>
        /// ZigZag maps signed values to unsigned varints as 0→0, -1→1, 1→2, -2→3. A negative
        /// account id therefore takes one or a few bytes, instead of the ten bytes a plain negative
        /// varint needs.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId { get; set; }

        [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name=@"orig_cl_order_id")]
        public string OrigClOrderId { get; set; }

        [global::ProtoBuf.ProtoMember(4, IsRequired = true, Name=@"cl_order_id")]
        public string ClOrderId { get; set; }

        /// <summary>
        /// Null means the field was never set. The getter hides this by returning 0, so callers
        /// that must know whether a time was sent should call ShouldSerializeWhenUtcTime.
        /// </summary>
        private long? __pbn__WhenUtcTime;
        [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name=@"when_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        [global::System.Obsolete]
        public long WhenUtcTime
        {
            get => __pbn__WhenUtcTime ?? default(long);
            set => __pbn__WhenUtcTime = value;
        }
        /// <summary>
        /// protobuf-net finds this method by the name ShouldSerialize plus the property name, and
        /// writes field 5 only when it returns true. Setting the property to 0 still sends a 0,
        /// while calling ResetWhenUtcTime stops the field being sent.
        /// </summary>
        public bool ShouldSerializeWhenUtcTime() => __pbn__WhenUtcTime != null;
        public void ResetWhenUtcTime() => __pbn__WhenUtcTime = null;

        private DateTime? __pbn__WhenUtcTimestamp;
        /// <summary>
        /// WellKnown encodes the DateTime as a google.protobuf.Timestamp (seconds and nanos since
        /// the Unix epoch) rather than protobuf-net's own DateTime layout. A null value is not
        /// written.
        /// </summary>
        [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name=@"when_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public DateTime? WhenUtcTimestamp
        {
            get => __pbn__WhenUtcTimestamp;
            set => __pbn__WhenUtcTimestamp = value;
        }

        /// <summary>
        /// Getter-only and initialised at construction, so the list is never null. protobuf-net
        /// appends decoded items to this instance, and an empty list writes nothing.
        /// </summary>
        [global::ProtoBuf.ProtoMember(7, Name=@"extra_attributes")]
        public List<Shared1.NamedValue> ExtraAttributes { get; } = new List<Shared1.NamedValue>();

        private string __pbn__ExecutionSourceCode;
        [global::ProtoBuf.ProtoMember(8, IsRequired = false, Name=@"execution_source_code")]
        [global::System.ComponentModel.DefaultValue("")]
        public string ExecutionSourceCode
        {
            // The getter returns "" when unset, in line with DefaultValue(""), so reading never
            // yields null even though the backing field can be null. Assigning null through the
            // setter puts the field back in the unset state.
            get => __pbn__ExecutionSourceCode ?? "";
            set => __pbn__ExecutionSourceCode = value;
        }
        public bool ShouldSerializeExecutionSourceCode() => __pbn__ExecutionSourceCode != null;
        public void ResetExecutionSourceCode() => __pbn__ExecutionSourceCode = null;

        private bool? __pbn__IsCareAutoActivation;
        [global::ProtoBuf.ProtoMember(9, IsRequired = false, Name=@"is_care_auto_activation")]
        public bool IsCareAutoActivation
        {
            // Unset reads as false, the same as an explicit false; only
            // ShouldSerializeIsCareAutoActivation separates the two.
            get => __pbn__IsCareAutoActivation ?? default(bool);
            set => __pbn__IsCareAutoActivation = value;
        }
        public bool ShouldSerializeIsCareAutoActivation() => __pbn__IsCareAutoActivation != null;
        public void ResetIsCareAutoActivation() => __pbn__IsCareAutoActivation = null;

    }

    /// <summary>
    /// Wraps one required CompoundOrder together with an optional partial-fills flag.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class NewCompoundOrder : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"compound_order")]
        public Order2.CompoundOrder CompoundOrder { get; set; }

        private bool? __pbn__PartialFillsHandling;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"partial_fills_handling")]
        [global::System.ComponentModel.DefaultValue(true)]
        public bool PartialFillsHandling
        {
            // Unlike the other optional flags here, an unset value reads as true, matching
            // DefaultValue(true). Assigning false is the only way to read false, and it is then
            // written because the backing field is non-null.
            get => __pbn__PartialFillsHandling ?? true;
            set => __pbn__PartialFillsHandling = value;
        }
        public bool ShouldSerializePartialFillsHandling() => __pbn__PartialFillsHandling != null;
        public void ResetPartialFillsHandling() => __pbn__PartialFillsHandling = null;

    }

    /// <summary>
    /// Groups orders into a tree. Each entry in CompoundOrderEntries may hold a plain Order, a
    /// nested CompoundOrder or a UseOrder, so one group can contain others to any depth.
    /// ClCompoundId and type are required, while the tick offsets and IsBracket are sent only when
    /// set.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class CompoundOrder : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// No field in this class is typed as this enum. It names the numbers 1 to 3, and a caller
        /// must convert one explicitly for the uint type field, e.g. (uint)Type.TypeOco gives 2.
        /// Because the values start at 1, 0 is not a named member.
        /// </summary>
        [global::ProtoBuf.ProtoContract()]
        public enum Type
        {
            
            [global::ProtoBuf.ProtoEnum(Name=@"TYPE_OPO")]
            TypeOpo = 1,
            
            [global::ProtoBuf.ProtoEnum(Name=@"TYPE_OCO")]
            TypeOco = 2,
            
            [global::ProtoBuf.ProtoEnum(Name=@"TYPE_INDEPENDENT")]
            TypeIndependent = 3,
        }
        
        /// <summary>
        /// No Name is given, so protobuf-net uses the member name type as the field name. The value
        /// is a bare uint that is not checked against the Type enum, so any number, including 0,
        /// round-trips unchanged.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = true)]
        public uint type { get; set; }

        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"cl_compound_id")]
        public string ClCompoundId { get; set; }

        /// <summary>
        /// Each entry is written as a length-delimited sub-message in list order, and reading
        /// restores that order.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, Name=@"compound_order_entries")]
        public List<Order2.CompoundOrderEntry> CompoundOrderEntries { get; } = new List<Order2.CompoundOrderEntry>();

        private int? __pbn__ProfitTickOffset;
        /// <summary>
        /// Tick offsets are signed and ZigZag-encoded, so -3 is written as 5 and +3 as 6. Unset
        /// reads as 0, the same as an explicit 0 offset, unless ShouldSerializeProfitTickOffset is
        /// checked.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"profit_tick_offset", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int ProfitTickOffset
        {
            get => __pbn__ProfitTickOffset ?? default(int);
            set => __pbn__ProfitTickOffset = value;
        }
        public bool ShouldSerializeProfitTickOffset() => __pbn__ProfitTickOffset != null;
        public void ResetProfitTickOffset() => __pbn__ProfitTickOffset = null;

        private int? __pbn__LossTickOffset;
        [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name=@"loss_tick_offset", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int LossTickOffset
        {
            get => __pbn__LossTickOffset ?? default(int);
            set => __pbn__LossTickOffset = value;
        }
        public bool ShouldSerializeLossTickOffset() => __pbn__LossTickOffset != null;
        public void ResetLossTickOffset() => __pbn__LossTickOffset = null;

        private int? __pbn__StopLimitTickOffset;
        [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name=@"stop_limit_tick_offset", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int StopLimitTickOffset
        {
            get => __pbn__StopLimitTickOffset ?? default(int);
            set => __pbn__StopLimitTickOffset = value;
        }
        public bool ShouldSerializeStopLimitTickOffset() => __pbn__StopLimitTickOffset != null;
        public void ResetStopLimitTickOffset() => __pbn__StopLimitTickOffset = null;

        private bool? __pbn__IsBracket;
        [global::ProtoBuf.ProtoMember(7, IsRequired = false, Name=@"is_bracket")]
        public bool IsBracket
        {
            // Unset reads as false; ShouldSerializeIsBracket tells whether false was actually
            // sent.
            get => __pbn__IsBracket ?? default(bool);
            set => __pbn__IsBracket = value;
        }
        public bool ShouldSerializeIsBracket() => __pbn__IsBracket != null;
        public void ResetIsBracket() => __pbn__IsBracket = null;

    }

    /// <summary>
    /// Refers to an order by its required OrderId and AccountId and carries no order details of its
    /// own.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class UseOrder : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"order_id")]
        public string OrderId { get; set; }

        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId { get; set; }

    }

    /// <summary>
    /// All three members are optional sub-messages, and nothing here stops a caller from setting
    /// more than one of them, or none. A consumer has to decide which one it reads, and a null
    /// member is not written.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class CompoundOrderEntry : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name=@"order")]
        public Order2.Order Order { get; set; }

        /// <summary>
        /// Holding a CompoundOrder here is what lets compound orders nest inside one another.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"compound_order")]
        public Order2.CompoundOrder CompoundOrder { get; set; }

        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"use_order")]
        public Order2.UseOrder UseOrder { get; set; }

    }

    /// <summary>
    /// Carries the same four required identifying fields as ActivateOrder, plus a when-time and an
    /// activation time. Each time comes in both an obsolete integer form and a Timestamp form.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class SuspendOrder : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"order_id")]
        public string OrderId { get; set; }

        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId { get; set; }

        [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name=@"orig_cl_order_id")]
        public string OrigClOrderId { get; set; }

        [global::ProtoBuf.ProtoMember(4, IsRequired = true, Name=@"cl_order_id")]
        public string ClOrderId { get; set; }

        private long? __pbn__WhenUtcTime;
        [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name=@"when_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        [global::System.Obsolete]
        public long WhenUtcTime
        {
            get => __pbn__WhenUtcTime ?? default(long);
            set => __pbn__WhenUtcTime = value;
        }
        public bool ShouldSerializeWhenUtcTime() => __pbn__WhenUtcTime != null;
        public void ResetWhenUtcTime() => __pbn__WhenUtcTime = null;

        private DateTime? __pbn__WhenUtcTimestamp;
        /// <summary>
        /// Field number 7 follows ActivationUtcTime's 6 even though this property is declared
        /// first. The wire uses the numbers, so reordering the properties is harmless, but changing
        /// a number breaks compatibility with messages already encoded.
        /// </summary>
        [global::ProtoBuf.ProtoMember(7, IsRequired = false, Name=@"when_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public DateTime? WhenUtcTimestamp
        {
            get => __pbn__WhenUtcTimestamp;
            set => __pbn__WhenUtcTimestamp = value;
        }

        private long? __pbn__ActivationUtcTime;
        /// <summary>
        /// Obsolete and ZigZag-encoded like WhenUtcTime; unset reads as 0.
        /// </summary>
        [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name=@"activation_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        [global::System.Obsolete]
        public long ActivationUtcTime
        {
            get => __pbn__ActivationUtcTime ?? default(long);
            set => __pbn__ActivationUtcTime = value;
        }
        public bool ShouldSerializeActivationUtcTime() => __pbn__ActivationUtcTime != null;
        public void ResetActivationUtcTime() => __pbn__ActivationUtcTime = null;

        private DateTime? __pbn__ActivationUtcTimestamp;
        /// <summary>
        /// Timestamp form of the activation time on field 8; null means it is not sent.
        /// </summary>
        [global::ProtoBuf.ProtoMember(8, IsRequired = false, Name=@"activation_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public DateTime? ActivationUtcTimestamp
        {
            get => __pbn__ActivationUtcTimestamp;
            set => __pbn__ActivationUtcTimestamp = value;
        }

        /// <summary>
        /// Never null for the same reason as in ActivateOrder; an empty list writes nothing.
        /// </summary>
        [global::ProtoBuf.ProtoMember(9, Name=@"extra_attributes")]
        public List<Shared1.NamedValue> ExtraAttributes { get; } = new List<Shared1.NamedValue>();

    }

    /// <summary>
    /// Filter entry used in LiquidateAll's list. AccountId is required and always written, while
    /// ContractId, IsShort and CurrentDayOnly are written only when set.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class AccountPositionFilter : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId { get; set; }

        private uint? __pbn__ContractId;
        /// <summary>
        /// ContractId is an unsigned plain varint with no ZigZag. Unset reads as 0, so a filter
        /// that omits it and one that sends 0 differ only in ShouldSerializeContractId.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"contract_id")]
        public uint ContractId
        {
            get => __pbn__ContractId ?? default(uint);
            set => __pbn__ContractId = value;
        }
        public bool ShouldSerializeContractId() => __pbn__ContractId != null;
        public void ResetContractId() => __pbn__ContractId = null;

        private bool? __pbn__IsShort;
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"is_short")]
        public bool IsShort
        {
            // Unset reads as false, the same as an explicit false.
            get => __pbn__IsShort ?? default(bool);
            set => __pbn__IsShort = value;
        }
        public bool ShouldSerializeIsShort() => __pbn__IsShort != null;
        public void ResetIsShort() => __pbn__IsShort = null;

        private bool? __pbn__CurrentDayOnly;
        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"current_day_only")]
        public bool CurrentDayOnly
        {
            get => __pbn__CurrentDayOnly ?? default(bool);
            set => __pbn__CurrentDayOnly = value;
        }
        public bool ShouldSerializeCurrentDayOnly() => __pbn__CurrentDayOnly != null;
        public void ResetCurrentDayOnly() => __pbn__CurrentDayOnly = null;

    }

    /// <summary>
    /// Carries a list of position filters, a required timestamp, and an optional source code and
    /// speculation type.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class LiquidateAll : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1, Name=@"account_position_filters")]
        public List<Order2.AccountPositionFilter> AccountPositionFilters { get; } = new List<Order2.AccountPositionFilter>();

        private DateTime? __pbn__WhenUtcTimestamp;
        /// <summary>
        /// Marked required, unlike the optional timestamps in ActivateOrder and SuspendOrder. There
        /// is no ShouldSerialize or Reset pair, so null is the only unset state.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"when_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public DateTime? WhenUtcTimestamp
        {
            get => __pbn__WhenUtcTimestamp;
            set => __pbn__WhenUtcTimestamp = value;
        }

        private string __pbn__ExecutionSourceCode;
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"execution_source_code")]
        [global::System.ComponentModel.DefaultValue("")]
        public string ExecutionSourceCode
        {
            // Reads as "" when unset, like the same field on ActivateOrder.
            get => __pbn__ExecutionSourceCode ?? "";
            set => __pbn__ExecutionSourceCode = value;
        }
        public bool ShouldSerializeExecutionSourceCode() => __pbn__ExecutionSourceCode != null;
        public void ResetExecutionSourceCode() => __pbn__ExecutionSourceCode = null;

        private uint? __pbn__SpeculationType;
        /// <summary>
        /// A bare uint with no enum in this file. Unset reads as 0, so check
        /// ShouldSerializeSpeculationType before treating 0 as a chosen value.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"speculation_type")]
        public uint SpeculationType
        {
            get => __pbn__SpeculationType ?? default(uint);
            set => __pbn__SpeculationType = value;
        }
        public bool ShouldSerializeSpeculationType() => __pbn__SpeculationType != null;
        public void ResetSpeculationType() => __pbn__SpeculationType = null;

    }

    /// <summary>
    /// Same shape as LiquidateAll, except that it lists account ids directly instead of position
    /// filters.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class GoFlat : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        /// <summary>
        /// Unlike the list properties elsewhere, this array has a setter and no initialiser, so it
        /// is null until assigned or read from the wire. Each id is ZigZag-encoded.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name=@"account_ids", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int[] AccountIds { get; set; }

        private DateTime? __pbn__WhenUtcTimestamp;
        /// <summary>
        /// Required, as in LiquidateAll, and encoded as a Timestamp.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"when_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public DateTime? WhenUtcTimestamp
        {
            get => __pbn__WhenUtcTimestamp;
            set => __pbn__WhenUtcTimestamp = value;
        }

        private string __pbn__ExecutionSourceCode;
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"execution_source_code")]
        [global::System.ComponentModel.DefaultValue("")]
        public string ExecutionSourceCode
        {
            get => __pbn__ExecutionSourceCode ?? "";
            set => __pbn__ExecutionSourceCode = value;
        }
        public bool ShouldSerializeExecutionSourceCode() => __pbn__ExecutionSourceCode != null;
        public void ResetExecutionSourceCode() => __pbn__ExecutionSourceCode = null;

        private uint? __pbn__SpeculationType;
        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"speculation_type")]
        public uint SpeculationType
        {
            get => __pbn__SpeculationType ?? default(uint);
            set => __pbn__SpeculationType = value;
        }
        public bool ShouldSerializeSpeculationType() => __pbn__SpeculationType != null;
        public void ResetSpeculationType() => __pbn__SpeculationType = null;

    }

    /// <summary>
    /// Status message with only optional fields: a request id, an account, a status code, details
    /// text and two remaining quantities.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class GoFlatStatus : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Completed is 0, which is also what status_code returns when unset. A message missing the
        /// field therefore reads as completed unless ShouldSerializestatus_code is checked.
        /// </summary>
        [global::ProtoBuf.ProtoContract()]
        public enum StatusCode
        {
            
            [global::ProtoBuf.ProtoEnum(Name=@"STATUS_CODE_COMPLETED")]
            StatusCodeCompleted = 0,
            
            [global::ProtoBuf.ProtoEnum(Name=@"STATUS_CODE_TIMED_OUT")]
            StatusCodeTimedOut = 1,
            
            [global::ProtoBuf.ProtoEnum(Name=@"STATUS_CODE_FAILED")]
            StatusCodeFailed = 2,
        }
        
        private uint? __pbn__RequestId;
        [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name=@"request_id")]
        public uint RequestId
        {
            get => __pbn__RequestId ?? default(uint);
            set => __pbn__RequestId = value;
        }
        public bool ShouldSerializeRequestId() => __pbn__RequestId != null;
        public void ResetRequestId() => __pbn__RequestId = null;

        private int? __pbn__AccountId;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId
        {
            get => __pbn__AccountId ?? default(int);
            set => __pbn__AccountId = value;
        }
        public bool ShouldSerializeAccountId() => __pbn__AccountId != null;
        public void ResetAccountId() => __pbn__AccountId = null;

        private uint? __pbn__status_code;
        /// <summary>
        /// Named in snake_case with no Name, so the wire field name is status_code. protobuf-net
        /// finds ShouldSerializestatus_code and Resetstatus_code by exact name, so renaming the
        /// property means renaming both methods as well.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, IsRequired = false)]
        public uint status_code
        {
            get => __pbn__status_code ?? default(uint);
            set => __pbn__status_code = value;
        }
        public bool ShouldSerializestatus_code() => __pbn__status_code != null;
        public void Resetstatus_code() => __pbn__status_code = null;

        /// <summary>
        /// Sub-message; null means it is not sent.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"details")]
        public Shared1.Text Details { get; set; }

        /// <summary>
        /// Quantities are decimal sub-messages rather than doubles; a null value is not written.
        /// </summary>
        [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name=@"remaining_orders_qty")]
        public Quarevia.Decimal RemainingOrdersQty { get; set; }

        [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name=@"remaining_positions_qty")]
        public Quarevia.Decimal RemainingPositionsQty { get; set; }

    }

    /// <summary>
    /// Request pairing a required contract id with a required account id. ContractId is a plain
    /// varint, while AccountId uses ZigZag, the same split as in AccountPositionFilter.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class OrderEntitlementRequest : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"contract_id")]
        public uint ContractId { get; set; }

        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId { get; set; }

    }

    /// <summary>
    /// Holds a list of OrderEntitlement entries. The list is never null, and a report with no
    /// entries writes no bytes for it.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class OrderEntitlementReport : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1, Name=@"order_entitlements")]
        public List<Order2.OrderEntitlement> OrderEntitlements { get; } = new List<Order2.OrderEntitlement>();

    }

    /// <summary>
    /// The first four fields are required and are written even when they are 0 or false.
    /// AlgoStrategyRequired is optional, and AlgoStrategies is a repeated string list.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class OrderEntitlement : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"order_type")]
        public uint OrderType { get; set; }

        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name=@"is_synthetic")]
        public bool IsSynthetic { get; set; }

        [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name=@"duration")]
        public uint Duration { get; set; }

        [global::ProtoBuf.ProtoMember(4, IsRequired = true, Name=@"exec_instruction")]
        public uint ExecInstruction { get; set; }

        private bool? __pbn__AlgoStrategyRequired;
        [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name=@"algo_strategy_required")]
        public bool AlgoStrategyRequired
        {
            // Unset reads as false, the same as an explicit false.
            get => __pbn__AlgoStrategyRequired ?? default(bool);
            set => __pbn__AlgoStrategyRequired = value;
        }
        public bool ShouldSerializeAlgoStrategyRequired() => __pbn__AlgoStrategyRequired != null;
        public void ResetAlgoStrategyRequired() => __pbn__AlgoStrategyRequired = null;

        /// <summary>
        /// Each string is written as its own field-6 entry, and order is kept on read.
        /// </summary>
        [global::ProtoBuf.ProtoMember(6, Name=@"algo_strategies")]
        public List<string> AlgoStrategies { get; } = new List<string>();

    }

    /// <summary>
    /// Combines per-side allocations, per-leg allocations, an optional price and an optional
    /// transaction id.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class CrossOrderParameters : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1, Name=@"side_allocations")]
        public List<Order2.SideAllocation> SideAllocations { get; } = new List<Order2.SideAllocation>();

        private double? __pbn__Price;
        /// <summary>
        /// A double is written as a fixed 8-byte value. Unset reads as 0.0, so a price of 0 and a
        /// missing price can be told apart only by ShouldSerializePrice.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"price")]
        public double Price
        {
            get => __pbn__Price ?? default(double);
            set => __pbn__Price = value;
        }
        public bool ShouldSerializePrice() => __pbn__Price != null;
        public void ResetPrice() => __pbn__Price = null;

        private string __pbn__TransactionId;
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"transaction_id")]
        [global::System.ComponentModel.DefaultValue("")]
        public string TransactionId
        {
            // Reads as "" when unset; assigning null clears it again.
            get => __pbn__TransactionId ?? "";
            set => __pbn__TransactionId = value;
        }
        public bool ShouldSerializeTransactionId() => __pbn__TransactionId != null;
        public void ResetTransactionId() => __pbn__TransactionId = null;

        /// <summary>
        /// Getter-only and initialised, so it is never null; an empty list writes nothing.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, Name=@"leg_allocations")]
        public List<Order2.LegAllocation> LegAllocations { get; } = new List<Order2.LegAllocation>();

    }

    /// <summary>
    /// Every field is optional. It holds an id, an AccountId and an ExternalAccount sub-message, a
    /// quantity, a side and extra attributes. Nothing here requires either account form, or forbids
    /// setting both.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class SideAllocation : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        private long? __pbn__SideId;
        /// <summary>
        /// SideId is a 64-bit ZigZag value, so -1 is written as 1 and takes one byte.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name=@"side_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long SideId
        {
            get => __pbn__SideId ?? default(long);
            set => __pbn__SideId = value;
        }
        public bool ShouldSerializeSideId() => __pbn__SideId != null;
        public void ResetSideId() => __pbn__SideId = null;

        private int? __pbn__AccountId;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId
        {
            // ZigZag-encoded like the other account ids; unset reads as 0.
            get => __pbn__AccountId ?? default(int);
            set => __pbn__AccountId = value;
        }
        public bool ShouldSerializeAccountId() => __pbn__AccountId != null;
        public void ResetAccountId() => __pbn__AccountId = null;

        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"external_account")]
        public Order2.ExternalAccount ExternalAccount { get; set; }

        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"qty")]
        public Quarevia.Decimal Qty { get; set; }

        private uint? __pbn__Side;
        /// <summary>
        /// Side is a bare uint with no enum here. Unset reads as 0, the same as an explicit 0,
        /// unless ShouldSerializeSide is checked.
        /// </summary>
        [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name=@"side")]
        public uint Side
        {
            get => __pbn__Side ?? default(uint);
            set => __pbn__Side = value;
        }
        public bool ShouldSerializeSide() => __pbn__Side != null;
        public void ResetSide() => __pbn__Side = null;

        [global::ProtoBuf.ProtoMember(6, Name=@"extra_attributes")]
        public List<Shared1.NamedValue> ExtraAttributes { get; } = new List<Shared1.NamedValue>();

    }

}
