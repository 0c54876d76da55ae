/*
 * Defines protobuf-net messages for option calculation reports and for subscriptions to requests
 * for quotation. OptionCalculationReport carries a status, calculation inputs and a list of
 * OptionCalculationValues. RFQSubscriptionRequest carries a request id and a subscribe or drop
 * type, and RFQSubscriptionReport carries a status, an optional contract id and a list of Rfq
 * entries. Every scalar is optional, with a nullable backing field and a ShouldSerialize/Reset
 * pair that tells unset from 0. Status and request-type fields are plain uint values; the nested
 * enums only name the numbers, and the two StatusCode enums number some names differently.
 */
using ProtoBuf;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using Shared1;

namespace MarketData2
{
    #pragma warning disable CS1591, CS0612, CS3021, IDE1006
        [ProtoContract()]
        public class OptionCalculationReport : IExtensible
        {
              private IExtension __pbn__extensionData;
              IExtension IExtensible.GetExtensionObject(bool createIfMissing)
                  => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

              /// <summary>
              /// Unlike the time-and-sales request id, this one is optional: an unset id reads as 0
              /// and is not written, and ShouldSerializeRequestId tells the two cases apart.
              /// </summary>
              [ProtoMember(1, Name = @"request_id", DataFormat = DataFormat.Default)]
              public uint RequestId
              {
                get => __pbn__RequestId ?? default(uint);
                set => __pbn__RequestId = value;
              }
              public bool ShouldSerializeRequestId() => __pbn__RequestId != null;
              public void ResetRequestId() => __pbn__RequestId = null;
              private uint? __pbn__RequestId;

              /// <summary>
              /// Holds a StatusCode number in a uint; compare it with
              /// (uint)StatusCode.StatusCodeUpdate, which is 3. An unset code reads as 0, which no
              /// StatusCode member uses.
              /// </summary>
              [ProtoMember(2, DataFormat = DataFormat.Default)]
              public uint status_code
              {
                get => __pbn__status_code ?? default(uint);
                set => __pbn__status_code = value;
              }
              public bool ShouldSerializestatus_code() => __pbn__status_code != null;
              public void Resetstatus_code() => __pbn__status_code = null;
              private uint? __pbn__status_code;

              /// <summary>
              /// An explicit DataFormat.Default means a plain varint for this long, unlike the
              /// ZigZag ScaledUnderlyingPrice below, so a negative value here costs ten bytes.
              /// </summary>
              [ProtoMember(3, Name = @"up_to_utc_time", DataFormat = DataFormat.Default)]
              public long UpToUtcTime
              {
                get => __pbn__UpToUtcTime ?? default(long);
                set => __pbn__UpToUtcTime = value;
              }
              public bool ShouldSerializeUpToUtcTime() => __pbn__UpToUtcTime != null;
              public void ResetUpToUtcTime() => __pbn__UpToUtcTime = null;
              private long? __pbn__UpToUtcTime;

              /// <summary>
              /// Written as a fixed 8-byte double when set; 0 and absent both read as 0.
              /// </summary>
              [ProtoMember(4, Name = @"interest_rate")]
              public double InterestRate
              {
                get => __pbn__InterestRate ?? default(double);
                set => __pbn__InterestRate = value;
              }
              public bool ShouldSerializeInterestRate() => __pbn__InterestRate != null;
              public void ResetInterestRate() => __pbn__InterestRate = null;
              private double? __pbn__InterestRate;

              /// <summary>
              /// ZigZag keeps small values of either sign short; for example, -3 becomes 5 before
              /// varint encoding.
              /// </summary>
              [ProtoMember(5, Name = @"scaled_underlying_price", DataFormat = DataFormat.ZigZag)]
              public long ScaledUnderlyingPrice
              {
                get => __pbn__ScaledUnderlyingPrice ?? default(long);
                set => __pbn__ScaledUnderlyingPrice = value;
              }
              public bool ShouldSerializeScaledUnderlyingPrice() => __pbn__ScaledUnderlyingPrice != null;
              public void ResetScaledUnderlyingPrice() => __pbn__ScaledUnderlyingPrice = null;
              private long? __pbn__ScaledUnderlyingPrice;

              [ProtoMember(7, Name = @"details")]
              public Text Details { get; set; }

              /// <summary>
              /// Reads true when not sent, through both the getter and DefaultValue(true); only an
              /// explicit false reads as not complete.
              /// </summary>
              [ProtoMember(8, Name = @"is_report_complete")]
              [global::System.ComponentModel.DefaultValue(true)]
              public bool IsReportComplete
              {
                get => __pbn__IsReportComplete ?? true;
                set => __pbn__IsReportComplete = value;
              }
              public bool ShouldSerializeIsReportComplete() => __pbn__IsReportComplete != null;
              public void ResetIsReportComplete() => __pbn__IsReportComplete = null;
              private bool? __pbn__IsReportComplete;

            /// <summary>
            /// Tag 6, although declared after tag 8; protobuf-net orders fields by tag, not member
            /// order. The list is get-only and never null, decoded entries are appended, and an
            /// empty list writes nothing.
            /// </summary>
            [ProtoMember(6, Name = @"values")]
            public List<OptionCalculationValues> Values { get; } = new List<OptionCalculationValues>();

            /// <summary>
            /// Matches RFQSubscriptionReport.StatusCode only up to 103: here 104 is the
            /// subscription limit and 105 the request rate limit.
            /// </summary>
            [ProtoContract()]
            public enum StatusCode
            {
                [ProtoEnum(Name = @"STATUS_CODE_SUBSCRIBED")]
                StatusCodeSubscribed = 1,
            
                [ProtoEnum(Name = @"STATUS_CODE_DROPPED")]
                StatusCodeDropped = 2,
            
                [ProtoEnum(Name = @"STATUS_CODE_UPDATE")]
                StatusCodeUpdate = 3,
            
                [ProtoEnum(Name = @"STATUS_CODE_DISCONNECTED")]
                StatusCodeDisconnected = 4,
            
                [ProtoEnum(Name = @"STATUS_CODE_FAILURE")]
                StatusCodeFailure = 101,
            
                [ProtoEnum(Name = @"STATUS_CODE_INVALID_PARAMS")]
                StatusCodeInvalidParams = 102,
            
                [ProtoEnum(Name = @"STATUS_CODE_ACCESS_DENIED")]
                StatusCodeAccessDenied = 103,
            
                [ProtoEnum(Name = @"STATUS_CODE_SUBSCRIPTION_LIMIT_VIOLATION")]
                StatusCodeSubscriptionLimitViolation = 104,
            
                [ProtoEnum(Name = @"STATUS_CODE_REQUEST_RATE_LIMIT_VIOLATION")]
                StatusCodeRequestRateLimitViolation = 105,
            
                [ProtoEnum(Name = @"STATUS_CODE_DELETED")]
                StatusCodeDeleted = 106,
            
                [ProtoEnum(Name = @"STATUS_CODE_CONTRIBUTOR_REQUIRED")]
                StatusCodeContributorRequired = 107,
            }

        }
    
        [ProtoContract()]
        public class RFQSubscriptionRequest : IExtensible
        {
              private IExtension __pbn__extensionData;
              IExtension IExtensible.GetExtensionObject(bool createIfMissing)
                  => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

              /// <summary>
              /// Optional, like every scalar in this contract, so a request whose id was never set
              /// omits tag 1.
              /// </summary>
              [ProtoMember(1, Name = @"request_id", DataFormat = DataFormat.Default)]
              public uint RequestId
              {
                get => __pbn__RequestId ?? default(uint);
                set => __pbn__RequestId = value;
              }
              public bool ShouldSerializeRequestId() => __pbn__RequestId != null;
              public void ResetRequestId() => __pbn__RequestId = null;
              private uint? __pbn__RequestId;

              /// <summary>
              /// Holds a RequestType number: (uint)RequestType.RequestTypeDrop sends 2, while
              /// TimeAndSalesRequest uses 3 for drop, so cast each field with its own class's enum.
              /// </summary>
              [ProtoMember(2, DataFormat = DataFormat.Default)]
              public uint request_type
              {
                get => __pbn__request_type ?? default(uint);
                set => __pbn__request_type = value;
              }
              public bool ShouldSerializerequest_type() => __pbn__request_type != null;
              public void Resetrequest_type() => __pbn__request_type = null;
              private uint? __pbn__request_type;

            [ProtoContract()]
            public enum RequestType
            {
                [ProtoEnum(Name = @"REQUEST_TYPE_SUBSCRIBE")]
                RequestTypeSubscribe = 1,
            
                [ProtoEnum(Name = @"REQUEST_TYPE_DROP")]
                RequestTypeDrop = 2,
            }

        }
    
        [ProtoContract()]
        public class RFQSubscriptionReport : IExtensible
        {
              private IExtension __pbn__extensionData;
              IExtension IExtensible.GetExtensionObject(bool createIfMissing)
                  => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

              [ProtoMember(1, Name = @"request_id", DataFormat = DataFormat.Default)]
              public uint RequestId
              {
                get => __pbn__RequestId ?? default(uint);
                set => __pbn__RequestId = value;
              }
              public bool ShouldSerializeRequestId() => __pbn__RequestId != null;
              public void ResetRequestId() => __pbn__RequestId = null;
              private uint? __pbn__RequestId;

              [ProtoMember(2, DataFormat = DataFormat.Default)]
              public uint status_code
              {
                get => __pbn__status_code ?? default(uint);
                set => __pbn__status_code = value;
              }
              public bool ShouldSerializestatus_code() => __pbn__status_code != null;
              public void Resetstatus_code() => __pbn__status_code = null;
              private uint? __pbn__status_code;

              /// <summary>
              /// A null Details is not sent.
              /// </summary>
              [ProtoMember(3, Name = @"details")]
              public Text Details { get; set; }

              /// <summary>
              /// A report without tag 4 reads ContractId as 0, so ShouldSerializeContractId tells
              /// whether a contract was named.
              /// </summary>
              [ProtoMember(4, Name = @"contract_id", DataFormat = DataFormat.Default)]
              public uint ContractId
              {
                get => __pbn__ContractId ?? default(uint);
                set => __pbn__ContractId = value;
              }
              public bool ShouldSerializeContractId() => __pbn__ContractId != null;
              public void ResetContractId() => __pbn__ContractId = null;
              private uint? __pbn__ContractId;

            /// <summary>
            /// Get-only list created with the report, so it is never null; each decoded Rfq is
            /// appended, and an empty list writes no tag 5.
            /// </summary>
            [ProtoMember(5, Name = @"requests_for_quotation")]
            public List<Rfq> RequestsForQuotations { get; } = new List<Rfq>();

            /// <summary>
            /// Here 103 is the request rate limit, 104 not found, 105 the subscription limit and
            /// 106 access denied, so a status_code of 104 means not found in this report but a
            /// subscription limit in an OptionCalculationReport.
            /// </summary>
            [ProtoContract()]
            public enum StatusCode
            {
                [ProtoEnum(Name = @"STATUS_CODE_SUBSCRIBED")]
                StatusCodeSubscribed = 1,
            
                [ProtoEnum(Name = @"STATUS_CODE_DROPPED")]
                StatusCodeDropped = 2,
            
                [ProtoEnum(Name = @"STATUS_CODE_UPDATE")]
                StatusCodeUpdate = 3,
            
                [ProtoEnum(Name = @"STATUS_CODE_DISCONNECTED")]
                StatusCodeDisconnected = 4,
            
                [ProtoEnum(Name = @"STATUS_CODE_FAILURE")]
                StatusCodeFailure = 101,
            
                [ProtoEnum(Name = @"STATUS_CODE_INVALID_PARAMS")]
                StatusCodeInvalidParams = 102,
            
                [ProtoEnum(Name = @"STATUS_CODE_REQUEST_RATE_LIMIT_VIOLATION")]
                StatusCodeRequestRateLimitViolation = 103,
            
                /// <summary>
                /// Declared before 104; member order in an enum has no effect, only the assigned
                /// number travels in status_code.
                /// </summary>
                [ProtoEnum(Name = @"STATUS_CODE_SUBSCRIPTION_LIMIT_VIOLATION")]
                StatusCodeSubscriptionLimitViolation = 105,
            
                [ProtoEnum(Name = @"STATUS_CODE_NOT_FOUND")]
                StatusCodeNotFound = 104,
            
                [ProtoEnum(Name = @"STATUS_CODE_ACCESS_DENIED")]
                StatusCodeAccessDenied = 106,
            }

        }
    
    #pragma warning restore CS1591, CS0612, CS3021, IDE1006
}
