/*
 * Defines the protobuf-net message contracts for rule requests and results. RuleRequest carries a
 * request id and optional nested sub-requests, and RuleResult carries the same request_id field
 * with a numeric result code, optional details and nested sub-results. RuleDefinition describes
 * one rule with optional OrderEventRule and ConditionRule parts, tags, attributes and a list of
 * Action entries; each Action can name destinations, a destination group or a GoFlatAction.
 * Optional scalars and strings keep a nullable backing field so an unset value can be told apart
 * from one set to its default: the ShouldSerialize methods read that field and the Reset methods
 * clear it. Every class implements IExtensible, so fields with unrecognised tags are kept and
 * written back.
 */
using System;
using ProtoBuf;
using System.ComponentModel;
using System.Collections.Generic;

namespace Rules1
{
    

    [ProtoContract]
    public class RuleRequest: IExtensible
    {
        /// <summary>
        /// Returns the per-instance extension store, creating it on demand only when
        /// createIfMissing is true; protobuf-net keeps fields with unrecognised tags there, and
        /// every class below uses the same pattern.
        /// </summary>
        IExtension IExtensible.GetExtensionObject(bool createIfMissing) => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
          
        /// <summary>
        /// Marked required, so protobuf-net writes it even at its default value. Tag numbers in
        /// this class do not follow declaration order (ModifyRuleRequest is 12, placed after 2);
        /// only the numbers matter on the wire.
        /// </summary>
        [ProtoMember(1, IsRequired = true, Name = @"request_id")]
        public string RequestId {get; set;}
        /// <summary>
        /// Null means never set: the getter then reports false and nothing is written, while
        /// assigning false explicitly makes the field present on the wire.
        /// </summary>
        private bool? __pbn__Subscribe;
        [ProtoMember(10, IsRequired = false, Name = @"subscribe")]
        public bool Subscribe
        {
            get => __pbn__Subscribe ?? default(bool);
            set => __pbn__Subscribe = value;
        }
        /// <summary>
        /// protobuf-net finds ShouldSerialize* and Reset* methods by name, so renaming the property
        /// without renaming these breaks presence tracking.
        /// </summary>
        public bool ShouldSerializeSubscribe() => __pbn__Subscribe != null;
        public void ResetSubscribe() => __pbn__Subscribe = null;

        /// <summary>
        /// Each nested sub-request is a reference left null when absent; a null member is simply
        /// not written.
        /// </summary>
        [ProtoMember(2, Name = @"set_rule_request")]
        public SetRuleRequest SetRuleRequest {get; set;}
        [ProtoMember(12, Name = @"modify_rule_request")]
        public ModifyRuleRequest ModifyRuleRequest {get; set;}
        [ProtoMember(3, Name = @"delete_rule_request")]
        public DeleteRuleRequest DeleteRuleRequest {get; set;}
        [ProtoMember(4, Name = @"rule_list_request")]
        public RuleListRequest RuleListRequest {get; set;}
        [ProtoMember(5, Name = @"rule_event_history_request")]
        public RuleEventHistoryRequest RuleEventHistoryRequest {get; set;}
        [ProtoMember(9, Name = @"rule_event_subscription")]
        public RuleEventSubscription RuleEventSubscription {get; set;}
        [ProtoMember(6, Name = @"create_or_modify_destination_group_request")]
        public CreateOrModifyDestinationGroupRequest CreateOrModifyDestinationGroupRequest {get; set;}
        [ProtoMember(8, Name = @"destination_group_list_request")]
        public DestinationGroupListRequest DestinationGroupListRequest {get; set;}
        [ProtoMember(11, Name = @"update_destination_expiration_time_request")]
        public UpdateDestinationExpirationTimeRequest UpdateDestinationExpirationTimeRequest {get; set;}
        private IExtension __pbn__extensionData;
    }

    /// <summary>
    /// Carries request_id at tag 1 like RuleRequest, and its nested results line up by name with
    /// RuleRequest's sub-requests.
    /// </summary>
    [ProtoContract]
    public class RuleResult: IExtensible
    {
        /// <summary>
        /// Named values for result_code, which is stored as a plain uint, so compare with a cast,
        /// e.g. (uint)ResultCode.ResultCodeFailure == 101.
        /// </summary>
        [ProtoContract]
        public enum ResultCode
        {
            
            [ProtoEnum(Name = "RESULT_CODE_SUCCESS")]
            ResultCodeSuccess = 0,
                        
            [ProtoEnum(Name = "RESULT_CODE_SUBSCRIBED")]
            ResultCodeSubscribed = 1,
                        
            [ProtoEnum(Name = "RESULT_CODE_DROPPED")]
            ResultCodeDropped = 2,
                        
            [ProtoEnum(Name = "RESULT_CODE_UPDATE")]
            ResultCodeUpdate = 3,
                        
            [ProtoEnum(Name = "RESULT_CODE_DISCONNECTED")]
            ResultCodeDisconnected = 4,
                        
            [ProtoEnum(Name = "RESULT_CODE_FAILURE")]
            ResultCodeFailure = 101,
        }

        IExtension IExtensible.GetExtensionObject(bool createIfMissing) => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
          
        [ProtoMember(1, IsRequired = true, Name = @"request_id")]
        public string RequestId {get; set;}
        /// <summary>
        /// Typed as uint rather than ResultCode, so any number on the wire is read without error
        /// and kept as is.
        /// </summary>
        [ProtoMember(2, IsRequired = true)]
        public uint result_code {get; set;}
        [ProtoMember(3, Name = @"details")]
        public Shared1.Text Details {get; set;}
        [ProtoMember(4, Name = @"set_rule_result")]
        public SetRuleResult SetRuleResult {get; set;}
        [ProtoMember(13, Name = @"modify_rule_result")]
        public ModifyRuleResult ModifyRuleResult {get; set;}
        [ProtoMember(5, Name = @"delete_rule_result")]
        public DeleteRuleResult DeleteRuleResult {get; set;}
        [ProtoMember(6, Name = @"rule_list_result")]
        public RuleListResult RuleListResult {get; set;}
        [ProtoMember(7, Name = @"rule_event_history_result")]
        public RuleEventHistoryResult RuleEventHistoryResult {get; set;}
        [ProtoMember(11, Name = @"rule_event_subscription_status")]
        public RuleEventSubscriptionStatus RuleEventSubscriptionStatus {get; set;}
        [ProtoMember(8, Name = @"create_or_modify_destination_group_result")]
        public CreateOrModifyDestinationGroupResult CreateOrModifyDestinationGroupResult {get; set;}
        [ProtoMember(10, Name = @"destination_group_list_result")]
        public DestinationGroupListResult DestinationGroupListResult {get; set;}
        [ProtoMember(12, Name = @"update_destination_expiration_time_result")]
        public UpdateDestinationExpirationTimeResult UpdateDestinationExpirationTimeResult {get; set;}
        private IExtension __pbn__extensionData;
    }

    /// <summary>
    /// Rule keyed by RuleId; the lists below are never null, and the optional flags report defaults
    /// when unset.
    /// </summary>
    [ProtoContract]
    public class RuleDefinition: IExtensible
    {
        IExtension IExtensible.GetExtensionObject(bool createIfMissing) => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
          
        [ProtoMember(1, IsRequired = true, Name = @"rule_id")]
        public string RuleId {get; set;}
        [ProtoMember(5, Name = @"order_event_rule")]
        public OrderEventRule OrderEventRule {get; set;}
        [ProtoMember(7, Name = @"condition_rule")]
        public ConditionRule ConditionRule {get; set;}
        /// <summary>
        /// An unset Enabled reads as true, not false, and DefaultValue(true) tells protobuf-net
        /// that true is the default. Example: a new RuleDefinition reports Enabled == true while
        /// ShouldSerializeEnabled() is false; after Enabled = false the field is written.
        /// </summary>
        private bool? __pbn__Enabled;
        [ProtoMember(6, IsRequired = false, Name = @"enabled")]
        [global::System.ComponentModel.DefaultValue(true)]
        public bool Enabled
        {
            get => __pbn__Enabled ?? true;
            set => __pbn__Enabled = value;
        }
        public bool ShouldSerializeEnabled() => __pbn__Enabled != null;
        public void ResetEnabled() => __pbn__Enabled = null;

        /// <summary>
        /// Get-only lists start empty and stay non-null; protobuf-net appends repeated entries to
        /// the existing list while reading.
        /// </summary>
        [ProtoMember(2, Name = @"rule_tags")]
        public global::System.Collections.Generic.List<string> RuleTags {get;} = new global::System.Collections.Generic.List<string>();

        [ProtoMember(4, Name = @"actions")]
        public global::System.Collections.Generic.List<Action> Actions {get;} = new global::System.Collections.Generic.List<Action>();

        /// <summary>
        /// Unlike Enabled, an unset Deleted reads as false.
        /// </summary>
        private bool? __pbn__Deleted;
        [ProtoMember(9, IsRequired = false, Name = @"deleted")]
        public bool Deleted
        {
            get => __pbn__Deleted ?? default(bool);
            set => __pbn__Deleted = value;
        }
        public bool ShouldSerializeDeleted() => __pbn__Deleted != null;
        public void ResetDeleted() => __pbn__Deleted = null;

        [ProtoMember(8, Name = @"attributes")]
        public global::System.Collections.Generic.List<Shared1.NamedValue> Attributes {get;} = new global::System.Collections.Generic.List<Shared1.NamedValue>();

        /// <summary>
        /// WellKnown format encodes the DateTime as a google.protobuf.Timestamp; null leaves tag 10
        /// off the wire.
        /// </summary>
        [ProtoMember(10, IsRequired = false, Name = @"expiration_time", DataFormat = DataFormat.WellKnown)]
        public DateTime? ExpirationTime {get; set;}
        private IExtension __pbn__extensionData;
    }

    [ProtoContract]
    public class ConditionRule: IExtensible
    {
        [ProtoContract]
        public enum TriggeringType
        {
            
            [ProtoEnum(Name = "TRIGGERING_TYPE_ONE_TIME")]
            TriggeringTypeOneTime = 0,
            
            [ProtoEnum(Name = "TRIGGERING_TYPE_AUTO")]
            TriggeringTypeAuto = 1,
            
        }

        IExtension IExtensible.GetExtensionObject(bool createIfMissing) => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
          
        /// <summary>
        /// Holds a TriggeringType value as a plain uint. Unset reads as 0, which equals
        /// TriggeringTypeOneTime, so unset and an explicit one-time value look the same through the
        /// getter and differ only in ShouldSerializetriggering_type.
        /// </summary>
        private uint? __pbn__triggering_type;
        [ProtoMember(1)]
        public uint triggering_type
        {
            get => __pbn__triggering_type ?? default(uint);
            set => __pbn__triggering_type = value;
        }
        public bool ShouldSerializetriggering_type() => __pbn__triggering_type != null;
        public void Resettriggering_type() => __pbn__triggering_type = null;

        [ProtoMember(2, IsRequired = true, Name = @"expression")]
        public Expression Expression {get; set;}
        [ProtoMember(3, Name = @"notification_title")]
        public TemplateText NotificationTitle {get; set;}
        [ProtoMember(4, Name = @"notification_body")]
        public TemplateText NotificationBody {get; set;}
        /// <summary>
        /// Unset reads as 0; use ShouldSerializeSuppressionPeriod to tell unset from an explicit 0.
        /// </summary>
        private uint? __pbn__SuppressionPeriod;
        [ProtoMember(5, IsRequired = false, Name = @"suppression_period")]
        public uint SuppressionPeriod
        {
            get => __pbn__SuppressionPeriod ?? default(uint);
            set => __pbn__SuppressionPeriod = value;
        }
        public bool ShouldSerializeSuppressionPeriod() => __pbn__SuppressionPeriod != null;
        public void ResetSuppressionPeriod() => __pbn__SuppressionPeriod = null;

        private IExtension __pbn__extensionData;
    }

    /// <summary>
    /// The status arrays are settable and null until assigned, unlike the get-only Filters list, so
    /// callers must check them for null.
    /// </summary>
    [ProtoContract]
    public class OrderEventRule: IExtensible
    {
        IExtension IExtensible.GetExtensionObject(bool createIfMissing) => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
          
        /// <summary>
        /// ZigZag encodes the ints as sint32 so negative values stay short on the wire; the member
        /// is marked Obsolete, so any use draws a warning.
        /// </summary>
        [ProtoMember(1, Name = @"account_ids", DataFormat = DataFormat.ZigZag)]
        [global::System.Obsolete]
        public int[] AccountIds {get; set;}
        [ProtoMember(2, Name = @"order_statuses")]
        public uint[] OrderStatuses {get; set;}
        [ProtoMember(3, Name = @"transaction_statuses")]
        public uint[] TransactionStatuses {get; set;}
        [ProtoMember(4, Name = @"filters")]
        public global::System.Collections.Generic.List<OrderEventFilter> Filters {get;} = new global::System.Collections.Generic.List<OrderEventFilter>();
        private IExtension __pbn__extensionData;
    }

    [ProtoContract]
    public class Action: IExtensible
    {
        IExtension IExtensible.GetExtensionObject(bool createIfMissing) => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
          
        [ProtoMember(4, Name = @"destinations")]
        public List<Shared1.Destination> Destinations {get;} = new List<Shared1.Destination>();

        /// <summary>
        /// An unset group id reads as an empty string. Because the getter hides null, only
        /// ShouldSerializeDestinationGroupId shows whether it was set, and assigning "" explicitly
        /// still writes the field.
        /// </summary>
        private string __pbn__DestinationGroupId;
        [ProtoMember(5, IsRequired = false, Name = @"destination_group_id")]
        [global::System.ComponentModel.DefaultValue("")]
        public string DestinationGroupId
        {
            get => __pbn__DestinationGroupId ?? "";
            set => __pbn__DestinationGroupId = value;
        }
        public bool ShouldSerializeDestinationGroupId() => __pbn__DestinationGroupId != null;
        public void ResetDestinationGroupId() => __pbn__DestinationGroupId = null;

        [ProtoMember(6, Name = @"go_flat")]
        public GoFlatAction GoFlat {get; set;}
        private IExtension __pbn__extensionData;
    }

    /// <summary>
    /// Has no fields of its own: when assigned to Action.GoFlat it is written as an empty nested
    /// message, so its presence carries the information, along with any unknown fields kept in the
    /// extension store.
    /// </summary>
    [ProtoContract]
    public class GoFlatAction: IExtensible
    {
        IExtension IExtensible.GetExtensionObject(bool createIfMissing) => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        private IExtension __pbn__extensionData;
    }

    [ProtoContract]
    public class TemplateText: IExtensible
    {
        IExtension IExtensible.GetExtensionObject(bool createIfMissing) => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
          
        /// <summary>
        /// Same null-backed pattern as Action.DestinationGroupId: Text reads "" when unset, yet an
        /// explicit "" is still written.
        /// </summary>
        private string __pbn__Text;
        [ProtoMember(1, IsRequired = false, Name = @"text")]
        [global::System.ComponentModel.DefaultValue("")]
        public string Text
        {
            get => __pbn__Text ?? "";
            set => __pbn__Text = value;
        }
        public bool ShouldSerializeText() => __pbn__Text != null;
        public void ResetText() => __pbn__Text = null;

        private IExtension __pbn__extensionData;
    }
}
