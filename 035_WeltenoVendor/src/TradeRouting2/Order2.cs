using System;
using System.Collections.Generic;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace TradeRouting2
{
    #region exchange position manage
    /// <summary>
    /// the status of exchange positions, subscribed to by the client
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ExchangePositionStatus : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Ids of the subscriptions that this status is proved for
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"subscription_ids")]
        public uint[] SubscriptionIds { get; set; }

        /// <summary>
        /// Is status is snapshot - all other contracts exclude this contract
        /// </summary>
        private bool? _IsSnapshot;
        /// <summary>
        /// Tag numbers and names are the wire contract; renumbering a field breaks decoding against
        /// peers that keep the old number.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"is_snapshot", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool IsSnapshot
        {
            // A status that arrived without is_snapshot reads as false, which cannot be told apart
            // from an explicit false except through ShouldSerializeIsSnapshot.
            get { return _IsSnapshot ?? default; }
            set { _IsSnapshot = value; }
        }
        /// <summary>
        /// Returns true if IsSnapshot has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeIsSnapshot() => _IsSnapshot != null;

        /// <summary>
        /// Resets IsSnapshot
        /// </summary>
        public void ResetIsSnapshot() => _IsSnapshot = default(bool?);

        /// <summary>
        /// If true, following exchange positions specify the full set of the
        /// contracts that have positions. All other contracts do not any positions.
        /// </summary>
        private bool? _IsComplete;
        /// <summary>
        /// ShouldSerializeIsComplete sends the field only when it was set, so assigning true still
        /// writes it on the wire even though true equals the read-side default.
        /// </summary>
        [global::ProtoBuf.ProtoMemberAttribute(3, IsRequired = false, Name = @"is_complete", DataFormat = global::ProtoBuf.DataFormat.Default)]
        [System.ComponentModel.DefaultValue(true)]
        public bool IsComplete
        {
            // The getter reports true when the field was never set or was reset, so an absent
            // is_complete reads as a complete set; only an explicit false marks a partial list.
            // The DefaultValue(true) attribute above matches this fallback.
            get { return _IsComplete ?? ( true); }
            set { _IsComplete = value; }
        }
        /// <summary>
        /// Returns true if IsComplete has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeIsComplete() => _IsComplete != null;

        /// <summary>
        /// Resets IsComplete
        /// </summary>
        public void ResetIsComplete() => _IsComplete = default(bool?);

        /// <summary>
        /// Account id for which the data were requested
        /// When this field is specified, then subscription_ids should be omitted, because
        /// they will be used for another purposes. In this case such ExchangePosition message
        /// should be handled like it would be returned requested subscription_id=0
        /// </summary>

        private int? _AccountId;
        /// <summary>
        /// ZigZag encoding keeps negative ids short on the wire; a peer must use the same data
        /// format for this tag or negative values decode wrongly.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name = @"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId
        {
            // An unset account id reads as 0, so a reader cannot tell "no account id" from account
            // 0 without ShouldSerializeAccountId.
            get { return _AccountId ?? default; }
            set { _AccountId = value; }
        }
        /// <summary>
        /// Returns true if AccountId has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeAccountId() => _AccountId != null;

        /// <summary>
        /// Resets AccountId
        /// </summary>
        public void ResetAccountId() => _AccountId = default(int?);

        /// <summary>
        /// The list is created once and exposed without a setter, so protobuf-net fills this
        /// instance on read and Positions is never null; an empty list writes nothing for tag 5.
        /// </summary>
        private readonly List<ExchangePosition> _Positions = new();

        /// <summary>
        /// The set of positions
        /// </summary>
        [global::ProtoBuf.ProtoMemberAttribute(5, Name = @"positions")]
        public List<ExchangePosition> Positions => _Positions;

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            // Unknown fields read from the wire are kept in __pbn__extensionData and written back
            // on serialize, so a newer peer's fields survive a round trip through this type.
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
    }

    /// <summary>
    /// The status of a exchange position
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ExchangePosition : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// The current status is snapshot
        /// This flag means that this message will be interpreted as part of snapshot containing all open positions and can be applied to trading account;
        /// Don't post process messages with this flag (don't save information about the number of open positions).
        /// For actual change of the status use message with flag is_snapshot = false
        /// </summary>
        private bool? _IsSnapshot;
        /// <summary>
        /// As on the status, an absent is_snapshot reads as false; check ShouldSerializeIsSnapshot
        /// to know whether the sender set it.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"is_snapshot", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool IsSnapshot
        {
            get { return _IsSnapshot ?? default; }
            set { _IsSnapshot = value; }
        }
        /// <summary>
        /// Returns true if IsSnapshot has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeIsSnapshot() => _IsSnapshot != null;

        /// <summary>
        /// Resets IsSnapshot
        /// </summary>
        public void ResetIsSnapshot() => _IsSnapshot = default(bool?);

        /// <summary>
        /// the id of the contract
        /// </summary>
        private uint? _ContractId;
        /// <summary>
        /// An unset contract id reads as 0, so 0 should not be taken as a real contract without
        /// checking ShouldSerializeContractId.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"contract_id", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public uint ContractId
        {
            get { return _ContractId ?? default; }
            set { _ContractId = value; }
        }
        /// <summary>
        /// Returns true if ContractId has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeContractId() => _ContractId != null;

        /// <summary>
        /// Resets ContractId
        /// </summary>
        public void ResetContractId() => _ContractId = default(uint?);

        /// <summary>
        /// The realised profit and loss in currency of the account
        /// </summary>
        private double? _RealizedProfitLoss;
        /// <summary>
        /// An absent realized profit and loss reads as 0.0, indistinguishable from a reported zero
        /// unless ShouldSerializeRealizedProfitLoss is checked.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"realized_profit_loss", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public double RealizedProfitLoss
        {
            get { return _RealizedProfitLoss ?? default; }
            set { _RealizedProfitLoss = value; }
        }
        /// <summary>
        /// Returns true if RealizedProfitLoss has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeRealizedProfitLoss() => _RealizedProfitLoss != null;

        /// <summary>
        /// Resets RealizedProfitLoss
        /// </summary>
        public void ResetRealizedProfitLoss() => _RealizedProfitLoss = default(double?);

        /// <summary>
        /// Read-only list filled in place by the deserializer; it is never null, and a position
        /// with no open entries serializes no tag 4.
        /// </summary>
        private readonly List<ExchangeOpenPosition> _OpenPositions = new();

        /// <summary>
        /// The list of open positions
        /// </summary>
        [global::ProtoBuf.ProtoMemberAttribute(4, Name = @"open_positions")]
        public List<ExchangeOpenPosition> OpenPositions => _OpenPositions;

        /// <summary>
        /// Getter-only list like the others, so callers add attributes to this instance rather than
        /// assigning a new list.
        /// </summary>
        private readonly List<AccountExtraAttribute> _ExtraAttributes = new()
        ;

        /// <summary>
        /// Additional information was supplied by the gateway about exchange position
        /// </summary>
        [global::ProtoBuf.ProtoMemberAttribute(5, Name = @"extra_attributes")]
        public List<AccountExtraAttribute> ExtraAttributes => _ExtraAttributes;

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
    }

    /// <summary>
    /// The open position for the exchange
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ExchangeOpenPosition : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Exchange specific id of the exchange position
        /// </summary>

        private string _Id;
        [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = false, Name = @"id", DataFormat = global::ProtoBuf.DataFormat.Default)]
        [System.ComponentModel.DefaultValue("")]
        public string Id
        {
            // An unset or reset id reads as an empty string; the field is only sent when a
            // non-null value was assigned, so assigning "" still writes it.
            get { return _Id ?? (""); }
            set { _Id = value; }
        }
        /// <summary>
        /// Returns true if Id has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeId() => _Id != null;

        /// <summary>
        /// Resets Id
        /// </summary>
        public void ResetId() => _Id = null;

        /// <summary>
        /// true for short position, false for long
        /// </summary>
        private bool? _IsShort;
        /// <summary>
        /// An absent is_short reads as false, so a position with no side given is treated as long.
        /// </summary>
        [global::ProtoBuf.ProtoMemberAttribute(2, IsRequired = false, Name = @"is_short", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool IsShort
        {
            get { return _IsShort ?? default; }
            set { _IsShort = value; }
        }
        /// <summary>
        /// Returns true if IsShort has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeIsShort() => _IsShort != null;

        /// <summary>
        /// Resets IsShort
        /// </summary>
        public void ResetIsShort() => _IsShort = default(bool?);

        /// <summary>
        /// quantity of the position, always positive number
        /// </summary>

        [global::ProtoBuf.ProtoMemberAttribute(3, Name = @"qty")]
        public global::Quarevia.Decimal Qty { get; set; }

        /// <summary>
        /// The average price of the position (weighted average between different trades, adjusted by those affecting the profit)
        /// </summary>
        private double? _Price;
        [global::ProtoBuf.ProtoMemberAttribute(4, IsRequired = false, Name = @"price", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public double Price
        {
            // An absent average price reads as 0.0, so a zero price here may mean "not sent".
            get { return _Price ?? default; }
            set { _Price = value; }
        }
        /// <summary>
        /// Returns true if Price has a value, otherwise false
        /// </summary>
        public bool ShouldSerializePrice() => _Price != null;

        /// <summary>
        /// Resets Price
        /// </summary>
        public void ResetPrice() => _Price = default(double?);

        private readonly List<AccountExtraAttribute> _ExtraAttributes = new()
        ;

        /// <summary>
        /// Additional information about the open position
        /// </summary>
        [global::ProtoBuf.ProtoMemberAttribute(5, Name = @"extra_attributes")]
        public List<AccountExtraAttribute> ExtraAttributes => _ExtraAttributes;

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
    }
    #endregion

    #region exchange balance manage
    /// <summary>
    /// the status of exchange balance, subscribed to by the client
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ExchangeBalanceStatus : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Ids of the subscriptions that this status is proved for
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"subscription_ids")]
        public uint[] SubscriptionIds { get; set; }

        /// <summary>
        /// Is status is snapshot - all other currencies balance exclude this currency balance
        /// </summary>
        private bool? _IsSnapshot;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"is_snapshot", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool IsSnapshot
        {
            // An absent is_snapshot on a balance status reads as false.
            get { return _IsSnapshot ?? default; }
            set { _IsSnapshot = value; }
        }
        /// <summary>
        /// Returns true if IsSnapshot has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeIsSnapshot() => _IsSnapshot != null;

        /// <summary>
        /// Resets IsSnapshot
        /// </summary>
        public void ResetIsSnapshot() => _IsSnapshot = default(bool?);

        /// <summary>
        /// Account id for which the data were requested
        /// When this field is specified, then subscription_ids should be omitted, because
        /// they will be used for another purposes. In this case such ExchangeBalance message
        /// should be handled like it would be returned requested subscription_id=0
        /// </summary>

        private int? _AccountId;
        /// <summary>
        /// Same ZigZag encoding and 0-when-unset behaviour as the account id on the position
        /// status.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId
        {
            get { return _AccountId ?? default; }
            set { _AccountId = value; }
        }
        /// <summary>
        /// Returns true if AccountId has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeAccountId() => _AccountId != null;

        /// <summary>
        /// Resets AccountId
        /// </summary>
        public void ResetAccountId() => _AccountId = default(int?);

        /// <summary>
        /// Never null and filled in place; an empty list writes nothing for tag 4.
        /// </summary>
        private readonly List<ExchangeCurrencyBalance> _Balances = new();

        /// <summary>
        /// The set of currency balances
        /// </summary>
        [global::ProtoBuf.ProtoMemberAttribute(4, Name = @"balances")]
        public List<ExchangeCurrencyBalance> Balances => _Balances;

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
    }

    /// <summary>
    /// The balance of a exchange currency
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ExchangeCurrencyBalance : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// The ISO currency code of this currency balance
        /// </summary>
        private string _Currency;
        [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = false, Name = @"currency", DataFormat = global::ProtoBuf.DataFormat.Default)]
        [System.ComponentModel.DefaultValue("")]
        public string Currency
        {
            // An unset currency reads as an empty string rather than null, so callers need not
            // null-check it, but "" can mean "not sent".
            get { return _Currency ?? (""); }
            set { _Currency = value; }
        }
        /// <summary>
        /// Returns true if Currency has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeCurrency() => _Currency != null;

        /// <summary>
        /// Resets Currency
        /// </summary>
        public void ResetCurrency() => _Currency = null;

        /// <summary>
        /// The cash balance for the currency at the calculation time in currency
        /// </summary>
        private double? _CashBalance;
        [global::ProtoBuf.ProtoMemberAttribute(2, IsRequired = false, Name = @"cash_balance", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public double CashBalance
        {
            // An absent cash balance reads as 0.0; use ShouldSerializeCashBalance to tell it from
            // a reported zero.
            get { return _CashBalance ?? default; }
            set { _CashBalance = value; }
        }
        /// <summary>
        /// Returns true if CashBalance has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeCashBalance() => _CashBalance != null;

        /// <summary>
        /// Resets CashBalance
        /// </summary>
        public void ResetCashBalance() => _CashBalance = default(double?);

        private readonly List<AccountExtraAttribute> _ExtraAttributes = new()
        ;

        /// <summary>
        /// Additional information about the cash balance
        /// </summary>
        [global::ProtoBuf.ProtoMemberAttribute(3, Name = @"extra_attributes")]
        public List<AccountExtraAttribute> ExtraAttributes => _ExtraAttributes;

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
    }
    #endregion

    /// <summary>
    /// Exchange generic contract for extra attributes
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class AccountExtraAttribute : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// The attribute name, that can be used for associations based on it too
        /// </summary>
        private string _Name;
        [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = false, Name = @"name", DataFormat = global::ProtoBuf.DataFormat.Default)]
        [System.ComponentModel.DefaultValue("")]
        public string Name
        {
            // Name, DisplayName and Value all read as "" when unset and are written only after a
            // non-null assignment.
            get { return _Name ?? (""); }
            set { _Name = value; }
        }
        /// <summary>
        /// Returns true if Name has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeName() => _Name != null;

        /// <summary>
        /// Resets Name
        /// </summary>
        public void ResetName() => _Name = null;

        /// <summary>
        /// The the attribute name return specific to user, with which this attribute was requested
        /// </summary>

        private string _DisplayName;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"display_name", DataFormat = global::ProtoBuf.DataFormat.Default)]
        [System.ComponentModel.DefaultValue("")]
        public string DisplayName
        {
            get { return _DisplayName ?? (""); }
            set { _DisplayName = value; }
        }
        /// <summary>
        /// Returns true if DisplayName has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeDisplayName() => _DisplayName != null;

        /// <summary>
        /// Resets DisplayName
        /// </summary>
        public void ResetDisplayName() => _DisplayName = null;

        /// <summary>
        /// The attribute value, that can be used for associations based on it too
        /// </summary>
        private string _Value;
        [global::ProtoBuf.ProtoMemberAttribute(3, IsRequired = false, Name = @"value", DataFormat = global::ProtoBuf.DataFormat.Default)]
        [System.ComponentModel.DefaultValue("")]
        public string Value
        {
            get { return _Value ?? (""); }
            set { _Value = value; }
        }
        /// <summary>
        /// Returns true if Value has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeValue() => _Value != null;

        /// <summary>
        /// Resets Value
        /// </summary>
        public void ResetValue() => _Value = null;

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }

    }

    /// <summary>
    /// Request for the historical orders status. see also 
    /// OrderHistoryLoadRequest, OrderHistoryLoad, OrderStatusSubscribeRequest, OrderStatusSubscribeResponse
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class HistoricalOrdersRequest : global::ProtoBuf.IExtensible
    {

        /// <summary>
        /// Required field: protobuf-net always writes from_date, even when it is 0, and has no
        /// Should/Reset pair for it.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"from_date", IsRequired = true, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long FromDate { get; set; }

        /// <summary>
        /// Only ToDate is optional in the range; when unset it reads as 0 and is not sent.
        /// </summary>
        private long? _ToDate;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"to_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ToDate
        {
            get { return _ToDate ?? default; }
            set { _ToDate = value; }
        }
        /// <summary>
        /// Returns true if ToDate has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeToDate() => _ToDate != null;

        /// <summary>
        /// Resets ToDate
        /// </summary>
        public void ResetToDate() => _ToDate = default(long?);

        /// <summary>
        /// Zero means current account id
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, Name = @"account_ids", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int[] AccountIds { get; set; }

        /// <summary>
        /// An absent flag reads as false, so cross orders are left out unless the field is set to
        /// true.
        /// </summary>
        private bool? _IncludeCrossOrders;
        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name = @"include_cross_orders", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool IncludeCrossOrders
        {
            get { return _IncludeCrossOrders ?? default; }
            set { _IncludeCrossOrders = value; }
        }
        /// <summary>
        /// Returns true if IncludeCrossOrders has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeIncludeCrossOrders() => _IncludeCrossOrders != null;

        /// <summary>
        /// Resets IncludeCrossOrders
        /// </summary>
        public void ResetIncludeCrossOrders() => _IncludeCrossOrders = default(bool?);

        /// <summary>
        /// A null filter is not written; the message carries no order_snapshot_filter in that case.
        /// </summary>
        [global::ProtoBuf.ProtoMember(5, Name = @"order_snapshot_filter")]
        public OrderSnapshotFilter OrderSnapshotFilter { get; set; }

        /// <summary>
        /// An unset limit reads as 0 and is not sent; an explicit 0 is sent, and the two differ
        /// only through ShouldSerializeMaxOrderStatusCount.
        /// </summary>
        private uint? _MaxOrderStatusCount ;
        [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name = @"max_order_status_count", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public uint MaxOrderStatusCount
        {
            get { return _MaxOrderStatusCount ?? default; }
            set { _MaxOrderStatusCount = value; }
        }
        /// <summary>
        /// Returns true if MaxOrderStatusCount has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeMaxOrderStatusCount() => _MaxOrderStatusCount!= null;

        /// <summary>
        /// Resets MaxOrderStatusCount
        /// </summary>
        public void ResetMaxOrderStatusCount() => _MaxOrderStatusCount = default(uint?);

        private uint? _MaxTransactionStatusCount;
        [global::ProtoBuf.ProtoMember(7, IsRequired = false, Name = @"max_transaction_status_count", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public uint MaxTransactionStatusCount
        {
            get { return _MaxTransactionStatusCount ?? default; }
            set { _MaxTransactionStatusCount = value; }
        }
        /// <summary>
        /// Returns true if MaxTransactionStatusCount has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeMaxTransactionStatusCount() => _MaxTransactionStatusCount != null;

        /// <summary>
        /// Resets MaxTransactionStatusCount
        /// </summary>
        public void ResetMaxTransactionStatusCount() => _MaxTransactionStatusCount = default(uint?);

        /// <summary>
        /// An unset parent chain order id reads as "" and is omitted from the message.
        /// </summary>
        private string _ParentChainOrderId;
        [global::ProtoBuf.ProtoMember(8, IsRequired = false, Name = @"parent_chain_order_id", DataFormat = global::ProtoBuf.DataFormat.Default)]
        [System.ComponentModel.DefaultValue("")]
        public string ParentChainOrderId
        {
            get { return _ParentChainOrderId ?? (""); }
            set { _ParentChainOrderId = value; }
        }
        /// <summary>
        /// Returns true if ParentChainOrderId has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeParentChainOrderId() => _ParentChainOrderId != null;

        /// <summary>
        /// Resets ParentChainOrderId
        /// </summary>
        public void ResetParentChainOrderId() => _ParentChainOrderId = null;

        private bool? _IncludeAlgoStrategyChildOrders;
        [global::ProtoBuf.ProtoMember(9, IsRequired = false, Name = @"include_algo_strategy_child_orders", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool IncludeAlgoStrategyChildOrders
        {
            get { return _IncludeAlgoStrategyChildOrders ?? default; }
            set { _IncludeAlgoStrategyChildOrders = value; }
        }
        /// <summary>
        /// Returns true if IncludeAlgoStrategyChildOrders has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeIncludeAlgoStrategyChildOrders() => _IncludeAlgoStrategyChildOrders != null;

        /// <summary>
        /// Resets IncludeAlgoStrategyChildOrders
        /// </summary>
        public void ResetIncludeAlgoStrategyChildOrders() => _IncludeAlgoStrategyChildOrders = default(bool?);

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
        private global::ProtoBuf.IExtension __pbn__extensionData;
    }

    /// <summary>
    /// Report, generated in response to OrderStatusRequest, OrderStatusSubscribeRequest or OrderUnsubscribeRequest
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class HistoricalOrdersReport : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Tag 2 and 3 follow order_statuses at tag 1 declared further down; declaration order in
        /// the class does not affect the wire tags.
        /// </summary>
        private bool? _OrderStatusLimitReached;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"order_status_limit_reached", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool OrderStatusLimitReached
        {
            get { return _OrderStatusLimitReached ?? default; }
            set { _OrderStatusLimitReached = value; }
        }
        /// <summary>
        /// Returns true if OrderStatusLimitReached has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeOrderStatusLimitReached() => _OrderStatusLimitReached != null;

        /// <summary>
        /// Resets OrderStatusLimitReached
        /// </summary>
        public void ResetOrderStatusLimitReached() => _OrderStatusLimitReached = default(bool?);

        private bool? _TransactionStatusLimitReached;
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"transaction_status_limit_reached", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool TransactionStatusLimitReached
        {
            get { return _TransactionStatusLimitReached ?? default; }
            set { _TransactionStatusLimitReached = value; }
        }
        /// <summary>
        /// Returns true if TransactionStatusLimitReached has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeTransactionStatusLimitReached() => _TransactionStatusLimitReached != null;

        /// <summary>
        /// Resets TransactionStatusLimitReached
        /// </summary>
        public void ResetTransactionStatusLimitReached() => _TransactionStatusLimitReached = default(bool?);

        /// <summary>
        /// Getter-only and initialised, so OrderStatuses is never null and the deserializer appends
        /// into it.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"order_statuses")]
        public List<Order2.OrderStatus> OrderStatuses { get; } = new();

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
        private global::ProtoBuf.IExtension __pbn__extensionData;
    }

    [global::ProtoBuf.ProtoContract()]
    public class BrokerageTradingFeatureEntitlementRequest : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// A null array writes no account ids; each id is ZigZag encoded.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"account_ids", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int[] AccountIds { get; set; }

        /// <summary>
        /// Additional extensible fields
        /// </summary>

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
        private global::ProtoBuf.IExtension __pbn__extensionData;
    }

    [global::ProtoBuf.ProtoContract()]
    public class BrokerageTradingFeatureEntitlementReport : global::ProtoBuf.IExtensible
    {
        [global::ProtoBuf.ProtoMember(1, Name = @"trading_feature_entitlements")]
        public List<TradingFeatureEntitlementEntry> TradingFeatureEntitlements { get; } = new();

        /// <summary>
        /// Additional extensible fields
        /// </summary>

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
        private global::ProtoBuf.IExtension __pbn__extensionData;
    }

    [global::ProtoBuf.ProtoContract()]
    public class TradingFeatureEntitlementEntry : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// An unset account id reads as 0.
        /// </summary>
        private int? _AccountId;
        [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId
        {
            get { return _AccountId ?? default; }
            set { _AccountId = value; }
        }
        /// <summary>
        /// Returns true if AccountId has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeAccountId() => _AccountId != null;

        /// <summary>
        /// Resets AccountId
        /// </summary>
        public void ResetAccountId() => _AccountId = default(int?);

        /// <summary>
        /// An unset entitlement reads as 0 and is only sent when assigned.
        /// </summary>
        private uint? _Entitlement;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"entitlement", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public uint Entitlement
        {
            get { return _Entitlement ?? default; }
            set { _Entitlement = value; }
        }
        /// <summary>
        /// Returns true if Entitlement has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeEntitlement() => _Entitlement != null;

        /// <summary>
        /// Resets Entitlement
        /// </summary>
        public void ResetEntitlement() => _Entitlement = default(uint?);

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
        private global::ProtoBuf.IExtension __pbn__extensionData;
    }

    /// <summary>
    /// Carries no fields of its own; only extension data, if any, is serialized.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class CareAutoActivationParametersRequest : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Additional extensible fields
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
        private global::ProtoBuf.IExtension __pbn__extensionData;
    }

    [global::ProtoBuf.ProtoContract()]
    public class CareAutoActivationParametersReport : global::ProtoBuf.IExtensible
    {
        [global::ProtoBuf.ProtoMember(1, Name = @"parameters")]
        public List<CareAutoActivationParameters> Parameters { get; } = new();

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
        private global::ProtoBuf.IExtension __pbn__extensionData;
    }

    [global::ProtoBuf.ProtoContract()]
    public class CareAutoActivationParameters : global::ProtoBuf.IExtensible
    {
        private bool? _IsCurrentUserResponsibleForAutoActivation;
        /// <summary>
        /// Is current user responsible for auto activation
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"is_current_user_responsible_for_auto_activation", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool IsCurrentUserResponsibleForAutoActivation
        {
            // Falls back to false when unset, the same as default for bool.
            get { return _IsCurrentUserResponsibleForAutoActivation ?? false; }
            set { _IsCurrentUserResponsibleForAutoActivation = value; }
        }
        /// <summary>
        /// Returns true if IsCurrentUserResponsibleForAutoActivation has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeIsCurrentUserResponsibleForAutoActivation() => _IsCurrentUserResponsibleForAutoActivation != null;

        /// <summary>
        /// Resets IsCurrentUserResponsibleForAutoActivation
        /// </summary>
        public void ResetIsCurrentUserResponsibleForAutoActivation() => _IsCurrentUserResponsibleForAutoActivation = default(bool?);

        private uint? _BrokerageId;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"brokerage_id", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public uint BrokerageId
        {
            get { return _BrokerageId ?? default; }
            set { _BrokerageId = value; }
        }
        /// <summary>
        /// Returns true if BrokerageId has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeBrokerageId() => _BrokerageId != null;

        /// <summary>
        /// Resets BrokerageId
        /// </summary>
        public void ResetBrokerageId() => _BrokerageId = default(uint?);

        /// <summary>
        /// An unset maximum order quantity reads as 0; check ShouldSerializeMaxOrderQty before
        /// treating 0 as a limit.
        /// </summary>
        private uint? _MaxOrderQty;
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"max_order_qty", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public uint MaxOrderQty
        {
            get { return _MaxOrderQty ?? default; }
            set { _MaxOrderQty = value; }
        }
        /// <summary>
        /// Returns true if MaxOrderQty has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeMaxOrderQty() => _MaxOrderQty != null;

        /// <summary>
        /// Resets MaxOrderQty
        /// </summary>
        public void ResetMaxOrderQty() => _MaxOrderQty = default(uint?);

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
        private global::ProtoBuf.IExtension __pbn__extensionData;
    }

    /// <summary>
    /// Carries no fields of its own; only extension data, if any, is serialized.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class AccountRiskParametersRequest : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Additional extensible fields
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
        private global::ProtoBuf.IExtension __pbn__extensionData;
    }

    [global::ProtoBuf.ProtoContract()]
    public class AccountRiskParametersReport : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Never null; the report lists one entry per account it carries.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"account_risk_parameters")]
        public List<AccountRiskParameters> AccountRiskParameters { get; } = new();

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
        private global::ProtoBuf.IExtension __pbn__extensionData;
    }

    [global::ProtoBuf.ProtoContract()]
    public class AccountRiskParameters : global::ProtoBuf.IExtensible
    {
        private int? _AccountId;
        [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId
        {
            get { return _AccountId ?? default; }
            set { _AccountId = value; }
        }
        /// <summary>
        /// Returns true if AccountId has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeAccountId() => _AccountId != null;

        /// <summary>
        /// Resets AccountId
        /// </summary>
        public void ResetAccountId() => _AccountId = default(int?);

        private bool? _UseRealtimeCurrencyRates;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"use_realtime_currency_rates", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool UseRealtimeCurrencyRates
        {
            // An absent flag reads as false.
            get { return _UseRealtimeCurrencyRates ?? default; }
            set { _UseRealtimeCurrencyRates = value; }
        }
        /// <summary>
        /// Returns true if UseRealtimeCurrencyRates has a value, otherwise false
        /// </summary>
        public bool ShouldSerializeUseRealtimeCurrencyRates() => _UseRealtimeCurrencyRates != null;

        /// <summary>
        /// Resets UseRealtimeCurrencyRates
        /// </summary>
        public void ResetUseRealtimeCurrencyRates() => _UseRealtimeCurrencyRates = default(bool?);

        /// <summary>
        /// Additional extensible fields
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }
        private global::ProtoBuf.IExtension __pbn__extensionData;
    }
}
