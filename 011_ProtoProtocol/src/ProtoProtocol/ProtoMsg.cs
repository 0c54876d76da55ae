#pragma warning disable CS1591, CS0612, CS3021, IDE1006
namespace ProtoProtocol
{

    /// <summary>
    /// Nothing in the class limits how many members are set at once. A null sub-message is left out
    /// of the encoded output, and a list writes one tagged entry per element.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ClientRequestMsg : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Stays null until protobuf-net meets an unknown field or a caller asks for the extension
        /// object with createIfMissing true. Each class in this file keeps its own field of this
        /// kind.
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private LoginRequestMsg __pbn__LoginReq;
        private PingMsg __pbn__Ping;
        private InfoReqMsg __pbn__InfoReq;
        private ContractReqMsg __pbn__ContractReq;
        private LogInfoMsg __pbn__LogMsg;
        private SymbolLookupReqMsg __pbn__SymbolLookup;
        private CancelFlatReqMsg __pbn__CancelFlatReq;
        private AccountSubscribeReqMsg __pbn__AccountSubscribeReq;

        /// <summary>
        /// The explicit implementation keeps this off the public surface. protobuf-net reaches it
        /// through IExtensible to read or store the unknown-field data held in
        /// __pbn__extensionData.
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Tag 1. Changing any tag number in this file makes peers built from different definitions
        /// misread each other's fields.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1)]
        public LoginRequestMsg LoginReq
        {
            get { return __pbn__LoginReq; }
            set { __pbn__LoginReq = value; }
        }

        [global::ProtoBuf.ProtoMember(2)]
        public PingMsg Ping
        {
            get { return __pbn__Ping; }
            set { __pbn__Ping = value; }
        }

        [global::ProtoBuf.ProtoMember(3)]
        public InfoReqMsg InfoReq
        {
            get { return __pbn__InfoReq; }
            set { __pbn__InfoReq = value; }
        }

        [global::ProtoBuf.ProtoMember(4)]
        public ContractReqMsg ContractReq
        {
            get { return __pbn__ContractReq; }
            set { __pbn__ContractReq = value; }
        }

        /// <summary>
        /// The list is readonly, created up front and exposed without a setter, so it is never
        /// null. protobuf-net fills a repeated field by adding to the existing list, and each
        /// element becomes one entry under tag 5.
        /// </summary>
        private readonly global::System.Collections.Generic.List<DailyPlReqMsg> _DailyPls = new global::System.Collections.Generic.List<DailyPlReqMsg>();
        [global::ProtoBuf.ProtoMember(5)]
        public global::System.Collections.Generic.List<DailyPlReqMsg> DailyPls
        {
            get { return _DailyPls; }
        }

        private readonly global::System.Collections.Generic.List<OrderMsg> _Orders = new global::System.Collections.Generic.List<OrderMsg>();
        /// <summary>
        /// Name sets the schema name to Order while the property name stays plural. The wire still
        /// carries only tag 6.
        /// </summary>
        [global::ProtoBuf.ProtoMember(6, Name = @"Order")]
        public global::System.Collections.Generic.List<OrderMsg> Orders
        {
            get { return _Orders; }
        }

        [global::ProtoBuf.ProtoMember(7)]
        public LogInfoMsg LogMsg
        {
            get { return __pbn__LogMsg; }
            set { __pbn__LogMsg = value; }
        }

        [global::ProtoBuf.ProtoMember(8)]
        public SymbolLookupReqMsg SymbolLookup
        {
            get { return __pbn__SymbolLookup; }
            set { __pbn__SymbolLookup = value; }
        }

        [global::ProtoBuf.ProtoMember(9)]
        public CancelFlatReqMsg CancelFlatReq
        {
            get { return __pbn__CancelFlatReq; }
            set { __pbn__CancelFlatReq = value; }
        }

        [global::ProtoBuf.ProtoMember(10)]
        public AccountSubscribeReqMsg AccountSubscribeReq
        {
            get { return __pbn__AccountSubscribeReq; }
            set { __pbn__AccountSubscribeReq = value; }
        }

    }

    /// <summary>
    /// The response envelope follows the same pattern as the request, but its tag numbers are
    /// independent. For example, LogMsg is tag 7 in the request and tag 9 here, though both use
    /// LogInfoMsg.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ServerResponseMsg : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private LoginResponseMsg __pbn__LoginMsg;
        private PongMsg __pbn__Pong;
        private InfoRespMsg __pbn__InfoMsg;
        private ContractRespMsg __pbn__ContractMsg;
        private LoggedOffMsg __pbn__LoggedOff;
        private LogInfoMsg __pbn__LogMsg;
        private SymbolLookupRespMsg __pbn__SymbolLookup;
        private CancelFlatRespMsg __pbn__CancelFlatMsg;
        private BracketInsertReportMsg __pbn__BracketInsertReport;
        private AccountSubscribeRespMsg __pbn__AccountSubscribeResp;
        private OcoGroupReportMsg __pbn__OcoGroupReport;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1)]
        public LoginResponseMsg LoginMsg
        {
            get { return __pbn__LoginMsg; }
            set { __pbn__LoginMsg = value; }
        }

        [global::ProtoBuf.ProtoMember(2)]
        public PongMsg Pong
        {
            get { return __pbn__Pong; }
            set { __pbn__Pong = value; }
        }

        [global::ProtoBuf.ProtoMember(3)]
        public InfoRespMsg InfoMsg
        {
            get { return __pbn__InfoMsg; }
            set { __pbn__InfoMsg = value; }
        }

        /// <summary>
        /// Written under the schema name BalanceInfo at tag 4. Tag numbers, not the order of
        /// declarations, identify each member when decoding.
        /// </summary>
        private readonly global::System.Collections.Generic.List<BalanceMsg> _BalanceInfoes = new global::System.Collections.Generic.List<BalanceMsg>();
        [global::ProtoBuf.ProtoMember(4, Name = @"BalanceInfo")]
        public global::System.Collections.Generic.List<BalanceMsg> BalanceInfoes
        {
            get { return _BalanceInfoes; }
        }

        [global::ProtoBuf.ProtoMember(5)]
        public ContractRespMsg ContractMsg
        {
            get { return __pbn__ContractMsg; }
            set { __pbn__ContractMsg = value; }
        }

        /// <summary>
        /// Holds DailyPlRespMsg, whereas the request's DailyPls at tag 5 holds DailyPlReqMsg. The
        /// two lists share a property name but not an element type.
        /// </summary>
        private readonly global::System.Collections.Generic.List<DailyPlRespMsg> _DailyPls = new global::System.Collections.Generic.List<DailyPlRespMsg>();
        [global::ProtoBuf.ProtoMember(6)]
        public global::System.Collections.Generic.List<DailyPlRespMsg> DailyPls
        {
            get { return _DailyPls; }
        }

        private readonly global::System.Collections.Generic.List<OrderInfoMsg> _OrderInfoes = new global::System.Collections.Generic.List<OrderInfoMsg>();
        [global::ProtoBuf.ProtoMember(7, Name = @"OrderInfo")]
        public global::System.Collections.Generic.List<OrderInfoMsg> OrderInfoes
        {
            get { return _OrderInfoes; }
        }

        [global::ProtoBuf.ProtoMember(8)]
        public LoggedOffMsg LoggedOff
        {
            get { return __pbn__LoggedOff; }
            set { __pbn__LoggedOff = value; }
        }

        [global::ProtoBuf.ProtoMember(9)]
        public LogInfoMsg LogMsg
        {
            get { return __pbn__LogMsg; }
            set { __pbn__LogMsg = value; }
        }

        [global::ProtoBuf.ProtoMember(10)]
        public SymbolLookupRespMsg SymbolLookup
        {
            get { return __pbn__SymbolLookup; }
            set { __pbn__SymbolLookup = value; }
        }

        private readonly global::System.Collections.Generic.List<PositionInfoMsg> _PositionInfoes = new global::System.Collections.Generic.List<PositionInfoMsg>();
        [global::ProtoBuf.ProtoMember(11, Name = @"PositionInfo")]
        public global::System.Collections.Generic.List<PositionInfoMsg> PositionInfoes
        {
            get { return _PositionInfoes; }
        }

        [global::ProtoBuf.ProtoMember(12)]
        public CancelFlatRespMsg CancelFlatMsg
        {
            get { return __pbn__CancelFlatMsg; }
            set { __pbn__CancelFlatMsg = value; }
        }

        private readonly global::System.Collections.Generic.List<BracketInfoMsg> _BracketInfoes = new global::System.Collections.Generic.List<BracketInfoMsg>();
        [global::ProtoBuf.ProtoMember(13, Name = @"BracketInfo")]
        public global::System.Collections.Generic.List<BracketInfoMsg> BracketInfoes
        {
            get { return _BracketInfoes; }
        }

        [global::ProtoBuf.ProtoMember(14)]
        public BracketInsertReportMsg BracketInsertReport
        {
            get { return __pbn__BracketInsertReport; }
            set { __pbn__BracketInsertReport = value; }
        }

        [global::ProtoBuf.ProtoMember(15)]
        public AccountSubscribeRespMsg AccountSubscribeResp
        {
            get { return __pbn__AccountSubscribeResp; }
            set { __pbn__AccountSubscribeResp = value; }
        }

        private readonly global::System.Collections.Generic.List<AccountStatusUpdateMsg> _AccountStatusUpdates = new global::System.Collections.Generic.List<AccountStatusUpdateMsg>();
        [global::ProtoBuf.ProtoMember(16)]
        public global::System.Collections.Generic.List<AccountStatusUpdateMsg> AccountStatusUpdates
        {
            get { return _AccountStatusUpdates; }
        }

        [global::ProtoBuf.ProtoMember(17)]
        public OcoGroupReportMsg OcoGroupReport
        {
            get { return __pbn__OcoGroupReport; }
            set { __pbn__OcoGroupReport = value; }
        }

        /// <summary>
        /// FillReports, TradeReports and FillTradeReports are three separate repeated fields at
        /// tags 18, 19 and 20. An empty list writes nothing, so the receiver keeps the empty list
        /// it starts with.
        /// </summary>
        private readonly global::System.Collections.Generic.List<FillReportMsg> _FillReports = new global::System.Collections.Generic.List<FillReportMsg>();
        [global::ProtoBuf.ProtoMember(18)]
        public global::System.Collections.Generic.List<FillReportMsg> FillReports
        {
            get { return _FillReports; }
        }

        private readonly global::System.Collections.Generic.List<TradeReportMsg> _TradeReports = new global::System.Collections.Generic.List<TradeReportMsg>();
        [global::ProtoBuf.ProtoMember(19)]
        public global::System.Collections.Generic.List<TradeReportMsg> TradeReports
        {
            get { return _TradeReports; }
        }

        private readonly global::System.Collections.Generic.List<FillTradeReportMsg> _FillTradeReports = new global::System.Collections.Generic.List<FillTradeReportMsg>();
        [global::ProtoBuf.ProtoMember(20)]
        public global::System.Collections.Generic.List<FillTradeReportMsg> FillTradeReports
        {
            get { return _FillTradeReports; }
        }

    }

    /// <summary>
    /// Login payload with two strings and a flag. Each property is written only when it differs
    /// from protobuf-net's default for it.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class LoginRequestMsg : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private bool __pbn__IsManualAccountSubscribe;
        /// <summary>
        /// The strings start from a.k.냎() rather than null. The DefaultValue attribute on each
        /// property tells protobuf-net which value to leave out when writing.
        /// </summary>
        private string __pbn__Token = a.k.냎();
        private string __pbn__OtpCode = a.k.냎();

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// A Token equal to the DefaultValue is not sent, so the receiver's copy keeps whatever its
        /// field initializer produced.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1)]
        [global::System.ComponentModel.DefaultValue("")]
        public string Token
        {
            get { return __pbn__Token; }
            set { __pbn__Token = value; }
        }

        [global::ProtoBuf.ProtoMember(2)]
        [global::System.ComponentModel.DefaultValue("")]
        public string OtpCode
        {
            get { return __pbn__OtpCode; }
            set { __pbn__OtpCode = value; }
        }

        /// <summary>
        /// This bool has no DefaultValue attribute. protobuf-net treats false as its implicit
        /// default and leaves the field out when it is false.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3)]
        public bool IsManualAccountSubscribe
        {
            get { return __pbn__IsManualAccountSubscribe; }
            set { __pbn__IsManualAccountSubscribe = value; }
        }
    }

    [global::ProtoBuf.ProtoContract()]
    public class LoginResponseMsg : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private bool __pbn__Success;
        private string __pbn__Reason = a.k.냎();

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Name gives the lower-case schema names success and reason while the properties are
        /// capitalised. Only the tag numbers reach the wire.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"success")]
        public bool Success
        {
            get { return __pbn__Success; }
            set { __pbn__Success = value; }
        }

        [global::ProtoBuf.ProtoMember(2, Name = @"reason")]
        [global::System.ComponentModel.DefaultValue("")]
        public string Reason
        {
            get { return __pbn__Reason; }
            set { __pbn__Reason = value; }
        }
    }

    /// <summary>
    /// Carries only a reason string. An instance holding the default reason and no unknown fields
    /// encodes to zero bytes, but a non-null one in ServerResponseMsg tag 8 is still written as an
    /// empty sub-message, so the receiver sees it as present.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class LoggedOffMsg : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private string __pbn__Reason = a.k.냎();

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1)]
        [global::System.ComponentModel.DefaultValue("")]
        public string Reason
        {
            get { return __pbn__Reason; }
            set { __pbn__Reason = value; }
        }
    }

    /// <summary>
    /// Same shape as PongMsg, a single bool at tag 1. On the wire only the envelope tag tells them
    /// apart: Ping is tag 2 of the request and Pong is tag 2 of the response.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class PingMsg : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private bool __pbn__Connected;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1)]
        public bool Connected
        {
            get { return __pbn__Connected; }
            set { __pbn__Connected = value; }
        }
    }

    [global::ProtoBuf.ProtoContract()]
    public class PongMsg : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private bool __pbn__Connected;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1)]
        public bool Connected
        {
            get { return __pbn__Connected; }
            set { __pbn__Connected = value; }
        }
    }

    /// <summary>
    /// Identifies a contract by feed symbol, category, numeric id and Isin. The fields are declared
    /// in a different order from their tags, which has no effect on encoding.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ContractReqMsg : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private SymbolCategoryEnum __pbn__Category;
        private long __pbn__ContractId;
        private string __pbn__FeedSymbol = a.k.냎();
        private string __pbn__Isin = a.k.냎();

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1)]
        [global::System.ComponentModel.DefaultValue("")]
        public string FeedSymbol
        {
            get { return __pbn__FeedSymbol; }
            set { __pbn__FeedSymbol = value; }
        }

        [global::ProtoBuf.ProtoMember(2)]
        public SymbolCategoryEnum Category
        {
            get { return __pbn__Category; }
            set { __pbn__Category = value; }
        }

        /// <summary>
        /// ZigZag encodes the long as sint64, mapping 0, -1, 1, -2 to 0, 1, 2, 3, so a small
        /// negative id takes one byte instead of ten. The reader must use the same format, as
        /// ContractRespMsg does at its own tag 3.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ContractId
        {
            get { return __pbn__ContractId; }
            set { __pbn__ContractId = value; }
        }

        [global::ProtoBuf.ProtoMember(4)]
        [global::System.ComponentModel.DefaultValue("")]
        public string Isin
        {
            get { return __pbn__Isin; }
            set { __pbn__Isin = value; }
        }
    }

    /// <summary>
    /// Repeats ContractReqMsg's members at tags 1 to 3 with the same formats. Tag 4 carries a
    /// ContractInfoMsg here instead of the request's Isin string.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ContractRespMsg : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        private SymbolCategoryEnum __pbn__Category;
        private long __pbn__ContractId;
        private ContractInfoMsg __pbn__contractInfo;
        private string __pbn__FeedSymbol = a.k.냎();

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1)]
        [global::System.ComponentModel.DefaultValue("")]
        public string FeedSymbol
        {
            get { return __pbn__FeedSymbol; }
            set { __pbn__FeedSymbol = value; }
        }

        [global::ProtoBuf.ProtoMember(2)]
        public SymbolCategoryEnum Category
        {
            get { return __pbn__Category; }
            set { __pbn__Category = value; }
        }

        [global::ProtoBuf.ProtoMember(3, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ContractId
        {
            get { return __pbn__ContractId; }
            set { __pbn__ContractId = value; }
        }

        /// <summary>
        /// The property name keeps its lower-case form. A null value leaves tag 4 out of the
        /// encoded message entirely.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4)]
        public ContractInfoMsg contractInfo
        {
            get { return __pbn__contractInfo; }
            set { __pbn__contractInfo = value; }
        }
    }
}

#pragma warning restore CS1591, CS0612, CS3021, IDE1006
