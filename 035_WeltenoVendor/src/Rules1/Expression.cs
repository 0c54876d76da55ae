/*
 * Declares protobuf-net data contracts and has no logic beyond what serialization needs.
 * Expression, Operand and the leaf types nest into trees of any depth, because an Operand may hold
 * another Expression. The remaining classes are request and result messages that carry rule
 * definitions, rule events, rule tags and destination groups. Optional scalars keep a nullable or
 * null backing field, and protobuf-net calls the matching ShouldSerialize and Reset methods by
 * naming convention to tell "unset" from "set to the default". Every class implements IExtensible,
 * so fields the contract does not know survive a read and a later write.
 */
using System;
using global::System.Collections;
using global::System.Collections.Generic;
using global::System.ComponentModel;
using global::System.Data;
using global::System.Diagnostics;
using global::System.Drawing;
using global::System.IO;
using global::System.Reflection;
using global::System.Text;
using global::System.Threading;
using global::System.Web;

#pragma warning disable CS1591, CS0612, CS3021, IDE1006
namespace Rules1
{

    /// <summary>
    /// Holds either a raw operator code or a function name, never both, since the two share one
    /// union. It also holds two single operands and an ordered operand list, and each of these may
    /// itself contain an Expression.
    /// </summary>
    [global::ProtoBuf.ProtoContract]
    public class Expression : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Field 1 is typed as uint rather than Operator, so any number read from the wire is kept
        /// as is. Compare it by casting, for example (uint)Operator.OperatorLess == 10.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1)]
        public uint @operator {
          // Returns 0u whenever case 1 is not active, and 0 is also OperatorAdd. If Function is
          // set, this reads as "add", so check ShouldSerializeoperator to tell the two apart.
          get { return __pbn__expression_type.Is(1) ? ((uint)__pbn__expression_type.UInt32) : 0u; }
          // Replaces the whole union and discards any function name. For example, setting Function
          // = "f" and then operator = 3 leaves Function reading "" and operator reading 3.
          set { __pbn__expression_type = new global::ProtoBuf.DiscriminatedUnion32Object(1,value); }
        }
        /// <summary>
        /// Field 1 is written only while it is the active case, so an explicitly assigned 0 is
        /// still sent.
        /// </summary>
        public bool ShouldSerializeoperator() => __pbn__expression_type.Is(1);
        /// <summary>
        /// DiscriminatedUnion32Object.Reset clears the union only when field 1 is the active case.
        /// Calling it while Function holds a value leaves that value in place.
        /// </summary>
        public void Resetoperator() => global::ProtoBuf.DiscriminatedUnion32Object.Reset(ref __pbn__expression_type, 1);

        /// <summary>
        /// Single storage shared by fields 1 and 4. It holds a discriminator equal to the active
        /// field number, a 32-bit value slot read for case 1 and an object slot read for case 4.
        /// The default value means neither case is set.
        /// </summary>
        private global::ProtoBuf.DiscriminatedUnion32Object __pbn__expression_type;

        /// <summary>
        /// Field 4 shares the union with field 1 even though it is declared later.
        /// ShouldSerializeFunction, not DefaultValue, decides whether it is written.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, Name = @"function"), global::System.ComponentModel.DefaultValue("")]
        public string Function {
          // Returns "" when case 4 is inactive, including while operator holds a value. The cast
          // relies on case 4 being stored only by the setter below.
          get { return __pbn__expression_type.Is(4) ? ((string)__pbn__expression_type.Object) : ""; }
          // Assigning null still makes case 4 active with a null object. The getter then returns
          // null rather than "", and any operator value is discarded.
          set { __pbn__expression_type = new global::ProtoBuf.DiscriminatedUnion32Object(4,value); }
        }
        /// <summary>
        /// Field 4 is written only while it is the active case, so an empty string assigned through
        /// the setter is still sent.
        /// </summary>
        public bool ShouldSerializeFunction() => __pbn__expression_type.Is(4);
        public void ResetFunction() => global::ProtoBuf.DiscriminatedUnion32Object.Reset(ref __pbn__expression_type, 4);

        /// <summary>
        /// Plain reference property, where null means absent and protobuf-net writes nothing for
        /// it.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"left_operand")]
        public global::Rules1.Operand LeftOperand { get; set; }

        /// <summary>
        /// Independent of LeftOperand and the union, so it can be set or left null whatever
        /// operator or Function holds.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, Name = @"right_operand")]
        public global::Rules1.Operand RightOperand { get; set; }

        /// <summary>
        /// Get-only and created with the instance, so it is never null. Deserialization appends one
        /// Operand per repeated field 5 entry in wire order, and calling code mutates the list in
        /// place.
        /// </summary>
        [global::ProtoBuf.ProtoMember(5, Name = @"arguments")]
        public List<global::Rules1.Operand> Arguments { get; } = new List<global::Rules1.Operand>();

        /// <summary>
        /// Receives fields with numbers this contract does not declare during deserialization, and
        /// they are written back on serialization. The same member has the same role in every class
        /// below.
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;
        /// <summary>
        /// Explicit interface implementation, so it stays off the public surface.
        /// Extensible.GetExtensionObject creates the store only when createIfMissing is true and
        /// otherwise returns what exists, which may be null.
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Names for the numbers carried by the uint operator property. Nothing ties the property
        /// to this enum, so conversion is a cast. Members may be reordered safely, but renumbering
        /// one changes what existing messages mean.
        /// </summary>
        [global::ProtoBuf.ProtoContract()]
        public enum Operator
        {
            
            /// <summary>
            /// Arithmetic codes occupy 0 to 3. Because 0 is also what an unset or inactive operator
            /// reads as, see the getter note above.
            /// </summary>
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATOR_ADD")]
            OperatorAdd = 0,
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATOR_SUBTRACT")]
            OperatorSubtract = 1,
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATOR_MULTIPLY")]
            OperatorMultiply = 2,
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATOR_DIVIDE")]
            OperatorDivide = 3,
            /// <summary>
            /// Comparison codes begin at 10, so 4 to 9 have no member here. Casting such a number
            /// to Operator gives an unnamed value rather than an error.
            /// </summary>
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATOR_LESS")]
            OperatorLess = 10,
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATOR_LESS_EQUAL")]
            OperatorLessEqual = 11,
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATOR_EQUAL")]
            OperatorEqual = 12,
            /// <summary>
            /// Declared among the comparisons but numbered 18, after OperatorOr at 17. Only the
            /// number counts on the wire, not the position in the list.
            /// </summary>
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATOR_NOT_EQUAL")]
            OperatorNotEqual = 18,
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATOR_GREATER_EQUAL")]
            OperatorGreaterEqual = 13,
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATOR_GREATER")]
            OperatorGreater = 14,
            /// <summary>
            /// The enum does not record how many operands each code takes. That rule lives wherever
            /// expressions are built or evaluated.
            /// </summary>
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATOR_NOT")]
            OperatorNot = 15,
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATOR_AND")]
            OperatorAnd = 16,
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATOR_OR")]
            OperatorOr = 17,
        }
  
    }

    /// <summary>
    /// Five optional message fields, each a separate property. Unlike operator and Function, they
    /// do not share a union, so setting one leaves the others as they were, and every non-null one
    /// is serialized.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class Operand : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Lets an operand be a whole subexpression, which is the only link that makes expression
        /// trees nest.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"expression")]
        public global::Rules1.Expression Expression { get; set; }

        [global::ProtoBuf.ProtoMember(2, Name = @"constant")]
        public global::Rules1.Constant Constant { get; set; }

        [global::ProtoBuf.ProtoMember(3, Name = @"market_variable")]
        public global::Rules1.MarketVariable MarketVariable { get; set; }

        [global::ProtoBuf.ProtoMember(4, Name = @"account_variable")]
        public global::Rules1.AccountVariable AccountVariable { get; set; }

        [global::ProtoBuf.ProtoMember(5, Name = @"study_symbol")]
        public global::Rules1.StudySymbol StudySymbol { get; set; }

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    /// <summary>
    /// Double and string values are tracked separately, so either, both or neither can be present
    /// in one message.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class Constant : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Reads 0 when unset because GetValueOrDefault turns the null backing value into 0.0.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"double_value")]
        public double DoubleValue {
          get => __pbn__DoubleValue.GetValueOrDefault();
          set => __pbn__DoubleValue = value;
        }
        /// <summary>
        /// Presence follows the nullable backing field. For example, DoubleValue = 0 makes the
        /// backing field non-null, so 0 is written, while a new Constant writes nothing for field
        /// 1.
        /// </summary>
        public bool ShouldSerializeDoubleValue() => __pbn__DoubleValue != null;
        /// <summary>
        /// Returns the field to "absent", so it is no longer written. After this, the getter still
        /// reads 0.
        /// </summary>
        public void ResetDoubleValue() => __pbn__DoubleValue = default(global::System.Nullable<double>);
        private double? __pbn__DoubleValue;

        [global::ProtoBuf.ProtoMember(2, Name = @"string_value"), global::System.ComponentModel.DefaultValue("")]
        public string StringValue {
          // Reads "" when unset, so callers never see null from this getter.
          get => __pbn__StringValue ?? "";
          set => __pbn__StringValue = value;
        }
        /// <summary>
        /// An assigned "" is still written because only a null backing field counts as absent. Call
        /// ResetStringValue to omit it.
        /// </summary>
        public bool ShouldSerializeStringValue() => __pbn__StringValue != null;
        public void ResetStringValue() => __pbn__StringValue = null;
        private string __pbn__StringValue;

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    /// <summary>
    /// Pairs a symbol string with a raw uint type code, each with its own presence tracking.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class MarketVariable : global::ProtoBuf.IExtensible
    {
        [global::ProtoBuf.ProtoMember(1, Name = @"symbol")]
        [global::System.ComponentModel.DefaultValue("")]
        public string Symbol
        {
          get => __pbn__Symbol ?? "";
          set => __pbn__Symbol = value;
        }
        public bool ShouldSerializeSymbol() => __pbn__Symbol != null;
        public void ResetSymbol() => __pbn__Symbol = null;
        private string __pbn__Symbol;

        /// <summary>
        /// Raw uint, so codes outside the Type enum are kept. The enum starts at 1, so an unset
        /// value reads 0 and matches no member.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2)]
        public uint type
        {
          get => __pbn__type.GetValueOrDefault();
          set => __pbn__type = value;
        }
        public bool ShouldSerializetype() => __pbn__type != null;
        public void Resettype() => __pbn__type = default(global::System.Nullable<uint>);
        private uint? __pbn__type;

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Names for the uint type property. No member is 0, so 0 can only mean unset or an unnamed
        /// code.
        /// </summary>
        [global::ProtoBuf.ProtoContract()]
        public enum Type
        {

            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_LAST_TRADE_NET_CHANGE")]
            TypeLastTradeNetChange = 1,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_LAST_TRADE_NET_CHANGE_PC")]
            TypeLastTradeNetChangePc = 2,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_LAST_TRADE_PRICE")]
            TypeLastTradePrice = 3,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_LAST_TRADE_VOLUME")]
            TypeLastTradeVolume = 4,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_CONTRACT_TOTAL_VOLUME")]
            TypeContractTotalVolume = 5,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_BID_ASK_SPREAD")]
            TypeBidAskSpread = 6,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_TODAYS_HIGH")]
            TypeTodaysHigh = 7,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_TODAYS_LOW")]
            TypeTodaysLow = 8,
        }

    }

    /// <summary>
    /// Carries only a raw uint type code with presence tracking.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class AccountVariable : global::ProtoBuf.IExtensible
    {
        [global::ProtoBuf.ProtoMember(1)]
        public uint type
        {
          // Reads 0 when unset, which equals TypeUnspecified. Use ShouldSerializetype to tell
          // "never set" from "explicitly unspecified".
          get => __pbn__type.GetValueOrDefault();
          set => __pbn__type = value;
        }
        public bool ShouldSerializetype() => __pbn__type != null;
        public void Resettype() => __pbn__type = default(global::System.Nullable<uint>);
        private uint? __pbn__type;

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Declaration order does not follow the numbers. Look values up by name rather than by
        /// position, because 26 and 12 sit in the middle of the list and 23 to 25 are split across
        /// it.
        /// </summary>
        [global::ProtoBuf.ProtoContract()]
        public enum Type
        {
            
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_UNSPECIFIED")]
            TypeUnspecified = 0,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_TOTAL_MARGIN")]
            TypeTotalMargin = 1,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_POSITION_MARGIN")]
            TypePositionMargin = 2,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_PURCHASING_POWER")]
            TypePurchasingPower = 3,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_OTE")]
            TypeOte = 4,
            /// <summary>
            /// Numbered 26, the highest value, although it is declared fifth.
            /// </summary>
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_OTE_UPL")]
            TypeOteUpl = 26,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_OPEN_TRADE_LOSS_UNREALIZED_LOSS")]
            TypeOpenTradeLossUnrealizedLoss = 5,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_MVO")]
            TypeMvo = 6,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_NLV")]
            TypeNlv = 7,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_MVF")]
            TypeMvf = 8,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_MARGIN_CREDIT")]
            TypeMarginCredit = 9,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_MARGIN_EXCESS")]
            TypeMarginExcess = 10,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_CASH_EXCESS")]
            TypeCashExcess = 11,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_CURRENT_BALANCE")]
            TypeCurrentBalance = 13,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_PROFIT_LOSS")]
            TypeProfitLoss = 14,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_UNREALIZED_PROFIT_LOSS")]
            TypeUnrealizedProfitLoss = 15,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_OTE_UPL_AND_PL")]
            TypeOteUplAndPl = 16,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_YESTERDAY_BALANCE")]
            TypeYesterdayBalance = 17,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_YESTERDAY_OTE")]
            TypeYesterdayOte = 23,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_YESTERDAY_MVO")]
            TypeYesterdayMvo = 24,
            /// <summary>
            /// Numbered 12, which fills the gap between TypeCashExcess at 11 and TypeCurrentBalance
            /// at 13 even though it is declared later.
            /// </summary>
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_YESTERDAY_COLLATERAL")]
            TypeYesterdayCollateral = 12,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_NET_CHANGE_PC")]
            TypeNetChangePc = 25,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_TOTAL_FILLED_QTY")]
            TypeTotalFilledQty = 18,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_TOTAL_FILLED_ORDERS")]
            TypeTotalFilledOrders = 19,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_LONG_OPEN_POSITIONS_QTY")]
            TypeLongOpenPositionsQty = 20,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_SHORT_OPEN_POSITIONS_QTY")]
            TypeShortOpenPositionsQty = 21,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_MIN_DAYS_TILL_POSITION_CONTRACT_EXPIRATION")]
            TypeMinDaysTillPositionContractExpiration = 22,
        }

    }

    /// <summary>
    /// Holds one symbol string with presence tracking. As with MarketVariable.Symbol, an assigned
    /// "" is still written.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class StudySymbol : global::ProtoBuf.IExtensible
    {
        [global::ProtoBuf.ProtoMember(1, Name = @"symbol"), global::System.ComponentModel.DefaultValue("")]
        public string Symbol
        {
          get => __pbn__Symbol ?? "";
          set => __pbn__Symbol = value;
        }
        public bool ShouldSerializeSymbol() => __pbn__Symbol != null;
        public void ResetSymbol() => __pbn__Symbol = null;
        private string __pbn__Symbol;

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    /// <summary>
    /// Groups display texts, a rule identifier, notification properties, a timestamp, optional
    /// error text and tags into one message.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class RuleEvent : global::ProtoBuf.IExtensible
    {
        [global::ProtoBuf.ProtoMember(1, Name = @"title")]
        public global::Shared1.Text Title { get; set; }

        [global::ProtoBuf.ProtoMember(2, Name = @"body")]
        public global::Shared1.Text Body { get; set; }

        /// <summary>
        /// Returns "" when unset. ShouldSerializeRuleId separates "no id" from an explicitly empty
        /// id.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, Name = @"rule_id"), global::System.ComponentModel.DefaultValue("")]
        public string RuleId
        {
          get => __pbn__RuleId ?? "";
          set => __pbn__RuleId = value;
        }
        public bool ShouldSerializeRuleId() => __pbn__RuleId != null;
        public void ResetRuleId() => __pbn__RuleId = null;
        private string __pbn__RuleId;

        /// <summary>
        /// Get-only list, never null. Decoded entries are appended in wire order.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, Name = @"notification_properties")]
        public List<global::Shared1.NotificationProperty> NotificationProperties { get; } = new List<global::Shared1.NotificationProperty>();

        /// <summary>
        /// DataFormat.WellKnown maps this value to the google.protobuf.Timestamp message. Null
        /// means absent, so no ShouldSerialize method is needed.
        /// </summary>
        [global::ProtoBuf.ProtoMember(5, Name = @"when_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public DateTime? WhenUtcTimestamp { get; set; }

        /// <summary>
        /// Separate from Body and may be null when there is no error text.
        /// </summary>
        [global::ProtoBuf.ProtoMember(6, Name = @"error_details")]
        public global::Shared1.Text ErrorDetails { get; set; }

        /// <summary>
        /// Repeated string field, so an empty list and an absent field serialize the same way.
        /// </summary>
        [global::ProtoBuf.ProtoMember(7, Name = @"rule_tags")]
        public List<string> RuleTags { get; } = new List<string>();

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    /// <summary>
    /// Filter kind is a raw uint with no enum in this contract, paired with a string value. Each
    /// has its own presence tracking.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class OrderEventFilter : global::ProtoBuf.IExtensible
    {
        [global::ProtoBuf.ProtoMember(1, Name = @"filter_type")]
        public uint FilterType
        {
          // Reads 0 when unset. ShouldSerializeFilterType shows whether 0 was actually sent.
          get => __pbn__FilterType.GetValueOrDefault();
          set => __pbn__FilterType = value;
        }
        public bool ShouldSerializeFilterType() => __pbn__FilterType != null;
        public void ResetFilterType() => __pbn__FilterType = default(global::System.Nullable<uint>);
        private uint? __pbn__FilterType;

        [global::ProtoBuf.ProtoMember(2, Name = @"value"), global::System.ComponentModel.DefaultValue("")]
        public string Value
        {
          get => __pbn__Value ?? "";
          set => __pbn__Value = value;
        }
        public bool ShouldSerializeValue() => __pbn__Value != null;
        public void ResetValue() => __pbn__Value = null;
        private string __pbn__Value;

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    [global::ProtoBuf.ProtoContract()]
    public class SetRuleRequest : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Marked IsRequired in the contract. The class has no check of its own, so callers must
        /// assign a RuleDefinition before sending.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"rule_definition")]
        public global::Rules1.RuleDefinition RuleDefinition { get; set; }

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    /// <summary>
    /// Has no declared fields, so its whole content is whatever unknown fields the extension store
    /// keeps.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class SetRuleResult : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    /// <summary>
    /// Field numbers run 1, 3, 2 in declaration order. Serialization goes by the numbers, so a new
    /// field must take a number that is not yet used, not the next position.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ModifyRuleRequest : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Plain string with no presence tracking, marked required in the contract.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"rule_id")]
        public string RuleId { get; set; }

        [global::ProtoBuf.ProtoMember(3, Name = @"rule_revision")]
        public ulong RuleRevision
        {
          // Reads 0 when unset. ShouldSerializeRuleRevision tells a sent 0 from an omitted
          // revision.
          get => __pbn__RuleRevision.GetValueOrDefault();
          set => __pbn__RuleRevision = value;
        }
        public bool ShouldSerializeRuleRevision() => __pbn__RuleRevision != null;
        public void ResetRuleRevision() => __pbn__RuleRevision = default(global::System.Nullable<ulong>);
        private ulong? __pbn__RuleRevision;

        /// <summary>
        /// Get-only list of actions filled in wire order. Leaving it empty sends no field 2
        /// entries.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"actions")]
        public List<global::Rules1.Action> Actions { get; } = new List<global::Rules1.Action>();

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    [global::ProtoBuf.ProtoContract()]
    public class ModifyRuleResult : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    /// <summary>
    /// Same shape as ModifyRuleRequest but without actions. Here the revision is field 2, not 3, so
    /// the two classes cannot share a field layout.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class DeleteRuleRequest : global::ProtoBuf.IExtensible
    {
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"rule_id")]
        public string RuleId { get; set; }

        [global::ProtoBuf.ProtoMember(2, Name = @"rule_revision")]
        public ulong RuleRevision
        {
          get => __pbn__RuleRevision.GetValueOrDefault();
          set => __pbn__RuleRevision = value;
        }
        public bool ShouldSerializeRuleRevision() => __pbn__RuleRevision != null;
        public void ResetRuleRevision() => __pbn__RuleRevision = default(global::System.Nullable<ulong>);
        private ulong? __pbn__RuleRevision;

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    /// <summary>
    /// Has no declared fields beyond the extension store.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class DeleteRuleResult : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    /// <summary>
    /// Has no declared fields, so a plain new instance is a complete request.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class RuleListRequest : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    [global::ProtoBuf.ProtoContract()]
    public class RuleListResult : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Get-only list of rule definitions, filled in wire order and never null.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"rule_definitions")]
        public List<global::Rules1.RuleDefinition> RuleDefinitions { get; } = new List<global::Rules1.RuleDefinition>();

        [global::ProtoBuf.ProtoMember(2, Name = @"is_snapshot")]
        public bool IsSnapshot
        {
          // Reads false when unset. ShouldSerializeIsSnapshot shows whether false was actually
          // received.
          get => __pbn__IsSnapshot.GetValueOrDefault();
          set => __pbn__IsSnapshot = value;
        }
        public bool ShouldSerializeIsSnapshot() => __pbn__IsSnapshot != null;
        public void ResetIsSnapshot() => __pbn__IsSnapshot = default(global::System.Nullable<bool>);
        private bool? __pbn__IsSnapshot;

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    [global::ProtoBuf.ProtoContract()]
    public class RuleEventHistoryRequest : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Both bounds are nullable Timestamp values, and either may be absent independently of the
        /// other.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"from_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public DateTime? FromUtcTimestamp { get; set; }

        [global::ProtoBuf.ProtoMember(2, Name = @"to_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public DateTime? ToUtcTimestamp { get; set; }

        /// <summary>
        /// Repeated tags; an empty list sends no field 3 entries.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, Name = @"rule_tags")]
        public List<string> RuleTags { get; } = new List<string>();

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    [global::ProtoBuf.ProtoContract()]
    public class RuleEventHistoryResult : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Get-only list of events, filled in wire order.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"rule_events")]
        public List<global::Rules1.RuleEvent> RuleEvents { get; } = new List<global::Rules1.RuleEvent>();

        [global::ProtoBuf.ProtoMember(2, Name = @"complete")]
        public bool Complete
        {
          // Reads false both when sent as false and when absent. ShouldSerializeComplete separates
          // the two cases.
          get => __pbn__Complete.GetValueOrDefault();
          set => __pbn__Complete = value;
        }
        public bool ShouldSerializeComplete() => __pbn__Complete != null;
        public void ResetComplete() => __pbn__Complete = default(global::System.Nullable<bool>);
        private bool? __pbn__Complete;

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    [global::ProtoBuf.ProtoContract()]
    public class RuleEventSubscription : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Only a tag list. An empty list and an omitted field look the same on the wire.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"rule_tags")]
        public List<string> RuleTags { get; } = new List<string>();

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    [global::ProtoBuf.ProtoContract()]
    public class RuleEventSubscriptionStatus : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Events are appended in wire order; the list is empty when none arrive.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"rule_events")]
        public List<global::Rules1.RuleEvent> RuleEvents { get; } = new List<global::Rules1.RuleEvent>();

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    [global::ProtoBuf.ProtoContract()]
    public class CreateOrModifyDestinationGroupRequest : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Plain string marked required, with no presence tracking.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"destination_group_id")]
        public string DestinationGroupId { get; set; }

        /// <summary>
        /// Independent of the add-or-update field, so one request may carry a removal, an addition
        /// or update, or both, each null when unused.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"destination_to_remove")]
        public global::Shared1.Destination DestinationToRemove { get; set; }

        [global::ProtoBuf.ProtoMember(3, Name = @"destination_to_add_or_update")]
        public global::Shared1.Destination DestinationToAddOrUpdate { get; set; }

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    [global::ProtoBuf.ProtoContract()]
    public class CreateOrModifyDestinationGroupResult : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    /// <summary>
    /// Has no declared fields, so a plain new instance is a complete request.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class DestinationGroupListRequest : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

    [global::ProtoBuf.ProtoContract()]
    public class DestinationGroupListResult : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Get-only list, never null, filled with one DestinationGroup per field 1 entry in wire
        /// order.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"destination_groups")]
        public List<global::Rules1.DestinationGroup> DestinationGroups { get; } = new List<global::Rules1.DestinationGroup>();

        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }

}

#pragma warning restore CS1591, CS0612, CS3021, IDE1006
