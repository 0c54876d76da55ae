/*
 * Defines protobuf-net message contracts for a metadata administration exchange. A request carries
 * a required request id plus optional members, one per operation payload. The result echoes a
 * request id and adds a numeric result code, optional details and one optional result payload per
 * operation. Reading and writing security parameters both centre on a security id and a list of
 * per-contributor groups, and each group holds named parameters with an optional value, deleted
 * flag and source. Every class keeps wire fields it has no member for in its extension slot, so
 * they can be written back out unchanged.
 */
using ProtoBuf;
using System.Collections.Generic;
using Quarevia;
using Shared1;

namespace MetadataAdmin2
{
  [ProtoContract()]
  public class MetadataAdminRequest : IExtensible
  {
    /// <summary>
    /// Receives any wire field that no member of this class maps, such as tag 4, which the request
    /// skips, so protobuf-net can re-emit it; GetExtensionObject allocates the slot only when
    /// createIfMissing is true.
    /// </summary>
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Required, and MetadataAdminResult has a required request_id at the same tag 1, so a result
    /// carries the id of the request it belongs to.
    /// </summary>
    [ProtoMember(1, Name = @"request_id", IsRequired = true)]
    public string RequestId { get; set; }

    /// <summary>
    /// Each operation is its own optional member and nothing here stops several from being set at
    /// once, so the code that handles a request decides which payloads it reads.
    /// </summary>
    [ProtoMember(2, Name = @"get_security_parameters")]
    public MetadataAdmin2.GetSecurityParameters GetSecurityParameters { get; set; }

    [ProtoMember(3, Name = @"set_security_parameters")]
    public MetadataAdmin2.SetSecurityParameters SetSecurityParameters { get; set; }

    [ProtoMember(5, Name = @"publish_contract")]
    public MetadataAdmin2.PublishContract PublishContract { get; set; }

    [ProtoMember(6, Name = @"unpublish_contract")]
    public MetadataAdmin2.UnpublishContract UnpublishContract { get; set; }

    [ProtoMember(7, Name = @"get_contract_parameters")]
    public MetadataAdmin2.GetContractParameters GetContractParameters { get; set; }

  }

  [ProtoContract()]
  public class MetadataAdminResult : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Names for the values that the uint result_code field can hold; since that field is not typed
    /// as this enum, compare with a cast, e.g. (uint)ResultCode.ResultCodeTimeout is 103, and note
    /// that 1 to 100 have no name here.
    /// </summary>
    [ProtoContract()]
    public enum ResultCode
    {
      [ProtoEnum(Name = @"RESULT_CODE_SUCCESS")]
      ResultCodeSuccess = 0,
      [ProtoEnum(Name = @"RESULT_CODE_FAILURE")]
      ResultCodeFailure = 101,
      [ProtoEnum(Name = @"RESULT_CODE_REQUEST_RATE_LIMIT_VIOLATION")]
      ResultCodeRequestRateLimitViolation = 102,
      [ProtoEnum(Name = @"RESULT_CODE_TIMEOUT")]
      ResultCodeTimeout = 103,
    }

    [ProtoMember(1, Name = @"request_id", IsRequired = true)]
    public string RequestId { get; set; }

    /// <summary>
    /// A plain uint, so a code missing from ResultCode still deserializes; IsRequired makes
    /// protobuf-net write it even when it is 0 (success), instead of dropping it as a default.
    /// </summary>
    [ProtoMember(2, IsRequired = true)]
    public uint result_code { get; set; }

    [ProtoMember(3, Name = @"details")]
    public Text Details { get; set; }

    [ProtoMember(4, Name = @"get_security_parameters_result")]
    public MetadataAdmin2.GetSecurityParametersResult GetSecurityParametersResult { get; set; }

    [ProtoMember(5, Name = @"set_security_parameters_result")]
    public MetadataAdmin2.SetSecurityParametersResult SetSecurityParametersResult { get; set; }

    [ProtoMember(6, Name = @"publish_contract_result")]
    public MetadataAdmin2.PublishContractResult PublishContractResult { get; set; }

    [ProtoMember(7, Name = @"unpublish_contract_result")]
    public MetadataAdmin2.UnpublishContractResult UnpublishContractResult { get; set; }

    [ProtoMember(8, Name = @"get_contract_parameters_result")]
    public MetadataAdmin2.GetContractParametersResult GetContractParametersResult { get; set; }

  }

  [ProtoContract()]
  public class ContributorParameters : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    [ProtoMember(1, Name = @"contributor_id", IsRequired = true)]
    public string ContributorId { get; set; }

    /// <summary>
    /// Get-only and created up front, so it is never null; deserializing appends parsed entries to
    /// it, and an empty list puts nothing on the wire.
    /// </summary>
    [ProtoMember(2, Name = @"parameters")]
    public List<MetadataAdmin2.ContributorParameter> Parameters { get; } = new List<MetadataAdmin2.ContributorParameter>();

  }

  [ProtoContract()]
  public class ContributorParameter : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    [ProtoMember(1, Name = @"name", IsRequired = true)]
    public string Name { get; set; }

    /// <summary>
    /// The getter turns unset into "", but ShouldSerializeValue tests the backing field, so an
    /// explicitly assigned "" is still sent while a never-assigned value is omitted; ResetValue
    /// returns it to unset.
    /// </summary>
    [ProtoMember(2, Name = @"value")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Value
    {
      get => __pbn__Value ?? "";
      set => __pbn__Value = value;
    }
    public bool ShouldSerializeValue() => __pbn__Value != null;
    public void ResetValue() => __pbn__Value = null;
    private string __pbn__Value;

    /// <summary>
    /// The nullable backing field separates unset from false: both read as false, but only an
    /// explicit assignment, even of false, is written.
    /// </summary>
    [ProtoMember(3, Name = @"deleted")]
    public bool Deleted
    {
      get => __pbn__Deleted ?? default(bool);
      set => __pbn__Deleted = value;
    }
    public bool ShouldSerializeDeleted() => __pbn__Deleted != null;
    public void ResetDeleted() => __pbn__Deleted = null;
    private bool? __pbn__Deleted;

    /// <summary>
    /// Same presence pattern: an unset source reads as 0 and is left off the wire, while an
    /// assigned 0 is sent.
    /// </summary>
    [ProtoMember(4, Name = @"source")]
    public uint Source
    {
      get => __pbn__Source ?? default(uint);
      set => __pbn__Source = value;
    }
    public bool ShouldSerializeSource() => __pbn__Source != null;
    public void ResetSource() => __pbn__Source = null;
    private uint? __pbn__Source;

  }

  [ProtoContract()]
  public class GetSecurityParameters : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    [ProtoMember(1, Name = @"security_id", IsRequired = true)]
    public string SecurityId { get; set; }

    /// <summary>
    /// Repeated strings; an empty list sends no contributor_ids field at all.
    /// </summary>
    [ProtoMember(2, Name = @"contributor_ids")]
    public List<string> ContributorIds { get; } = new List<string>();

  }

  [ProtoContract()]
  public class GetSecurityParametersResult : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    [ProtoMember(1, Name = @"security_id", IsRequired = true)]
    public string SecurityId { get; set; }

    [ProtoMember(2, Name = @"contributor_parameters")]
    public List<MetadataAdmin2.ContributorParameters> ContributorParameters { get; } = new List<MetadataAdmin2.ContributorParameters>();

  }

  [ProtoContract()]
  public class SetSecurityParameters : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    [ProtoMember(1, Name = @"security_id", IsRequired = true)]
    public string SecurityId { get; set; }

    /// <summary>
    /// Same element type as GetSecurityParametersResult.ContributorParameters, so groups read from
    /// one message can be added to this list directly.
    /// </summary>
    [ProtoMember(2, Name = @"contributor_parameters")]
    public List<MetadataAdmin2.ContributorParameters> ContributorParameters { get; } = new List<MetadataAdmin2.ContributorParameters>();

  }

  [ProtoContract()]
  public class SetSecurityParametersResult : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    [ProtoMember(1, Name = @"security_id", IsRequired = true)]
    public string SecurityId { get; set; }

    [ProtoMember(2, Name = @"contributor_parameters")]
    public List<MetadataAdmin2.ContributorParameters> ContributorParameters { get; } = new List<MetadataAdmin2.ContributorParameters>();

  }
}
