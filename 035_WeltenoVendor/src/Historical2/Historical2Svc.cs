/*
 * Defines the protobuf-net messages for a time-and-sales history exchange. A TimeAndSalesRequest
 * carries a request id, an optional request type and a nested TimeAndSalesParameters. A
 * TimeAndSalesReport carries a request id, a result code, quote and correction lists and several
 * flags. Each optional scalar keeps a nullable backing field, and protobuf-net finds its
 * ShouldSerialize and Reset pair by name, so an unset value and an explicit zero are told apart on
 * the wire. Codes and levels travel as plain uint fields; the nested enums only name the numbers
 * to cast to and from, and unknown fields read from a message are kept in the extension object and
 * written out again.
 */
using ProtoBuf;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using MarketData2;
using Shared1;

namespace Historical2
{
    #pragma warning disable CS1591, CS0612, CS3021, IDE1006
        [ProtoContract()]
        public class TimeAndSalesParameters : IExtensible
        {
              /// <summary>
              /// Holds any fields whose tags this contract does not declare; GetExtensionObject
              /// creates it only when createIfMissing is true, so a message with no unknown fields
              /// never allocates one.
              /// </summary>
              private IExtension __pbn__extensionData;
              IExtension IExtensible.GetExtensionObject(bool createIfMissing)
                  => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

              /// <summary>
              /// IsRequired makes protobuf-net write this field even when it is 0, so a contract id
              /// of 0 still appears on the wire.
              /// </summary>
              [ProtoMember(1, Name = @"contract_id", IsRequired = true, DataFormat = DataFormat.Default)]
              public uint ContractId { get; set; }

              /// <summary>
              /// Holds a Level number in a plain uint, so set it as
              /// (uint)Level.LevelTradesBbaVolumes, which sends 3; a number outside the enum, such
              /// as 2, is accepted and sent as it is.
              /// </summary>
              [ProtoMember(2, IsRequired = true, DataFormat = DataFormat.Default)]
              public uint level { get; set; }

              /// <summary>
              /// ZigZag maps signed values to unsigned ones before varint encoding (0 to 0, -1 to
              /// 1, 1 to 2), so a negative time stays short; changing the DataFormat changes the
              /// bytes and breaks readers of the existing format.
              /// </summary>
              [ProtoMember(3, Name = @"from_utc_time", IsRequired = true, DataFormat = DataFormat.ZigZag)]
              public long FromUtcTime { get; set; }

              /// <summary>
              /// Optional end of the range: reading it when unset yields 0, so only
              /// ShouldSerializeToUtcTime tells an absent end from an end of 0.
              /// </summary>
              [ProtoMember(4, Name = @"to_utc_time", DataFormat = DataFormat.ZigZag)]
              public long ToUtcTime
              {
                get => __pbn__ToUtcTime ?? default(long);
                set => __pbn__ToUtcTime = value;
              }
              /// <summary>
              /// protobuf-net calls this before writing tag 4; assigning 0 makes the backing field
              /// 0, so 0 is still written, while ResetToUtcTime sets it back to null and the tag is
              /// left out.
              /// </summary>
              public bool ShouldSerializeToUtcTime() => __pbn__ToUtcTime != null;
              public void ResetToUtcTime() => __pbn__ToUtcTime = null;
              private long? __pbn__ToUtcTime;

              /// <summary>
              /// Absent and false both read as false, but any value assigned through the setter,
              /// even false, is written.
              /// </summary>
              [ProtoMember(5, Name = @"include_off_market_trades")]
              public bool IncludeOffMarketTrades
              {
                get => __pbn__IncludeOffMarketTrades ?? default(bool);
                set => __pbn__IncludeOffMarketTrades = value;
              }
              public bool ShouldSerializeIncludeOffMarketTrades() => __pbn__IncludeOffMarketTrades != null;
              public void ResetIncludeOffMarketTrades() => __pbn__IncludeOffMarketTrades = null;
              private bool? __pbn__IncludeOffMarketTrades;

              [ProtoMember(6, Name = @"include_trade_attributes")]
              public bool IncludeTradeAttributes
              {
                get => __pbn__IncludeTradeAttributes ?? default(bool);
                set => __pbn__IncludeTradeAttributes = value;
              }
              public bool ShouldSerializeIncludeTradeAttributes() => __pbn__IncludeTradeAttributes != null;
              public void ResetIncludeTradeAttributes() => __pbn__IncludeTradeAttributes = null;
              private bool? __pbn__IncludeTradeAttributes;

            /// <summary>
            /// The level property is typed uint, not Level; this enum only names the two numbers 1
            /// and 3 that it is meant to hold.
            /// </summary>
            [ProtoContract()]
            public enum Level
            {
                [ProtoEnum(Name = @"LEVEL_TRADES")]
                LevelTrades = 1,
            
                [ProtoEnum(Name = @"LEVEL_TRADES_BBA_VOLUMES")]
                LevelTradesBbaVolumes = 3,
            }

        }
    
        [ProtoContract()]
        public class TimeAndSalesRequest : IExtensible
        {
              private IExtension __pbn__extensionData;
              IExtension IExtensible.GetExtensionObject(bool createIfMissing)
                  => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

              [ProtoMember(1, Name = @"request_id", IsRequired = true, DataFormat = DataFormat.Default)]
              public uint RequestId { get; set; }

              [ProtoMember(2, Name = @"time_and_sales_parameters")]
              public TimeAndSalesParameters TimeAndSalesParameters { get; set; }

              /// <summary>
              /// Optional; when never set it reads as 0, which matches no RequestType member, so
              /// ShouldSerializerequest_type is the way to tell an absent type from a sent one.
              /// </summary>
              [ProtoMember(3, DataFormat = DataFormat.Default)]
              public uint request_type
              {
                get => __pbn__request_type ?? default(uint);
                set => __pbn__request_type = value;
              }
              public bool ShouldSerializerequest_type() => __pbn__request_type != null;
              public void Resetrequest_type() => __pbn__request_type = null;
              private uint? __pbn__request_type;

            /// <summary>
            /// Drop is 3 here, while the RFQ subscription request's RequestType uses 2 for drop, so
            /// request_type must be cast with this class's enum.
            /// </summary>
            [ProtoContract()]
            public enum RequestType
            {
                [ProtoEnum(Name = @"REQUEST_TYPE_GET")]
                RequestTypeGet = 1,
            
                [ProtoEnum(Name = @"REQUEST_TYPE_DROP")]
                RequestTypeDrop = 3,
            }

        }
    
        [ProtoContract()]
        public class TimeAndSalesReport : IExtensible
        {
              private IExtension __pbn__extensionData;
              IExtension IExtensible.GetExtensionObject(bool createIfMissing)
                  => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

              [ProtoMember(1, Name = @"request_id", IsRequired = true, DataFormat = DataFormat.Default)]
              public uint RequestId { get; set; }

              /// <summary>
              /// Required like RequestId, so a success code of 0 is still written; compare it with
              /// (uint)ResultCode values, for example 104 for ResultCodeNotFound.
              /// </summary>
              [ProtoMember(2, IsRequired = true, DataFormat = DataFormat.Default)]
              public uint result_code { get; set; }

              /// <summary>
              /// No DataFormat, so this long is a plain varint and not ZigZag like FromUtcTime: a
              /// negative value takes ten bytes, and the two time fields do not share an encoding.
              /// </summary>
              [ProtoMember(4, Name = @"up_to_utc_time")]
              public long UpToUtcTime
              {
                get => __pbn__UpToUtcTime ?? default(long);
                set => __pbn__UpToUtcTime = value;
              }
              public bool ShouldSerializeUpToUtcTime() => __pbn__UpToUtcTime != null;
              public void ResetUpToUtcTime() => __pbn__UpToUtcTime = null;
              private long? __pbn__UpToUtcTime;

              /// <summary>
              /// The getter and DefaultValue(true) both give true when tag 5 is absent, so a report
              /// without it reads as complete; only an explicit false reads as not complete, and
              /// ResetIsReportComplete makes it read true again.
              /// </summary>
              [ProtoMember(5, Name = @"is_report_complete")]
              [global::System.ComponentModel.DefaultValue(true)]
              public bool IsReportComplete
              {
                get => __pbn__IsReportComplete ?? true;
                set => __pbn__IsReportComplete = value;
              }
              public bool ShouldSerializeIsReportComplete() => __pbn__IsReportComplete != null;
              public void ResetIsReportComplete() => __pbn__IsReportComplete = null;
              private bool? __pbn__IsReportComplete;

              [ProtoMember(6, Name = @"text_message")]
              [global::System.ComponentModel.DefaultValue("")]
              [global::System.Obsolete]
              public string TextMessage
              {
                get => __pbn__TextMessage ?? "";
                set => __pbn__TextMessage = value;
              }
              public bool ShouldSerializeTextMessage() => __pbn__TextMessage != null;
              public void ResetTextMessage() => __pbn__TextMessage = null;
              private string __pbn__TextMessage;

              /// <summary>
              /// Declared between tags 6 and 7; protobuf-net orders fields by tag number, so moving
              /// members around leaves the format alone but renumbering does not, and a null
              /// Details is not sent.
              /// </summary>
              [ProtoMember(11, Name = @"details")]
              public Text Details { get; set; }

              [ProtoMember(7, Name = @"truncated")]
              public bool Truncated
              {
                get => __pbn__Truncated ?? default(bool);
                set => __pbn__Truncated = value;
              }
              public bool ShouldSerializeTruncated() => __pbn__Truncated != null;
              public void ResetTruncated() => __pbn__Truncated = null;
              private bool? __pbn__Truncated;

              [ProtoMember(8, Name = @"off_market_trades_included")]
              public bool OffMarketTradesIncluded
              {
                get => __pbn__OffMarketTradesIncluded ?? default(bool);
                set => __pbn__OffMarketTradesIncluded = value;
              }
              public bool ShouldSerializeOffMarketTradesIncluded() => __pbn__OffMarketTradesIncluded != null;
              public void ResetOffMarketTradesIncluded() => __pbn__OffMarketTradesIncluded = null;
              private bool? __pbn__OffMarketTradesIncluded;

              [ProtoMember(9, Name = @"trade_attributes_included")]
              public bool TradeAttributesIncluded
              {
                get => __pbn__TradeAttributesIncluded ?? default(bool);
                set => __pbn__TradeAttributesIncluded = value;
              }
              public bool ShouldSerializeTradeAttributesIncluded() => __pbn__TradeAttributesIncluded != null;
              public void ResetTradeAttributesIncluded() => __pbn__TradeAttributesIncluded = null;
              private bool? __pbn__TradeAttributesIncluded;

            /// <summary>
            /// Get-only and created with the object, so it is never null; protobuf-net appends each
            /// decoded Quote to it, and an empty list writes nothing.
            /// </summary>
            [ProtoMember(3, Name = @"quotes")]
            public List<Quote> Quotes { get; } = new List<Quote>();

            /// <summary>
            /// Same Quote type as Quotes but tag 10, so each entry lands in whichever list its tag
            /// names.
            /// </summary>
            [ProtoMember(10, Name = @"corrections")]
            public List<Quote> Corrections { get; } = new List<Quote>();

            /// <summary>
            /// Names the numbers stored in result_code: success is 0, and the failure codes start
            /// at 101.
            /// </summary>
            [ProtoContract()]
            public enum ResultCode
            {
                [ProtoEnum(Name = @"RESULT_CODE_SUCCESS")]
                ResultCodeSuccess = 0,
            
                [ProtoEnum(Name = @"RESULT_CODE_DROPPED")]
                ResultCodeDropped = 2,
            
                [ProtoEnum(Name = @"RESULT_CODE_DISCONNECTED")]
                ResultCodeDisconnected = 4,
            
                [ProtoEnum(Name = @"RESULT_CODE_FAILURE")]
                ResultCodeFailure = 101,
            
                [ProtoEnum(Name = @"RESULT_CODE_ACCESS_DENIED")]
                ResultCodeAccessDenied = 103,
            
                [ProtoEnum(Name = @"RESULT_CODE_NOT_FOUND")]
                ResultCodeNotFound = 104,
            
                [ProtoEnum(Name = @"RESULT_CODE_OUTSIDE_ALLOWED_RANGE")]
                ResultCodeOutsideAllowedRange = 105,
            
                [ProtoEnum(Name = @"RESULT_CODE_ACTIVE_REQUESTS_LIMIT_VIOLATION")]
                ResultCodeActiveRequestsLimitViolation = 106,
            
                [ProtoEnum(Name = @"RESULT_CODE_REQUEST_RATE_LIMIT_VIOLATION")]
                ResultCodeRequestRateLimitViolation = 107,
            
                [ProtoEnum(Name = @"RESULT_CODE_NOT_SUPPORTED")]
                ResultCodeNotSupported = 110,
            
                [ProtoEnum(Name = @"RESULT_CODE_INVALID_PARAMS")]
                ResultCodeInvalidParams = 111,

                // codes the vendor's time-and-sales handler names (QUAREVIAVendor.History.cs), absent here
                ResultCodeInvalidConnectionType = 112,
                /// <summary>
                /// Has no ProtoEnum attribute but is still an ordinary member:
                /// (uint)ResultCodeInvalidSymbology is 113 and matches a result_code of 113.
                /// </summary>
                ResultCodeInvalidSymbology = 113,
                ResultCodeSessionLimitViolation = 114,
            }

        }
    
    #pragma warning restore CS1591, CS0612, CS3021, IDE1006
}
