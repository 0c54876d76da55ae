/*
 * Defines protobuf-net message contracts for market data: order-book entry changes, requests for
 * quote with their reports, market trading state, and option-calculation requests with their
 * results. Each class keeps its scalar fields in nullable private fields, so a field that was
 * never set or received can be told apart from one holding zero, false or an empty string. The
 * public property hides this by returning the default, a matching ShouldSerialize method lets the
 * serializer write the field only when it is present, and a Reset method clears it. Every class
 * implements IExtensible, so unknown fields read from the wire are kept and written back out.
 * Messages nest: MarketState holds a TradingState and a list of ExchangeSpecificMarketState, and
 * OptionCalculationRequest holds an OptionCalculationParameters.
 */
namespace MarketData2
{
    /// <summary>
    /// Carries one order-book entry keyed by DetailedDomOrderId, with the raw operation value whose
    /// known values are in the nested Operation enum. Field numbers in use are 1, 2, 3, 5, 7, 8 and
    /// 9, and 4 and 6 are taken by no member. Any member added later needs a number not already
    /// used, because numbers alone identify fields on the wire.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class DetailedDOMOrder : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Holds unknown fields captured during deserialization so they survive a read and rewrite.
        /// It stays null until GetExtensionObject is called with createIfMissing set to true.
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;
        /// <summary>
        /// Null means the field was absent. The operation getter turns null into 0, and
        /// ShouldSerializeoperation reports whether a value was actually set.
        /// </summary>
        private uint? __pbn__operation;
        private uint? __pbn__OrderIndex;
        private ulong? __pbn__ScaledVolume;
        private bool? __pbn__Implied;
        private int? __pbn__ContributorId;

        /// <summary>
        /// Implemented explicitly, so the extension store is reached only through the IExtensible
        /// interface and not as a public member. protobuf-net calls it while reading and writing.
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// A plain auto-property with no presence field and no ShouldSerialize method. The contract
        /// marks it required, so it is expected on every message of this type, and a null reference
        /// is its only "unset" state.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"detailed_dom_order_id", IsRequired = true)]
        public string DetailedDomOrderId { get; set; }

        /// <summary>
        /// Stored as uint rather than as Operation, so a value outside the enum, for example 7,
        /// still round-trips unchanged. Cast to Operation to compare. Because OperationInsert is 0,
        /// an absent field also reads as insert, and ShouldSerializeoperation is the only way to
        /// tell the two apart.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2)]
        public uint operation
        {
            get => __pbn__operation.GetValueOrDefault();
            set => __pbn__operation = value;
        }

        /// <summary>
        /// protobuf-net finds this method by name: "ShouldSerialize" followed by the exact property
        /// name. Renaming the property without also renaming this method and Resetoperation
        /// silently disables conditional writing. Setting operation to 0 still makes this return
        /// true, so the 0 is written.
        /// </summary>
        public bool ShouldSerializeoperation() => __pbn__operation != null;
        public void Resetoperation() => __pbn__operation = null;

        [global::ProtoBuf.ProtoMember(3, Name = @"order_index")]
        public uint OrderIndex
        {
            get => __pbn__OrderIndex.GetValueOrDefault();
            set => __pbn__OrderIndex = value;
        }

        public bool ShouldSerializeOrderIndex() => __pbn__OrderIndex != null;
        public void ResetOrderIndex() => __pbn__OrderIndex = null;

        /// <summary>
        /// ObsoleteAttribute makes each use of ScaledVolume in code raise a compiler warning, but
        /// the member still serializes under number 5 whenever it is set. It is a separate field
        /// from Volume at number 7, and nothing in this class keeps the two in step.
        /// </summary>
        [global::System.ObsoleteAttribute]
        [global::ProtoBuf.ProtoMember(5, Name = @"scaled_volume")]
        public ulong ScaledVolume
        {
            get => __pbn__ScaledVolume.GetValueOrDefault();
            set => __pbn__ScaledVolume = value;
        }

        public bool ShouldSerializeScaledVolume() => __pbn__ScaledVolume != null;
        public void ResetScaledVolume() => __pbn__ScaledVolume = null;

        /// <summary>
        /// Message-typed members have no presence field. A null reference is left out of the
        /// output, and a received value fills in a new instance.
        /// </summary>
        [global::ProtoBuf.ProtoMember(7, Name = @"volume")]
        public Quarevia.Decimal Volume { get; set; }

        [global::ProtoBuf.ProtoMember(8, Name = @"implied")]
        public bool Implied
        {
            get => __pbn__Implied.GetValueOrDefault();
            set => __pbn__Implied = value;
        }

        public bool ShouldSerializeImplied() => __pbn__Implied != null;
        public void ResetImplied() => __pbn__Implied = null;

        /// <summary>
        /// ZigZag maps signed values to unsigned ones before varint encoding (0→0, -1→1, 1→2,
        /// -2→3). This makes a contributor id of -1 take one byte instead of the ten a plain varint
        /// uses for a negative int. Both sides must agree on this format, because changing it
        /// changes what the field's bytes mean.
        /// </summary>
        [global::ProtoBuf.ProtoMember(9, Name = @"contributor_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int ContributorId
        {
            get => __pbn__ContributorId.GetValueOrDefault();
            set => __pbn__ContributorId = value;
        }

        public bool ShouldSerializeContributorId() => __pbn__ContributorId != null;
        public void ResetContributorId() => __pbn__ContributorId = null;

        /// <summary>
        /// Names the values carried by the uint operation field. No field in the class has this
        /// type, so adding a member here needs no change to the field.
        /// </summary>
        [global::ProtoBuf.ProtoContract()]
        public enum Operation
        {
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATION_INSERT")]
            OperationInsert = 0,
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATION_REMOVE")]
            OperationRemove = 1,
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATION_MODIFY")]
            OperationModify = 2,
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATION_MOVE_FROM_PRICE")]
            OperationMoveFromPrice = 3,
            [global::ProtoBuf.ProtoEnum(Name = @"OPERATION_MOVE_TO_PRICE")]
            OperationMoveToPrice = 4
        }

    }

    /// <summary>
    /// The contract name RFQ differs from the C# class name. It affects schema output, while the
    /// binary layout depends only on the field numbers.
    /// </summary>
    [global::ProtoBuf.ProtoContract(Name = @"RFQ")]
    public class Rfq : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private string __pbn__ExchangeRequestId;
        private uint? __pbn__side;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// The getter turns a null store into "", so readers never see null.
        /// ShouldSerializeExchangeRequestId checks the store and not the getter, which means an
        /// explicitly set "" is written while null is not.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"exchange_request_id")]
        [global::System.ComponentModel.DefaultValue("")]
        public string ExchangeRequestId
        {
            get => __pbn__ExchangeRequestId ?? "";
            set => __pbn__ExchangeRequestId = value;
        }

        public bool ShouldSerializeExchangeRequestId() => __pbn__ExchangeRequestId != null;
        public void ResetExchangeRequestId() => __pbn__ExchangeRequestId = null;

        /// <summary>
        /// The WellKnown format writes the DateTime as a google.protobuf.Timestamp, seconds and
        /// nanoseconds since the Unix epoch. The nullable type serves as its own presence flag, and
        /// null is left out.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public global::System.DateTime? UtcTimestamp { get; set; }

        /// <summary>
        /// A raw uint whose known values are listed in Side. An absent field reads as 0, which
        /// equals SideAny, so check ShouldSerializeside when "not sent" must differ from "any".
        /// </summary>
        [global::ProtoBuf.ProtoMember(3)]
        public uint side
        {
            get => __pbn__side.GetValueOrDefault();
            set => __pbn__side = value;
        }
        public bool ShouldSerializeside() => __pbn__side != null;
        public void Resetside() => __pbn__side = null;

        /// <summary>
        /// Left out of the output when null. This type has no presence flag besides the reference
        /// itself.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, Name = @"volume")]
        public Quarevia.Decimal Volume { get; set; }

        /// <summary>
        /// Uses the same Timestamp encoding as UtcTimestamp. Null means no expiration value was
        /// sent or set.
        /// </summary>
        [global::ProtoBuf.ProtoMember(5, Name = @"expiration_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public global::System.DateTime? ExpirationUtcTimestamp { get; set; }

        [global::ProtoBuf.ProtoContract()]
        public enum Side
        {
            [global::ProtoBuf.ProtoEnum(Name = @"SIDE_ANY")]
            SideAny = 0,
            [global::ProtoBuf.ProtoEnum(Name = @"SIDE_BID")]
            SideBid = 1,
            [global::ProtoBuf.ProtoEnum(Name = @"SIDE_ASK")]
            SideAsk = 2,
            [global::ProtoBuf.ProtoEnum(Name = @"SIDE_CROSS")]
            SideCross = 3
        }

    }

    /// <summary>
    /// Carries a request identified by ClientRequestId at number 1, and RFQReport also carries a
    /// ClientRequestId at number 1. Account and side use signed ZigZag and raw unsigned encodings
    /// respectively.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class RFQRequest : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private uint? __pbn__ClientRequestId;
        private int? __pbn__AccountId;
        private uint? __pbn__ContractId;
        private bool? __pbn__IsManual;
        private uint? __pbn__Side;
        private uint? __pbn__ClientRegulatoryAlgorithmId;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Absent and 0 both read as 0 here. ShouldSerializeClientRequestId distinguishes them.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"client_request_id")]
        public uint ClientRequestId
        {
            get => __pbn__ClientRequestId.GetValueOrDefault();
            set => __pbn__ClientRequestId = value;
        }
        public bool ShouldSerializeClientRequestId() => __pbn__ClientRequestId != null;
        public void ResetClientRequestId() => __pbn__ClientRequestId = null;

        /// <summary>
        /// A ZigZag-encoded signed id. For example, an AccountId of 5 goes on the wire as 10, and
        /// -5 goes as 9.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId
        {
            get => __pbn__AccountId.GetValueOrDefault();
            set => __pbn__AccountId = value;
        }

        public bool ShouldSerializeAccountId() => __pbn__AccountId != null;
        public void ResetAccountId() => __pbn__AccountId = null;

        [global::ProtoBuf.ProtoMember(3, Name = @"contract_id")]
        public uint ContractId
        {
            get => __pbn__ContractId.GetValueOrDefault();
            set => __pbn__ContractId = value;
        }
        public bool ShouldSerializeContractId() => __pbn__ContractId != null;
        public void ResetContractId() => __pbn__ContractId = null;

        /// <summary>
        /// Absent and false read the same. Use ShouldSerializeIsManual when the difference matters.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, Name = @"is_manual")]
        public bool IsManual
        {
            get => __pbn__IsManual.GetValueOrDefault();
            set => __pbn__IsManual = value;
        }

        public bool ShouldSerializeIsManual() => __pbn__IsManual != null;
        public void ResetIsManual() => __pbn__IsManual = null;

        /// <summary>
        /// Unlike Rfq.side, this property is capitalised and no enum is nested in this class for
        /// its values. ShouldSerializeSide and ResetSide must keep the capital S to stay matched by
        /// name.
        /// </summary>
        [global::ProtoBuf.ProtoMember(5, Name = @"side")]
        public uint Side
        {
            get => __pbn__Side.GetValueOrDefault();
            set => __pbn__Side = value;
        }

        public bool ShouldSerializeSide() => __pbn__Side != null;
        public void ResetSide() => __pbn__Side = null;

        /// <summary>
        /// A message-typed size value with no presence field. A null reference is left out when
        /// writing.
        /// </summary>
        [global::ProtoBuf.ProtoMember(6, Name = @"size")]
        public Quarevia.Decimal Size { get; set; }

        /// <summary>
        /// A Timestamp-encoded value at number 7, separate from ExpirationUtcTimestamp at number 9.
        /// Each is left out when null.
        /// </summary>
        [global::ProtoBuf.ProtoMember(7, Name = @"execution_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public global::System.DateTime? ExecutionUtcTimestamp { get; set; }

        /// <summary>
        /// An absent field reads as 0. Only ShouldSerializeClientRegulatoryAlgorithmId shows
        /// whether a value was set.
        /// </summary>
        [global::ProtoBuf.ProtoMember(8, Name = @"client_regulatory_algorithm_id")]
        public uint ClientRegulatoryAlgorithmId
        {
            get => __pbn__ClientRegulatoryAlgorithmId.GetValueOrDefault();
            set => __pbn__ClientRegulatoryAlgorithmId = value;
        }
        public bool ShouldSerializeClientRegulatoryAlgorithmId() => __pbn__ClientRegulatoryAlgorithmId != null;
        public void ResetClientRegulatoryAlgorithmId() => __pbn__ClientRegulatoryAlgorithmId = null;

        [global::ProtoBuf.ProtoMember(9, Name = @"expiration_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public global::System.DateTime? ExpirationUtcTimestamp { get; set; }
    }

    /// <summary>
    /// Carries the outcome for a request, keyed by ClientRequestId and ExchangeRequestId, with a
    /// raw status value whose known codes are listed in StatusCode.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class RFQReport : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private uint? __pbn__ClientRequestId;
        private string __pbn__ExchangeRequestId;
        private uint? __pbn__status_code;
        private uint? __pbn__EffectiveRegulatoryAlgorithmId;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1, Name = @"client_request_id")]
        public uint ClientRequestId
        {
            get => __pbn__ClientRequestId.GetValueOrDefault();
            set => __pbn__ClientRequestId = value;
        }
        public bool ShouldSerializeClientRequestId() => __pbn__ClientRequestId != null;
        public void ResetClientRequestId() => __pbn__ClientRequestId = null;

        [global::ProtoBuf.ProtoMember(2, Name = @"exchange_request_id")]
        [global::System.ComponentModel.DefaultValue("")]
        public string ExchangeRequestId
        {
            get => __pbn__ExchangeRequestId ?? "";
            set => __pbn__ExchangeRequestId = value;
        }

        public bool ShouldSerializeExchangeRequestId() => __pbn__ExchangeRequestId != null;
        public void ResetExchangeRequestId() => __pbn__ExchangeRequestId = null;

        /// <summary>
        /// An absent field reads as 0, the same value as StatusCodeSuccess. A report that omits
        /// status_code therefore looks successful through the getter, so check
        /// ShouldSerializestatus_code first when that matters.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3)]
        public uint status_code
        {
            get => __pbn__status_code.GetValueOrDefault();
            set => __pbn__status_code = value;
        }
        public bool ShouldSerializestatus_code() => __pbn__status_code != null;
        public void Resetstatus_code() => __pbn__status_code = null;

        /// <summary>
        /// A message-typed member that is left out when null.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, Name = @"details")]
        public Shared1.Text Details { get; set; }

        /// <summary>
        /// An absent field reads as 0. ShouldSerializeEffectiveRegulatoryAlgorithmId reports
        /// whether the field was present.
        /// </summary>
        [global::ProtoBuf.ProtoMember(5, Name = @"effective_regulatory_algorithm_id")]
        public uint EffectiveRegulatoryAlgorithmId
        {
            get => __pbn__EffectiveRegulatoryAlgorithmId.GetValueOrDefault();
            set => __pbn__EffectiveRegulatoryAlgorithmId = value;
        }

        public bool ShouldSerializeEffectiveRegulatoryAlgorithmId() => __pbn__EffectiveRegulatoryAlgorithmId != null;
        public void ResetEffectiveRegulatoryAlgorithmId() => __pbn__EffectiveRegulatoryAlgorithmId = null;

        /// <summary>
        /// The known codes are 0 and 101 through 103, so 1 through 100 have no name. Casting any
        /// other uint to StatusCode produces an unnamed enum value rather than an error.
        /// </summary>
        [global::ProtoBuf.ProtoContract()]
        public enum StatusCode
        {
            [global::ProtoBuf.ProtoEnum(Name = @"STATUS_CODE_SUCCESS")]
            StatusCodeSuccess = 0,
            [global::ProtoBuf.ProtoEnum(Name = @"STATUS_CODE_FAILURE")]
            StatusCodeFailure = 101,
            [global::ProtoBuf.ProtoEnum(Name = @"STATUS_CODE_INVALID_PARAMS")]
            StatusCodeInvalidParams = 102,
            [global::ProtoBuf.ProtoEnum(Name = @"STATUS_CODE_NOT_SUPPORTED_FOR_CONTRACT")]
            StatusCodeNotSupportedForContract = 103
        }
    }

    /// <summary>
    /// Members are declared in the order 1, 3, 2. Declaration order does not matter, because
    /// protobuf-net writes fields in field-number order.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class MarketState : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private bool? __pbn__IsSnapshot;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// A nested message that is left out when null. A reader must check for null before reading
        /// its flags.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"trading_state")]
        public TradingState TradingState { get; set; }

        /// <summary>
        /// Absent and false read the same. ShouldSerializeIsSnapshot tells "not sent" from an
        /// explicit false.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, Name = @"is_snapshot")]
        public bool IsSnapshot
        {
            get => __pbn__IsSnapshot.GetValueOrDefault();
            set => __pbn__IsSnapshot = value;
        }
        public bool ShouldSerializeIsSnapshot() => __pbn__IsSnapshot != null;
        public void ResetIsSnapshot() => __pbn__IsSnapshot = null;

        /// <summary>
        /// Getter-only and created with the object, so it is never null. Each received entry is
        /// appended, which means deserializing into an instance that already has entries adds to
        /// them. An empty list writes nothing.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"exchange_specifics")]
        public global::System.Collections.Generic.List<ExchangeSpecificMarketState> ExchangeSpecifics { get; } = new global::System.Collections.Generic.List<ExchangeSpecificMarketState>();

    }

    /// <summary>
    /// Holds a raw exchange state value plus four permission flags. Each flag has its own presence
    /// tracking.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class TradingState : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private uint? __pbn__exchange_state;
        private bool? __pbn__AllowPlaceOrder;
        private bool? __pbn__AllowCancelOrder;
        private bool? __pbn__AllowModifyOrder;
        private bool? __pbn__MatchingEnabled;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// ExchangeState starts at 1, so the 0 returned for an absent field matches no named
        /// member. Casting it yields an unnamed value that switch statements need to handle.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1)]
        public uint exchange_state
        {
            get => __pbn__exchange_state.GetValueOrDefault();
            set => __pbn__exchange_state = value;
        }
        public bool ShouldSerializeexchange_state() => __pbn__exchange_state != null;
        public void Resetexchange_state() => __pbn__exchange_state = null;

        /// <summary>
        /// Absent and false read the same here and in the next three flags. The ShouldSerialize
        /// method is the only way to tell "not sent" from "not allowed".
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"allow_place_order")]
        public bool AllowPlaceOrder
        {
            get => __pbn__AllowPlaceOrder.GetValueOrDefault();
            set => __pbn__AllowPlaceOrder = value;
        }
        public bool ShouldSerializeAllowPlaceOrder() => __pbn__AllowPlaceOrder != null;
        public void ResetAllowPlaceOrder() => __pbn__AllowPlaceOrder = null;

        [global::ProtoBuf.ProtoMember(3, Name = @"allow_cancel_order")]
        public bool AllowCancelOrder
        {
            get => __pbn__AllowCancelOrder.GetValueOrDefault();
            set => __pbn__AllowCancelOrder = value;
        }
        public bool ShouldSerializeAllowCancelOrder() => __pbn__AllowCancelOrder != null;
        public void ResetAllowCancelOrder() => __pbn__AllowCancelOrder = null;

        [global::ProtoBuf.ProtoMember(4, Name = @"allow_modify_order")]
        public bool AllowModifyOrder
        {
            get => __pbn__AllowModifyOrder.GetValueOrDefault();
            set => __pbn__AllowModifyOrder = value;
        }
        public bool ShouldSerializeAllowModifyOrder() => __pbn__AllowModifyOrder != null;
        public void ResetAllowModifyOrder() => __pbn__AllowModifyOrder = null;

        [global::ProtoBuf.ProtoMember(5, Name = @"matching_enabled")]
        public bool MatchingEnabled
        {
            get => __pbn__MatchingEnabled.GetValueOrDefault();
            set => __pbn__MatchingEnabled = value;
        }
        public bool ShouldSerializeMatchingEnabled() => __pbn__MatchingEnabled != null;
        public void ResetMatchingEnabled() => __pbn__MatchingEnabled = null;

        /// <summary>
        /// Values 1 through 5. No member is defined for 0, which is what an unset exchange_state
        /// reads as.
        /// </summary>
        [global::ProtoBuf.ProtoContract()]
        public enum ExchangeState
        {
            [global::ProtoBuf.ProtoEnum(Name = @"EXCHANGE_STATE_PRE_OPEN")]
            ExchangeStatePreOpen = 1,
            [global::ProtoBuf.ProtoEnum(Name = @"EXCHANGE_STATE_OPEN")]
            ExchangeStateOpen = 2,
            [global::ProtoBuf.ProtoEnum(Name = @"EXCHANGE_STATE_CLOSED")]
            ExchangeStateClosed = 3,
            [global::ProtoBuf.ProtoEnum(Name = @"EXCHANGE_STATE_HALTED")]
            ExchangeStateHalted = 4,
            [global::ProtoBuf.ProtoEnum(Name = @"EXCHANGE_STATE_SUSPENDED")]
            ExchangeStateSuspended = 5
        }
    }

    /// <summary>
    /// A tag and value string pair. Both read as "" when absent, and nothing in the class checks
    /// for duplicate tags in the containing list.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ExchangeSpecificMarketState : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private string __pbn__Tag;
        private string __pbn__Value;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1, Name = @"tag")]
        [global::System.ComponentModel.DefaultValue("")]
        public string Tag
        {
            get => __pbn__Tag ?? "";
            set => __pbn__Tag = value;
        }

        public bool ShouldSerializeTag() => __pbn__Tag != null;
        public void ResetTag() => __pbn__Tag = null;

        [global::ProtoBuf.ProtoMember(2, Name = @"value")]
        [global::System.ComponentModel.DefaultValue("")]
        public string Value
        {
            get => __pbn__Value ?? "";
            set => __pbn__Value = value;
        }

        public bool ShouldSerializeValue() => __pbn__Value != null;
        public void ResetValue() => __pbn__Value = null;
    }

    /// <summary>
    /// Names an option maturity, a set of strike contract ids and a contributor id. All three can
    /// be absent.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class OptionCalculationParameters : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private string __pbn__OptionMaturityId;
        private string __pbn__ContributorId;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1, Name = @"option_maturity_id")]
        [global::System.ComponentModel.DefaultValue("")]
        public string OptionMaturityId
        {
            get => __pbn__OptionMaturityId ?? "";
            set => __pbn__OptionMaturityId = value;
        }

        public bool ShouldSerializeOptionMaturityId() => __pbn__OptionMaturityId != null;
        public void ResetOptionMaturityId() => __pbn__OptionMaturityId = null;

        /// <summary>
        /// An array with no presence field, null when nothing was set or received. There is no
        /// IsPacked setting, so each element is written with its own tag. The setter replaces the
        /// whole array.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"strike_contract_ids")]
        public uint[] StrikeContractIds { get; set; }

        /// <summary>
        /// A string here, while DetailedDOMOrder.ContributorId is a ZigZag int. Values cannot be
        /// copied between the two without conversion.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, Name = @"contributor_id")]
        [global::System.ComponentModel.DefaultValue("")]
        public string ContributorId
        {
            get => __pbn__ContributorId ?? "";
            set => __pbn__ContributorId = value;
        }
        public bool ShouldSerializeContributorId() => __pbn__ContributorId != null;
        public void ResetContributorId() => __pbn__ContributorId = null;
    }

    /// <summary>
    /// Pairs a RequestId with parameters and a raw request_type. Only that field's getter and
    /// presence check tell which kind of request was sent.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class OptionCalculationRequest : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private uint? __pbn__RequestId;
        private uint? __pbn__request_type;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1, Name = @"request_id")]
        public uint RequestId
        {
            get => __pbn__RequestId.GetValueOrDefault();
            set => __pbn__RequestId = value;
        }

        public bool ShouldSerializeRequestId() => __pbn__RequestId != null;
        public void ResetRequestId() => __pbn__RequestId = null;

        /// <summary>
        /// A nested message left out when null. A reader must check for null before reading its
        /// fields.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"option_calculation_parameters")]
        public OptionCalculationParameters OptionCalculationParameters { get; set; }

        /// <summary>
        /// RequestType defines only 2 and 3, so an absent field reads as 0, which is neither named
        /// value. Check ShouldSerializerequest_type before acting on the value.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3)]
        public uint request_type
        {
            get => __pbn__request_type.GetValueOrDefault();
            set => __pbn__request_type = value;
        }
        public bool ShouldSerializerequest_type() => __pbn__request_type != null;
        public void Resetrequest_type() => __pbn__request_type = null;

        [global::ProtoBuf.ProtoContract()]
        public enum RequestType
        {
            [global::ProtoBuf.ProtoEnum(Name = @"REQUEST_TYPE_SUBSCRIBE")]
            RequestTypeSubscribe = 2,
            [global::ProtoBuf.ProtoEnum(Name = @"REQUEST_TYPE_DROP")]
            RequestTypeDrop = 3
        }
    }

    /// <summary>
    /// Holds calculated values for one strike, keyed by StrikeContractId. Every field has presence
    /// tracking, so a message may carry any subset of values, and each unset one reads as 0, 0.0 or
    /// false.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class OptionCalculationValues : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private uint? __pbn__StrikeContractId;
        private long? __pbn__ScaledCoherentUnderlyingPrice;
        private double? __pbn__ImpliedVolatility;
        private double? __pbn__Theov;
        private double? __pbn__Delta;
        private double? __pbn__Gamma;
        private double? __pbn__Vega;
        private double? __pbn__Theta;
        private double? __pbn__Rho;
        private bool? __pbn__Deleted;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1, Name = @"strike_contract_id")]
        public uint StrikeContractId
        {
            get => __pbn__StrikeContractId.GetValueOrDefault();
            set => __pbn__StrikeContractId = value;
        }

        public bool ShouldSerializeStrikeContractId() => __pbn__StrikeContractId != null;
        public void ResetStrikeContractId() => __pbn__StrikeContractId = null;

        /// <summary>
        /// A signed price encoded with ZigZag. For example, -3 goes on the wire as 5 and 3 goes as
        /// 6. No scale factor for it is defined in this class.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"scaled_coherent_underlying_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledCoherentUnderlyingPrice
        {
            get => __pbn__ScaledCoherentUnderlyingPrice.GetValueOrDefault();
            set => __pbn__ScaledCoherentUnderlyingPrice = value;
        }

        public bool ShouldSerializeScaledCoherentUnderlyingPrice() => __pbn__ScaledCoherentUnderlyingPrice != null;
        public void ResetScaledCoherentUnderlyingPrice() => __pbn__ScaledCoherentUnderlyingPrice = null;

        /// <summary>
        /// Doubles are written as 8-byte fixed values. An absent value and a real 0.0 read the
        /// same, so use ShouldSerializeImpliedVolatility to tell them apart, and likewise for the
        /// other doubles.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, Name = @"implied_volatility")]
        public double ImpliedVolatility
        {
            get => __pbn__ImpliedVolatility.GetValueOrDefault();
            set => __pbn__ImpliedVolatility = value;
        }

        public bool ShouldSerializeImpliedVolatility() => __pbn__ImpliedVolatility != null;
        public void ResetImpliedVolatility() => __pbn__ImpliedVolatility = null;

        [global::ProtoBuf.ProtoMember(4, Name = @"theov")]
        public double Theov
        {
            get => __pbn__Theov.GetValueOrDefault();
            set => __pbn__Theov = value;
        }

        public bool ShouldSerializeTheov() => __pbn__Theov != null;
        public void ResetTheov() => __pbn__Theov = null;

        [global::ProtoBuf.ProtoMember(5, Name = @"delta")]
        public double Delta
        {
            get => __pbn__Delta.GetValueOrDefault();
            set => __pbn__Delta = value;
        }

        public bool ShouldSerializeDelta() => __pbn__Delta != null;
        public void ResetDelta() => __pbn__Delta = null;

        [global::ProtoBuf.ProtoMember(6, Name = @"gamma")]
        public double Gamma
        {
            get => __pbn__Gamma.GetValueOrDefault();
            set => __pbn__Gamma = value;
        }

        public bool ShouldSerializeGamma() => __pbn__Gamma != null;
        public void ResetGamma() => __pbn__Gamma = null;

        [global::ProtoBuf.ProtoMember(7, Name = @"vega")]
        public double Vega
        {
            get => __pbn__Vega.GetValueOrDefault();
            set => __pbn__Vega = value;
        }

        public bool ShouldSerializeVega() => __pbn__Vega != null;
        public void ResetVega() => __pbn__Vega = null;

        [global::ProtoBuf.ProtoMember(8, Name = @"theta")]
        public double Theta
        {
            get => __pbn__Theta.GetValueOrDefault();
            set => __pbn__Theta = value;
        }

        public bool ShouldSerializeTheta() => __pbn__Theta != null;
        public void ResetTheta() => __pbn__Theta = null;

        [global::ProtoBuf.ProtoMember(9, Name = @"rho")]
        public double Rho
        {
            get => __pbn__Rho.GetValueOrDefault();
            set => __pbn__Rho = value;
        }
        public bool ShouldSerializeRho() => __pbn__Rho != null;
        public void ResetRho() => __pbn__Rho = null;

        /// <summary>
        /// Absent reads as false. ShouldSerializeDeleted shows whether the flag was sent at all.
        /// </summary>
        [global::ProtoBuf.ProtoMember(10, Name = @"deleted")]
        public bool Deleted
        {
            get => __pbn__Deleted.GetValueOrDefault();
            set => __pbn__Deleted = value;
        }

        public bool ShouldSerializeDeleted() => __pbn__Deleted != null;
        public void ResetDeleted() => __pbn__Deleted = null;
    }
}
