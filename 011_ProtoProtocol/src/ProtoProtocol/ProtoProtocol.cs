/*
 * Defines protobuf-net data contracts for a trading protocol: contract details, daily
 * profit-and-loss requests and replies, info queries and their replies, account headers, account
 * subscription, and an order command envelope. Each class marks its serialized properties with
 * ProtoMember numbers, and the wire format carries only those numbers, never the property names.
 * Each class also implements IExtensible, so fields from a newer schema are kept on read and
 * written back out. Message classes nest: InfoRespMsg carries lists of AccountHeaderMsg and other
 * info messages, AccountHeaderMsg embeds a BalanceMsg, and OrderMsg holds one property for each
 * kind of order command.
 */
using ProtoBuf;
using System.Collections.Generic;
using System.ComponentModel;
namespace ProtoProtocol
{
    /// <summary>
    /// Tick size, tick value, margin, commission settings and the feed symbol for one tradable
    /// contract, with a field number for each from 1 to 13. Existing numbers must stay fixed so
    /// that peers built against the same schema stay compatible.
    /// </summary>
    [ProtoContract]
    public class ContractInfoMsg : IExtensible
    {
        /// <summary>
        /// Backing store for unknown fields. It is null until protobuf-net asks for it with
        /// creation enabled.
        /// </summary>
        private IExtension _extensionData;
        private string _contractName = a.k.냎();
        private string _symbol = a.k.냎();
        private string _exchange = a.k.냎();
        private string _description = a.k.냎();
        private double _tickSize;
        private double _tickValue;
        private long _margin;
        private double _orderCommission;
        private bool _isCommissionPerContract;
        private bool _isStock;
        private string _feedSymbol = a.k.냎();
        private int _tradableQuantityFractionable;
        private double _tradableQuantityMultiplier;
        /// <summary>
        /// protobuf-net calls this while reading and writing. When s is true,
        /// Extensible.GetExtensionObject creates the store and assigns it through the ref argument.
        /// When s is false, it may return null, which means there is nothing extra to write.
        /// </summary>
        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref _extensionData, s);
        }

        /// <summary>
        /// With DefaultValue(""), protobuf-net leaves the string off the wire when it equals the
        /// declared default. On read, a missing field leaves the current field value in place, so
        /// whatever the field initializer set stays there.
        /// </summary>
        [ProtoMember(1)]
        [DefaultValue("")]
        public string ContractName
        {
            get => _contractName;
            set => _contractName = value;
        }

        [ProtoMember(2)]
        [DefaultValue("")]
        public string Symbol
        {
            get => _symbol;
            set => _symbol = value;
        }

        [ProtoMember(3)]
        [DefaultValue("")]
        public string Exchange
        {
            get => _exchange;
            set => _exchange = value;
        }

        [ProtoMember(4)]
        [DefaultValue("")]
        public string Description
        {
            get => _description;
            set => _description = value;
        }

        [ProtoMember(5)]
        public double TickSize
        {
            get => _tickSize;
            set => _tickSize = value;
        }

        [ProtoMember(6)]
        public double TickValue
        {
            get => _tickValue;
            set => _tickValue = value;
        }

        /// <summary>
        /// ZigZag maps signed values to unsigned ones before varint encoding: 0 becomes 0, -1
        /// becomes 1, 1 becomes 2, -2 becomes 3. Small negative margins therefore take one byte
        /// instead of the ten a plain negative varint needs.
        /// </summary>
        [ProtoMember(7, DataFormat = DataFormat.ZigZag)]
        public long Margin
        {
            get => _margin;
            set => _margin = value;
        }

        [ProtoMember(8)]
        public double OrderCommission
        {
            get => _orderCommission;
            set => _orderCommission = value;
        }

        [ProtoMember(9)]
        public bool IsCommissionPerContract
        {
            get => _isCommissionPerContract;
            set => _isCommissionPerContract = value;
        }

        [ProtoMember(10)]
        public bool IsStock
        {
            get => _isStock;
            set => _isStock = value;
        }

        [ProtoMember(11)]
        [DefaultValue("")]
        public string FeedSymbol
        {
            get => _feedSymbol;
            set => _feedSymbol = value;
        }

        /// <summary>
        /// ZigZag on an int works as it does on Margin. Switching this member to plain encoding
        /// later would change the meaning of bytes already sent.
        /// </summary>
        [ProtoMember(12, DataFormat = DataFormat.ZigZag)]
        public int TradableQuantityFractionable
        {
            get => _tradableQuantityFractionable;
            set => _tradableQuantityFractionable = value;
        }

        [ProtoMember(13)]
        public double TradableQuantityMultiplier
        {
            get => _tradableQuantityMultiplier;
            set => _tradableQuantityMultiplier = value;
        }
    }

    /// <summary>
    /// Asks for daily profit and loss by contract id and account number. RequestId is echoed in
    /// DailyPlRespMsg so the caller can match each reply to its request.
    /// </summary>
    [ProtoContract]
    public class DailyPlReqMsg : IExtensible
    {
        private IExtension _extensionData;
        private long _contractId;
        private long _accNumber;
        private long _requestId;
        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref _extensionData, s);
        }

        /// <summary>
        /// Each of these three long ids is ZigZag-encoded, so the DailyPlRespMsg fields that echo
        /// them must use the same format to decode the same numbers.
        /// </summary>
        [ProtoMember(1, DataFormat = DataFormat.ZigZag)]
        public long ContractId
        {
            get => _contractId;
            set => _contractId = value;
        }

        [ProtoMember(2, DataFormat = DataFormat.ZigZag)]
        public long AccNumber
        {
            get => _accNumber;
            set => _accNumber = value;
        }

        [ProtoMember(3, DataFormat = DataFormat.ZigZag)]
        public long RequestId
        {
            get => _requestId;
            set => _requestId = value;
        }
    }

    /// <summary>
    /// Reply to DailyPlReqMsg. Field numbers 1, 2 and 5 carry the echoed ids. Declaration order of
    /// the properties does not matter here: serialization follows the ProtoMember numbers, and Isin
    /// takes number 7.
    /// </summary>
    [ProtoContract]
    public class DailyPlRespMsg : IExtensible
    {
        private IExtension _extensionData;
        private string _feedSymbol = a.k.냎();
        private string _isin = a.k.냎();
        private long _contractId;
        private long _accNumber;
        private double _dailyPl;
        private long _requestId;
        private double _dailyNetPl;
        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref _extensionData, s);
        }

        [ProtoMember(1, DataFormat = DataFormat.ZigZag)]
        public long ContractId
        {
            get => _contractId;
            set => _contractId = value;
        }

        [ProtoMember(2, DataFormat = DataFormat.ZigZag)]
        public long AccNumber
        {
            get => _accNumber;
            set => _accNumber = value;
        }

        /// <summary>
        /// Doubles go on the wire as fixed 64-bit values, with no varint or ZigZag step.
        /// </summary>
        [ProtoMember(3)]
        public double DailyPl
        {
            get => _dailyPl;
            set => _dailyPl = value;
        }

        [ProtoMember(4)]
        [DefaultValue("")]
        public string FeedSymbol
        {
            get => _feedSymbol;
            set => _feedSymbol = value;
        }

        [ProtoMember(5, DataFormat = DataFormat.ZigZag)]
        public long RequestId
        {
            get => _requestId;
            set => _requestId = value;
        }

        [ProtoMember(6)]
        public double DailyNetPl
        {
            get => _dailyNetPl;
            set => _dailyNetPl = value;
        }

        /// <summary>
        /// The newest field number. A peer built without it still keeps the value in its extension
        /// data, so the value survives a round trip.
        /// </summary>
        [ProtoMember(7)]
        [DefaultValue("")]
        public string Isin
        {
            get => _isin;
            set => _isin = value;
        }
    }

    /// <summary>
    /// Info query. Mode selects a single InfoModeEnum value, while Modes can carry several.
    /// AccountListFilterStatus and Accounts narrow the query. Enums are written as varints of their
    /// underlying values.
    /// </summary>
    [ProtoContract]
    public class InfoReqMsg : IExtensible
    {
        private IExtension _extensionData;
        /// <summary>
        /// Readonly and created up front, so Modes is never null. protobuf-net adds decoded items
        /// into this existing list rather than replacing it.
        /// </summary>
        private readonly List<InfoModeEnum> _modes = new List<InfoModeEnum>();
        private InfoModeEnum _mode;
        private long _requestId;
        private AccountStatusEnum _accountListFilterStatus;
        /// <summary>
        /// No initializer, so Accounts stays null until it is assigned or read from the wire.
        /// </summary>
        private long[] _accounts;
        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref _extensionData, s);
        }

        [ProtoMember(1)]
        public InfoModeEnum Mode
        {
            get => _mode;
            set => _mode = value;
        }

        [ProtoMember(2, DataFormat = DataFormat.ZigZag)]
        public long RequestId
        {
            get => _requestId;
            set => _requestId = value;
        }

        [ProtoMember(3)]
        public AccountStatusEnum AccountListFilterStatus
        {
            get => _accountListFilterStatus;
            set => _accountListFilterStatus = value;
        }

        /// <summary>
        /// With packing, the account ids go out as one length-prefixed run of ZigZag varints
        /// instead of one tagged field per element.
        /// </summary>
        [ProtoMember(4, DataFormat = DataFormat.ZigZag, IsPacked = true)]
        public long[] Accounts
        {
            get => _accounts;
            set => _accounts = value;
        }

        /// <summary>
        /// Get-only property. A caller fills the list by adding to it; it cannot be assigned.
        /// </summary>
        [ProtoMember(5, IsPacked = true)]
        public List<InfoModeEnum> Modes => _modes;
    }

    /// <summary>
    /// Reply to InfoReqMsg. Accounts, orders, positions and brackets each go in their own repeated
    /// field, and RequestId pairs the reply with its query.
    /// </summary>
    [ProtoContract]
    public class InfoRespMsg : IExtensible
    {
        private IExtension _extensionData;
        private readonly List<AccountHeaderMsg> _accountLists = new List<AccountHeaderMsg>();
        private readonly List<OrderInfoMsg> _orderLists = new List<OrderInfoMsg>();
        private readonly List<PositionInfoMsg> _positionLists = new List<PositionInfoMsg>();
        private readonly List<BracketInfoMsg> _bracketLists = new List<BracketInfoMsg>();
        private long _requestId;
        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref _extensionData, s);
        }

        /// <summary>
        /// Name sets only the schema name protobuf-net reports for the field, not what goes on the
        /// wire. Renaming the C# property keeps wire compatibility, but changing the number does
        /// not.
        /// </summary>
        [ProtoMember(1, Name = @"AccountList", IsRequired = false)]
        public List<AccountHeaderMsg> AccountLists => _accountLists;

        [ProtoMember(2, Name = @"OrderList", IsRequired = false)]
        public List<OrderInfoMsg> OrderLists => _orderLists;

        [ProtoMember(3, DataFormat = DataFormat.ZigZag)]
        public long RequestId
        {
            get => _requestId;
            set => _requestId = value;
        }

        [ProtoMember(4, Name = @"PositionList", IsRequired = false)]
        public List<PositionInfoMsg> PositionLists => _positionLists;

        [ProtoMember(5, Name = @"BracketList", IsRequired = false)]
        public List<BracketInfoMsg> BracketLists => _bracketLists;
    }

    /// <summary>
    /// One account entry inside InfoRespMsg.AccountLists. The lowercase property names are used as
    /// they stand; the wire uses only field numbers 1 to 8.
    /// </summary>
    [ProtoContract]
    public class AccountHeaderMsg : IExtensible
    {
        private IExtension _extensionData;
        private string _accountHeader = a.k.냎();
        private string _accountDescription = a.k.냎();
        private long _accountNumber;
        private BalanceMsg _balance;
        private bool _isEnabled;
        private AccountStatusEnum _status;
        private bool _isTradingEnabled;
        private bool _isHedging;
        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref _extensionData, s);
        }

        [ProtoMember(1, DataFormat = DataFormat.ZigZag)]
        public long accountNumber
        {
            get => _accountNumber;
            set => _accountNumber = value;
        }

        [ProtoMember(2)]
        [DefaultValue("")]
        public string accountHeader
        {
            get => _accountHeader;
            set => _accountHeader = value;
        }

        [ProtoMember(3)]
        [DefaultValue("")]
        public string accountDescription
        {
            get => _accountDescription;
            set => _accountDescription = value;
        }

        /// <summary>
        /// Nested message. When Balance is null, protobuf-net writes nothing for field 4. Reading a
        /// message without field 4 leaves the property null, so readers must check for null.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4)]
        public BalanceMsg Balance
        {
            get => _balance;
            set => _balance = value;
        }

        [ProtoMember(5)]
        public bool IsEnabled
        {
            get => _isEnabled;
            set => _isEnabled = value;
        }

        [ProtoMember(6)]
        public AccountStatusEnum Status
        {
            get => _status;
            set => _status = value;
        }

        [ProtoMember(7)]
        public bool IsTradingEnabled
        {
            get => _isTradingEnabled;
            set => _isTradingEnabled = value;
        }

        [ProtoMember(8)]
        public bool IsHedging
        {
            get => _isHedging;
            set => _isHedging = value;
        }
    }

    /// <summary>
    /// Subscribes to updates for the listed account numbers. AccountSubscribeRespMsg returns the
    /// matching RequestId.
    /// </summary>
    [ProtoContract]
    public class AccountSubscribeReqMsg : IExtensible
    {
        private IExtension _extensionData;
        private long _requestId;
        private long[] _accounts;
        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref _extensionData, s);
        }

        [ProtoMember(1, DataFormat = DataFormat.ZigZag)]
        public long RequestId
        {
            get => _requestId;
            set => _requestId = value;
        }

        /// <summary>
        /// Packed and ZigZag-encoded like InfoReqMsg.Accounts. A null array writes no field 2 at
        /// all.
        /// </summary>
        [ProtoMember(2, DataFormat = DataFormat.ZigZag, IsPacked = true)]
        public long[] Accounts
        {
            get => _accounts;
            set => _accounts = value;
        }
    }

    /// <summary>
    /// Result of a subscription. Success marks the outcome, and Reason carries text, which is left
    /// off the wire while it equals the declared default.
    /// </summary>
    [ProtoContract]
    public class AccountSubscribeRespMsg : IExtensible
    {
        private IExtension _extensionData;
        private string _reason = a.k.냎();
        private long _requestId;
        private bool _success;
        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref _extensionData, s);
        }

        [ProtoMember(1, DataFormat = DataFormat.ZigZag)]
        public long RequestId
        {
            get => _requestId;
            set => _requestId = value;
        }

        [ProtoMember(2)]
        public bool Success
        {
            get => _success;
            set => _success = value;
        }

        [ProtoMember(3)]
        [DefaultValue("")]
        public string Reason
        {
            get => _reason;
            set => _reason = value;
        }
    }

    /// <summary>
    /// Envelope for order commands, with one nullable property for each command type, numbered 1 to
    /// 8. No oneof is declared, so the code itself does not stop several properties being set.
    /// protobuf-net writes each non-null one, and a reader must check each property.
    /// </summary>
    [ProtoContract]
    public class OrderMsg : IExtensible
    {
        private IExtension _extensionData;
        private OrderInsertMsg _orderInsert;
        private OrderRemoveMsg _orderRemove;
        private OrderModifyMsg _orderModify;
        private BracketInsertMsg _bracketInsert;
        private BracketModifyMsg _bracketModify;
        private OcoGroupCreateMsg _ocoGroupCreate;
        private OcoGroupRemoveMsg _ocoGroupRemove;
        private PositionFlatMsg _positionFlatMsg;
        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref _extensionData, s);
        }

        /// <summary>
        /// Unset command properties stay null and add no bytes, so a message with a single command
        /// costs only that command's field.
        /// </summary>
        [ProtoMember(1)]
        public OrderInsertMsg OrderInsert
        {
            get => _orderInsert;
            set => _orderInsert = value;
        }

        [ProtoMember(2)]
        public OrderRemoveMsg OrderRemove
        {
            get => _orderRemove;
            set => _orderRemove = value;
        }

        [ProtoMember(3)]
        public OrderModifyMsg OrderModify
        {
            get => _orderModify;
            set => _orderModify = value;
        }

        [ProtoMember(4)]
        public BracketInsertMsg BracketInsert
        {
            get => _bracketInsert;
            set => _bracketInsert = value;
        }

        [ProtoMember(5)]
        public BracketModifyMsg BracketModify
        {
            get => _bracketModify;
            set => _bracketModify = value;
        }

        [ProtoMember(6)]
        public OcoGroupCreateMsg OcoGroupCreate
        {
            get => _ocoGroupCreate;
            set => _ocoGroupCreate = value;
        }

        [ProtoMember(7)]
        public OcoGroupRemoveMsg OcoGroupRemove
        {
            get => _ocoGroupRemove;
            set => _ocoGroupRemove = value;
        }

        [ProtoMember(8)]
        public PositionFlatMsg PositionFlatMsg
        {
            get => _positionFlatMsg;
            set => _positionFlatMsg = value;
        }
    }
}
