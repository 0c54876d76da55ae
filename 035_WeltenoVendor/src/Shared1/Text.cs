/*
 * Declares shared protobuf-net messages: a keyed, formattable text with parameters, two status
 * enums, sign-on request and result, entitlement request and report, push, email and SMS
 * notification targets, and named values. Most optional scalars keep nullable backing fields, so
 * ShouldSerialize can separate unset from set, while getters map null to "" or false. Required
 * members are plain auto-properties with no presence tracking beyond null. Every class keeps
 * undeclared wire fields in its own extension data so they are written back when the instance is
 * serialized again.
 */
using System.Collections.Generic;
using ProtoBuf;

namespace Shared1
{
  [global::ProtoBuf.ProtoContract()]
  public class Text : global::ProtoBuf.IExtensible
  {
    /// <summary>
    /// Created on demand by GetExtensionObject; it holds fields this class does not declare so they
    /// survive a read and rewrite.
    /// </summary>
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    /// <summary>
    /// Getter returns "" for an unset key, so the property cannot show whether a key was assigned;
    /// ShouldSerializeKey can, since it checks the backing field, and protobuf-net consults it
    /// before writing.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name=@"key", DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.ComponentModel.DefaultValue("")]
    public string Key
    {
      get => __pbn__Key ?? "";
      set => __pbn__Key = value;
    }
    /// <summary>
    /// Reset puts the backing field back to null, so the getter again reports "" and
    /// ShouldSerializeKey turns false.
    /// </summary>
    public bool ShouldSerializeKey() => __pbn__Key != null;
    public void ResetKey() => __pbn__Key = null;
    private string __pbn__Key;

    /// <summary>
    /// Field 2 gives no Name, so protobuf-net takes the schema name from the member, here the
    /// lowercase text; ShouldSerializetext and Resettext keep the same casing because protobuf-net
    /// finds them by the exact member name.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2)]
    [global::System.ComponentModel.DefaultValue("")]
    public string text
    {
      get => __pbn__text ?? "";
      set => __pbn__text = value;
    }
    public bool ShouldSerializetext() => __pbn__text != null;
    public void Resettext() => __pbn__text = null;
    private string __pbn__text;

    /// <summary>
    /// Format is optional like Key even without IsRequired, since false is that attribute's
    /// default.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, Name=@"format")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Format
    {
      get => __pbn__Format ?? "";
      set => __pbn__Format = value;
    }
    public bool ShouldSerializeFormat() => __pbn__Format != null;
    public void ResetFormat() => __pbn__Format = null;
    private string __pbn__Format;

    /// <summary>
    /// Get-only and created up front, so it is never null: protobuf-net appends each received param
    /// element to this list, and an empty list writes nothing.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4, Name=@"param")]
    public List<string> Params { get; } = new List<string>();
  }

  [global::ProtoBuf.ProtoContract()]
  public class OrderStatus : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    /// <summary>
    /// Status is only a nested enum; OrderStatus itself declares no fields, so an instance
    /// serializes empty apart from extension data.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum Status
    {
      
      /// <summary>
      /// Values start at 1, so default(Status), which is 0, matches no named member.
      /// </summary>
      [global::ProtoBuf.ProtoEnum(Name=@"IN_TRANSIT")]
      InTransit = 1,
      
      [global::ProtoBuf.ProtoEnum(Name=@"REJECTED")]
      Rejected = 2,
      
      [global::ProtoBuf.ProtoEnum(Name=@"WORKING")]
      Working = 3,
      
      [global::ProtoBuf.ProtoEnum(Name=@"EXPIRED")]
      Expired = 4,
      
      [global::ProtoBuf.ProtoEnum(Name=@"IN_CANCEL")]
      InCancel = 5,
      
      [global::ProtoBuf.ProtoEnum(Name=@"IN_MODIFY")]
      InModify = 6,
      
      [global::ProtoBuf.ProtoEnum(Name=@"CANCELLED")]
      Cancelled = 7,
      
      [global::ProtoBuf.ProtoEnum(Name=@"FILLED")]
      Filled = 8,
      
      [global::ProtoBuf.ProtoEnum(Name=@"SUSPENDED")]
      Suspended = 9,
      
      [global::ProtoBuf.ProtoEnum(Name=@"DISCONNECTED")]
      Disconnected = 10,
      
      [global::ProtoBuf.ProtoEnum(Name=@"ACTIVEAT")]
      Activeat = 11,
      
      [global::ProtoBuf.ProtoEnum(Name=@"APPROVE_REQUIRED")]
      ApproveRequired = 12,
      
      [global::ProtoBuf.ProtoEnum(Name=@"APPROVED_BY_EXCHANGE")]
      ApprovedByExchange = 13,
      
      [global::ProtoBuf.ProtoEnum(Name=@"APPROVE_REJECTED")]
      ApproveRejected = 14,
      
      [global::ProtoBuf.ProtoEnum(Name=@"MATCHED")]
      Matched = 15,
      
      [global::ProtoBuf.ProtoEnum(Name=@"PARTIALLY_MATCHED")]
      PartiallyMatched = 16,
      
      [global::ProtoBuf.ProtoEnum(Name=@"TRADE_BROKEN")]
      TradeBroken = 17,
    }
  }

  [global::ProtoBuf.ProtoContract()]
  public class TransactionStatus : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    /// <summary>
    /// Shares several names with OrderStatus.Status but not all numbers: InCancel is 5 in both, yet
    /// InModify is 8 here and 6 there, and Matched is 27 versus 15, so converting between the two
    /// by casting the integer gives the wrong member.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum Status
    {
      
      /// <summary>
      /// As in OrderStatus.Status, numbering starts at 1 and 0 is unnamed.
      /// </summary>
      [global::ProtoBuf.ProtoEnum(Name=@"IN_TRANSIT")]
      InTransit = 1,
      
      [global::ProtoBuf.ProtoEnum(Name=@"REJECTED")]
      Rejected = 2,
      
      [global::ProtoBuf.ProtoEnum(Name=@"ACK_PLACE")]
      AckPlace = 3,
      
      [global::ProtoBuf.ProtoEnum(Name=@"EXPIRED")]
      Expired = 4,
      
      [global::ProtoBuf.ProtoEnum(Name=@"IN_CANCEL")]
      InCancel = 5,
      
      [global::ProtoBuf.ProtoEnum(Name=@"ACK_CANCEL")]
      AckCancel = 6,
      
      [global::ProtoBuf.ProtoEnum(Name=@"REJECT_CANCEL")]
      RejectCancel = 7,
      
      [global::ProtoBuf.ProtoEnum(Name=@"IN_MODIFY")]
      InModify = 8,
      
      [global::ProtoBuf.ProtoEnum(Name=@"ACK_MODIFY")]
      AckModify = 9,
      
      [global::ProtoBuf.ProtoEnum(Name=@"REJECT_MODIFY")]
      RejectModify = 10,
      
      [global::ProtoBuf.ProtoEnum(Name=@"FILL")]
      Fill = 11,
      
      [global::ProtoBuf.ProtoEnum(Name=@"SUSPEND")]
      Suspend = 12,
      
      [global::ProtoBuf.ProtoEnum(Name=@"FILL_CORRECT")]
      FillCorrect = 13,
      
      [global::ProtoBuf.ProtoEnum(Name=@"FILL_CANCEL")]
      FillCancel = 14,
      
      [global::ProtoBuf.ProtoEnum(Name=@"FILL_BUST")]
      FillBust = 15,
      
      [global::ProtoBuf.ProtoEnum(Name=@"ACTIVEAT")]
      Activeat = 16,
      
      [global::ProtoBuf.ProtoEnum(Name=@"DISCONNECT")]
      Disconnect = 17,
      
      [global::ProtoBuf.ProtoEnum(Name=@"SYNTHETIC_ACTIVATED")]
      SyntheticActivated = 18,
      
      [global::ProtoBuf.ProtoEnum(Name=@"UPDATE")]
      Update = 19,
      
      [global::ProtoBuf.ProtoEnum(Name=@"SYNTHETIC_FAILED")]
      SyntheticFailed = 20,
      
      [global::ProtoBuf.ProtoEnum(Name=@"SYNTHETIC_OVERFILL")]
      SyntheticOverfill = 21,
      
      [global::ProtoBuf.ProtoEnum(Name=@"SYNTHETIC_HANG")]
      SyntheticHang = 22,
      
      [global::ProtoBuf.ProtoEnum(Name=@"APPROVING")]
      Approving = 23,
      
      [global::ProtoBuf.ProtoEnum(Name=@"APPROVE_REQUESTED")]
      ApproveRequested = 24,
      
      [global::ProtoBuf.ProtoEnum(Name=@"APPROVED_BY_EXCHANGE")]
      ApprovedByExchange = 25,
      
      [global::ProtoBuf.ProtoEnum(Name=@"REJECTED_BY_USER")]
      RejectedByUser = 26,
      
      [global::ProtoBuf.ProtoEnum(Name=@"MATCHED")]
      Matched = 27,
      
      [global::ProtoBuf.ProtoEnum(Name=@"TRADE_BROKEN")]
      TradeBroken = 28,
      
      [global::ProtoBuf.ProtoEnum(Name=@"TRADE_AMENDED")]
      TradeAmended = 29,
    }
  }

  [global::ProtoBuf.ProtoContract()]
  public class SignOnRequest : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    /// <summary>
    /// Required auto-property with no backing nullable field, so presence follows null versus
    /// non-null alone.
    /// </summary>
    [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = true, Name=@"access_key")]
    public string AccessKey { get; set; }
  }

  [global::ProtoBuf.ProtoContract()]
  public class SignOnResult : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    /// <summary>
    /// ResultCode is not the type of result_code below; the value travels as a plain uint and is
    /// compared by casting, for example result_code == (uint)ResultCode.Failure tests for 101.
    /// Numbers with no named member, such as 7, arrive unchanged.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum ResultCode
    {
      
      [global::ProtoBuf.ProtoEnum(Name=@"SUCCESS")]
      Success = 0,
      
      [global::ProtoBuf.ProtoEnum(Name=@"FAILURE")]
      Failure = 101,
    }

    [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = true)]
    public uint result_code { get; set; }
    /// <summary>
    /// Optional nested Text; null leaves the field out.
    /// </summary>
    [global::ProtoBuf.ProtoMemberAttribute(2, IsRequired = false, Name=@"details")]
    public global::Shared1.Text Details { get; set; }
  }
    
  [global::ProtoBuf.ProtoContract()]
  public class EntitlementRequest : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    /// <summary>
    /// The nullable backing field lets an explicit false be sent, distinct from not setting the
    /// flag at all; the getter reports false in both cases.
    /// </summary>
    [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = false, Name=@"sign_responses")]
    public bool SignResponses
    {
      get => __pbn__SignResponses ?? default(bool);
      set => __pbn__SignResponses = value;
    }
    public bool ShouldSerializeSignResponses() => __pbn__SignResponses != null;
    public void ResetSignResponses() => __pbn__SignResponses = null;
    private bool? __pbn__SignResponses;
  }
    
  [global::ProtoBuf.ProtoContract()]
  public class EntitlementReport : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    /// <summary>
    /// Repeated message field; each received Entitlement is appended to this pre-created list, so
    /// it is empty, not null, when none arrive.
    /// </summary>
    [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = false, Name=@"entitlement")]
    public List<Entitlement> Entitlements { get; } = new List<Entitlement>();
    
    /// <summary>
    /// No default substitution: the getter returns null when unset. An empty array is not null, so
    /// ShouldSerializeSignature is true and a zero-length field is written.
    /// </summary>
    [global::ProtoBuf.ProtoMemberAttribute(2, IsRequired = false, Name=@"signature")]
    public byte[] Signature
    {
      get => __pbn__Signature;
      set => __pbn__Signature = value;
    }
    public bool ShouldSerializeSignature() => __pbn__Signature != null;
    public void ResetSignature() => __pbn__Signature = null;
    private byte[] __pbn__Signature;
  }
    
  [global::ProtoBuf.ProtoContract()]
  public class Entitlement : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    /// <summary>
    /// Values are sparse: 8, 10, 26, 36 and 49 to 51. Because entitlement_type below is a uint
    /// rather than this enum, numbers with no member, such as 9, pass through and are compared by
    /// cast.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum EntitlementType
    {
      
      [global::ProtoBuf.ProtoEnum(Name=@"FEATURE")]
      Feature = 8,
      
      [global::ProtoBuf.ProtoEnum(Name=@"NEWS")]
      News = 10,
      
      [global::ProtoBuf.ProtoEnum(Name=@"DJNEWS")]
      Djnews = 26,
      
      [global::ProtoBuf.ProtoEnum(Name=@"STUDIES")]
      Studies = 36,
      
      [global::ProtoBuf.ProtoEnum(Name=@"MANAGE_SECURITY_METADATA")]
      ManageSecurityMetadata = 49,
      
      [global::ProtoBuf.ProtoEnum(Name=@"MANAGE_CONTRACT_METADATA")]
      ManageContractMetadata = 50,
      
      [global::ProtoBuf.ProtoEnum(Name=@"OTC_MANAGE_TAILS")]
      OtcManageTails = 51,
    }

    /// <summary>
    /// Holds an EntitlementType number without the enum type, so setting it needs a cast such as
    /// (uint)EntitlementType.News, which stores 10.
    /// </summary>
    [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = true)]
    public uint entitlement_type { get; set; }
    /// <summary>
    /// Required string paired with the type; no default is substituted, so an unset code stays
    /// null.
    /// </summary>
    [global::ProtoBuf.ProtoMemberAttribute(2, IsRequired = true, Name=@"entitlement_code")]
    public string EntitlementCode { get; set; }
    /// <summary>
    /// Optional flag with the same nullable pattern as SignResponses: an explicit false is written,
    /// an unset one is not.
    /// </summary>
    [global::ProtoBuf.ProtoMemberAttribute(3, IsRequired = false, Name=@"deleted")]
    public bool Deleted
    {
      get => __pbn__Deleted ?? default(bool);
      set => __pbn__Deleted = value;
    }
    public bool ShouldSerializeDeleted() => __pbn__Deleted != null;
    public void ResetDeleted() => __pbn__Deleted = null;
    private bool? __pbn__Deleted;
  }
    
  [global::ProtoBuf.ProtoContract()]
  public class ApplePushNotif : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    /// <summary>
    /// Required strings as plain auto-properties: with no backing flag, presence follows null
    /// versus non-null alone.
    /// </summary>
    [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = true, Name=@"device_token")]
    public string DeviceToken { get; set; }
    [global::ProtoBuf.ProtoMemberAttribute(2, IsRequired = true, Name=@"app_id")]
    public string AppId { get; set; }
  }
    
  [global::ProtoBuf.ProtoContract()]
  public class GooglePushNotif : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = true, Name=@"registration_token")]
    public string RegistrationToken { get; set; }
    [global::ProtoBuf.ProtoMemberAttribute(2, IsRequired = true, Name=@"sender_id")]
    public string SenderId { get; set; }
  }

  [global::ProtoBuf.ProtoContract()]
  public class NotificationProperty : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    /// <summary>
    /// Both name and value are required here, unlike NamedValue where only the name is.
    /// </summary>
    [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = true, Name=@"property_name")]
    public string PropertyName { get; set; }
    [global::ProtoBuf.ProtoMemberAttribute(2, IsRequired = true, Name=@"property_value")]
    public string PropertyValue { get; set; }
  }
    
  [global::ProtoBuf.ProtoContract()]
  public class EmailNotif : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    /// <summary>
    /// Repeated string field; get-only and pre-created, so recipients are added with Add rather
    /// than by assigning a new list.
    /// </summary>
    [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = false, Name=@"recipients")]
    public List<string> Recipients { get; } = new List<string>();
  }
    
  /// <summary>
  /// Declares no members: a fresh instance writes no fields, and anything received is kept only in
  /// extension data.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class EmailFromProfileNotif : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
  }
    
  [global::ProtoBuf.ProtoContract()]
  public class SmsNotif : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    /// <summary>
    /// Single required string; like the other required strings here it has no default, so unset
    /// reads as null.
    /// </summary>
    [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = true, Name=@"phone_number")]
    public string PhoneNumber { get; set; }
  }
    
  [global::ProtoBuf.ProtoContract()]
  public class SmsToPhoneFromProfileNotif : global::ProtoBuf.IExtensible
  {
    /// <summary>
    /// Same shape as EmailFromProfileNotif: no declared members, only extension data.
    /// </summary>
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
  }
    
  [global::ProtoBuf.ProtoContract()]
  public class NamedValue : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    /// <summary>
    /// Required key of the pair; Value and Deleted below are optional.
    /// </summary>
    [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = true, Name=@"name")]
    public string Name { get; set; }
    [global::ProtoBuf.ProtoMemberAttribute(2, IsRequired = false, Name=@"value", DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.ComponentModel.DefaultValue("")]
    public string Value
    {
      // Unset and empty both read as ""; ShouldSerializeValue tells them apart.
      get => __pbn__Value ?? "";
      set => __pbn__Value = value;
    }
    public bool ShouldSerializeValue() => __pbn__Value != null;
    public void ResetValue() => __pbn__Value = null;
    private string __pbn__Value;
    
    /// <summary>
    /// Deleted reads false both when unset and when set to false; ShouldSerializeDeleted still
    /// reports whether it was assigned, as it tests the backing field.
    /// </summary>
    [global::ProtoBuf.ProtoMemberAttribute(3, IsRequired = false, Name=@"deleted")]
    [global::System.ComponentModel.DefaultValue(default(bool))]
    public bool Deleted
    {
      get => __pbn__Deleted ?? default(bool);
      set => __pbn__Deleted = value;
    }
    public bool ShouldSerializeDeleted() => __pbn__Deleted != null;
    public void ResetDeleted() => __pbn__Deleted = null;
    private bool? __pbn__Deleted;
  }
}
