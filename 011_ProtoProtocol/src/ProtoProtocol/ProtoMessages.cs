/*
 * Defines the protobuf-net data contracts for five message types, each a flat set of properties
 * mapped to fixed wire field numbers. Callers set properties and hand the object to protobuf-net,
 * which writes each member under its ProtoMember number and reads it back into a new instance. The
 * classes hold no logic and validate nothing; their only call is to protobuf-net's extension
 * helper. Each class keeps unrecognised fields in its own extension object, so data from a peer
 * that sends more fields survives a round trip. The three SnapTypeEnum types nested in
 * OrderInfoMsg, BracketInfoMsg and PositionInfoMsg are distinct types that share a name, and only
 * the first has HistPos.
 */
using System;
using ProtoBuf;
using System.ComponentModel;

namespace ProtoProtocol
{
/// <summary>
/// ProtoContract makes protobuf-net treat the class as a message. Only properties that carry
/// ProtoMember are written, so a new property added without that attribute never reaches the wire.
/// </summary>
[global::ProtoBuf.ProtoContractAttribute()]
public class OrderInfoMsg : global::ProtoBuf.IExtensible
{
    /// <summary>
    /// Holds fields whose numbers this class does not declare, as protobuf-net reads them, so they
    /// are written back out when the object is serialized again. It stays null until protobuf-net
    /// asks for it with createIfMissing true.
    /// </summary>
    private global::ProtoBuf.IExtension extensionObject;

		/// <summary>
		/// Backing fields start at their type defaults. protobuf-net omits members equal to their
		/// default, so a zero price, quantity or id is sent as an absent field and read back as the
		/// same zero.
		/// </summary>
		private long _ContractId;
		private long _OrgServerId;
		private int _OrgClientId;
		private long _SeqServerId;
		private int _SeqClientId;
		private double _OrderPrice;
		private double _OrderLimitPrice;
		private int _PendingQty;
		private int _FilledQty;
		private OrderTypeEnum _OrderType;
		private OrderInfoMsg.OrderStateEnum _OrderState;
		private double _AvgPrice;
		private OrderInfoMsg.SnapTypeEnum _SnapType;
		private long _AccNumber;
		/// <summary>
		/// Initialised to String.Empty to match DefaultValue("") on the property. An empty string
		/// is not written, and when the field is absent the new instance keeps this initializer, so
		/// readers see an empty string rather than null.
		/// </summary>
		private string _Reason = global::System.String.Empty;
		private string _FeedSymbol = global::System.String.Empty;
		private string _Isin = global::System.String.Empty;
		private long _OcoLinkedGroupId;
		/// <summary>
		/// A new instance holds null here, not an empty array, so code that reads the ids must
		/// allow for null.
		/// </summary>
		private long[] _OcoLinkedOrderIds;
		private long _OcoParentOrderId;
		private long _PositionLinkId;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
    {
        // Creates the extension store in extensionObject on demand when createIfMissing is true.
        // Otherwise it returns whatever is already there, which may be null.
        return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
    }
		/// <summary>
		/// ZigZag maps to the protobuf sint64 encoding, so small negative values stay short. Both
		/// the number 1 and this format must match the peer's schema; changing either makes
		/// messages decode into the wrong member or value.
		/// </summary>
		[global::ProtoBuf.ProtoMemberAttribute(1, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long ContractId
		{
			get { return _ContractId; }
			set { _ContractId = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(2, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long OrgServerId
		{
			get { return _OrgServerId; }
			set { _OrgServerId = value; }
		}
		/// <summary>
		/// Without a DataFormat, this int uses plain varint (protobuf int32), and a peer must not
		/// read it as sint32. Example: -1 encodes in one byte under ZigZag but takes ten bytes
		/// here.
		/// </summary>
		[global::ProtoBuf.ProtoMemberAttribute(3)]
		public int OrgClientId
		{
			get { return _OrgClientId; }
			set { _OrgClientId = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(4)]
		public long SeqServerId
		{
			get { return _SeqServerId; }
			set { _SeqServerId = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(5)]
		public int SeqClientId
		{
			get { return _SeqClientId; }
			set { _SeqClientId = value; }
		}
		/// <summary>
		/// Doubles are written as fixed 64-bit values whatever their magnitude, so a zero price is
		/// the only one that costs nothing, because it is omitted.
		/// </summary>
		[global::ProtoBuf.ProtoMemberAttribute(6)]
		public double OrderPrice
		{
			get { return _OrderPrice; }
			set { _OrderPrice = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(7)]
		public double OrderLimitPrice
		{
			get { return _OrderLimitPrice; }
			set { _OrderLimitPrice = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(8)]
		public int PendingQty
		{
			get { return _PendingQty; }
			set { _PendingQty = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(9)]
		public int FilledQty
		{
			get { return _FilledQty; }
			set { _FilledQty = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(10)]
		public OrderTypeEnum OrderType
		{
			get { return _OrderType; }
			set { _OrderType = value; }
		}
		/// <summary>
		/// Submitted is 0, so a new instance reads as Submitted, and that state is never written
		/// because it equals the implicit default. A reader that sees no field 11 gets Submitted.
		/// </summary>
		[global::ProtoBuf.ProtoMemberAttribute(11)]
		public OrderInfoMsg.OrderStateEnum OrderState
		{
			get { return _OrderState; }
			set { _OrderState = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(12)]
		public double AvgPrice
		{
			get { return _AvgPrice; }
			set { _AvgPrice = value; }
		}
		/// <summary>
		/// SnapTypeEnum has no 0 member, so until this property is set it holds (SnapTypeEnum)0,
		/// which names none of the listed values.
		/// </summary>
		[global::ProtoBuf.ProtoMemberAttribute(13)]
		public OrderInfoMsg.SnapTypeEnum SnapType
		{
			get { return _SnapType; }
			set { _SnapType = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(14, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long AccNumber
		{
			get { return _AccNumber; }
			set { _AccNumber = value; }
		}
	/// <summary>
	/// DefaultValue("") tells protobuf-net that the empty string is the default, so Reason is
	/// written only when it holds text.
	/// </summary>
	[global::ProtoBuf.ProtoMemberAttribute(15)]
	[global::System.ComponentModel.DefaultValue("")]
	public string Reason
	{
		get { return _Reason; }
		set { _Reason = value; }
	}
	[global::ProtoBuf.ProtoMemberAttribute(16)]
	[global::System.ComponentModel.DefaultValue("")]
	public string FeedSymbol
	{
		get { return _FeedSymbol; }
		set { _FeedSymbol = value; }
	}
	[global::ProtoBuf.ProtoMemberAttribute(17)]
	[global::System.ComponentModel.DefaultValue("")]
	public string Isin
	{
		get { return _Isin; }
		set { _Isin = value; }
	}
		[global::ProtoBuf.ProtoMemberAttribute(18, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long OcoLinkedGroupId
		{
			get { return _OcoLinkedGroupId; }
			set { _OcoLinkedGroupId = value; }
		}
		/// <summary>
		/// IsPacked with ZigZag writes all ids as one length-prefixed block of sint64 varints, not
		/// one tag per element. For the ids 1, -1 and 2, the zigzag values are 2, 1 and 4, each one
		/// byte.
		/// </summary>
		[global::ProtoBuf.ProtoMemberAttribute(19, DataFormat = global::ProtoBuf.DataFormat.ZigZag, IsPacked = true)]
		public long[] OcoLinkedOrderIds
		{
			get { return _OcoLinkedOrderIds; }
			set { _OcoLinkedOrderIds = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(20, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long OcoParentOrderId
		{
			get { return _OcoParentOrderId; }
			set { _OcoParentOrderId = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(21, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long PositionLinkId
		{
			get { return _PositionLinkId; }
			set { _PositionLinkId = value; }
		}
  /// <summary>
  /// Enums nested here are separate types from the other classes' enums of the same name. Changing
  /// their numeric values changes what existing messages decode to.
  /// </summary>
  [global::ProtoBuf.ProtoContractAttribute()]
  public enum OrderStateEnum
  {
    Submitted = 0,
    Canceled = 1,
    Error = 2,
    ErrorModify = 3
  }
  
  [global::ProtoBuf.ProtoContractAttribute()]
  public enum SnapTypeEnum
  {
    /// <summary>
    /// HistPos = 3 exists only in this SnapTypeEnum. The bracket and position variants stop at
    /// RealTime = 2, so a plain cast of 3 into them gives an unnamed value.
    /// </summary>
    Historical = 1,
    RealTime = 2,
    HistPos = 3
  }
  
}

/// <summary>
/// Uses the same field numbers as OrderInfoMsg for 13 to 17 (snap type, account number, reason,
/// feed symbol, isin), but the two classes are independent types with no shared base.
/// </summary>
[global::ProtoBuf.ProtoContractAttribute()]
public class BracketInfoMsg : global::ProtoBuf.IExtensible
{
    private global::ProtoBuf.IExtension extensionObject;

		private long _ContractId;
		private long _ParentOrderId;
		private long _OcoGroupId;
		private long _BracketId;
		private int _SeqClientId;
		private double _Price;
		private int _Ticks;
		private double _CalculatedPrice;
		private int _TotalQty;
		private int _ReleasedQty;
		private bool _IsTarget;
		private BracketInfoMsg.BracketStateEnum _BracketState;
		private BracketInfoMsg.SnapTypeEnum _SnapType;
		private long _AccNumber;
		private string _Reason = global::System.String.Empty;
		private string _FeedSymbol = global::System.String.Empty;
		private string _Isin = global::System.String.Empty;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
    {
        return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
    }
		[global::ProtoBuf.ProtoMemberAttribute(1, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long ContractId
		{
			get { return _ContractId; }
			set { _ContractId = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(2, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long ParentOrderId
		{
			get { return _ParentOrderId; }
			set { _ParentOrderId = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(3, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long OcoGroupId
		{
			get { return _OcoGroupId; }
			set { _OcoGroupId = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(4, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long BracketId
		{
			get { return _BracketId; }
			set { _BracketId = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(5)]
		public int SeqClientId
		{
			get { return _SeqClientId; }
			set { _SeqClientId = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(6)]
		public double Price
		{
			get { return _Price; }
			set { _Price = value; }
		}
		/// <summary>
		/// Ticks is the only int in this class with ZigZag (sint32), so a negative tick count such
		/// as -3 encodes as 5 in one byte.
		/// </summary>
		[global::ProtoBuf.ProtoMemberAttribute(7, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public int Ticks
		{
			get { return _Ticks; }
			set { _Ticks = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(8)]
		public double CalculatedPrice
		{
			get { return _CalculatedPrice; }
			set { _CalculatedPrice = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(9)]
		public int TotalQty
		{
			get { return _TotalQty; }
			set { _TotalQty = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(10)]
		public int ReleasedQty
		{
			get { return _ReleasedQty; }
			set { _ReleasedQty = value; }
		}
		/// <summary>
		/// A false value equals the default and is not written, so an absent field 11 reads back as
		/// false.
		/// </summary>
		[global::ProtoBuf.ProtoMemberAttribute(11)]
		public bool IsTarget
		{
			get { return _IsTarget; }
			set { _IsTarget = value; }
		}
		/// <summary>
		/// Waiting is 0, so it is the state of a new instance and the one left unwritten on the
		/// wire.
		/// </summary>
		[global::ProtoBuf.ProtoMemberAttribute(12)]
		public BracketInfoMsg.BracketStateEnum BracketState
		{
			get { return _BracketState; }
			set { _BracketState = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(13)]
		public BracketInfoMsg.SnapTypeEnum SnapType
		{
			get { return _SnapType; }
			set { _SnapType = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(14, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long AccNumber
		{
			get { return _AccNumber; }
			set { _AccNumber = value; }
		}
	[global::ProtoBuf.ProtoMemberAttribute(15)]
	[global::System.ComponentModel.DefaultValue("")]
	public string Reason
	{
		get { return _Reason; }
		set { _Reason = value; }
	}
	[global::ProtoBuf.ProtoMemberAttribute(16)]
	[global::System.ComponentModel.DefaultValue("")]
	public string FeedSymbol
	{
		get { return _FeedSymbol; }
		set { _FeedSymbol = value; }
	}
	[global::ProtoBuf.ProtoMemberAttribute(17)]
	[global::System.ComponentModel.DefaultValue("")]
	public string Isin
	{
		get { return _Isin; }
		set { _Isin = value; }
	}
  [global::ProtoBuf.ProtoContractAttribute()]
  public enum BracketStateEnum
  {
    Waiting = 0,
    Submitted = 1,
    Cancelled = 2,
    Error = 3
  }
  
  [global::ProtoBuf.ProtoContractAttribute()]
  public enum SnapTypeEnum
  {
    Historical = 1,
    RealTime = 2
  }
  
}

/// <summary>
/// Carries a text field and an account number under numbers 1 and 2. The number is ZigZag-encoded
/// like the account numbers of the other messages.
/// </summary>
[global::ProtoBuf.ProtoContractAttribute()]
public class LogInfoMsg : global::ProtoBuf.IExtensible
{
    private global::ProtoBuf.IExtension extensionObject;

		private string _Msg = global::System.String.Empty;
		private long _AccNumber;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
    {
        return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
    }
	/// <summary>
	/// With DefaultValue(""), empty text is not written, and on read the field keeps its
	/// String.Empty initializer.
	/// </summary>
	[global::ProtoBuf.ProtoMemberAttribute(1)]
	[global::System.ComponentModel.DefaultValue("")]
	public string Msg
	{
		get { return _Msg; }
		set { _Msg = value; }
	}
		[global::ProtoBuf.ProtoMemberAttribute(2, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long AccNumber
		{
			get { return _AccNumber; }
			set { _AccNumber = value; }
		}
}

/// <summary>
/// Unlike the int quantities of the order message, the quantities here are long with ZigZag, so
/// negative values stay compact on the wire.
/// </summary>
[global::ProtoBuf.ProtoContractAttribute()]
public class PositionInfoMsg : global::ProtoBuf.IExtensible
{
    private global::ProtoBuf.IExtension extensionObject;

		private long _ContractId;
		private long _OpenQuantity;
		private double _OpenPrice;
		private double _MarginUsed;
		private long _DailyBought;
		private long _DailySold;
		private double _DailyPl;
		private bool _HasOpenPl;
		private double _OpenPl;
		private double _DailyCommissions;
		private PositionInfoMsg.SnapTypeEnum _SnapType;
		private long _AccNumber;
		private string _FeedSymbol = global::System.String.Empty;
		private string _Isin = global::System.String.Empty;
		private long _PositionId;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
    {
        return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
    }
		[global::ProtoBuf.ProtoMemberAttribute(1, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long ContractId
		{
			get { return _ContractId; }
			set { _ContractId = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(2, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long OpenQuantity
		{
			get { return _OpenQuantity; }
			set { _OpenQuantity = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(3)]
		public double OpenPrice
		{
			get { return _OpenPrice; }
			set { _OpenPrice = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(4)]
		public double MarginUsed
		{
			get { return _MarginUsed; }
			set { _MarginUsed = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(5, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long DailyBought
		{
			get { return _DailyBought; }
			set { _DailyBought = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(6, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long DailySold
		{
			get { return _DailySold; }
			set { _DailySold = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(7)]
		public double DailyPl
		{
			get { return _DailyPl; }
			set { _DailyPl = value; }
		}
		/// <summary>
		/// HasOpenPl travels as its own field 8 next to OpenPl. Nothing here links the two, so
		/// setting one leaves the other unchanged.
		/// </summary>
		[global::ProtoBuf.ProtoMemberAttribute(8)]
		public bool HasOpenPl
		{
			get { return _HasOpenPl; }
			set { _HasOpenPl = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(9)]
		public double OpenPl
		{
			get { return _OpenPl; }
			set { _OpenPl = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(10)]
		public double DailyCommissions
		{
			get { return _DailyCommissions; }
			set { _DailyCommissions = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(11)]
		public PositionInfoMsg.SnapTypeEnum SnapType
		{
			get { return _SnapType; }
			set { _SnapType = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(12, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long AccNumber
		{
			get { return _AccNumber; }
			set { _AccNumber = value; }
		}
	[global::ProtoBuf.ProtoMemberAttribute(13)]
	[global::System.ComponentModel.DefaultValue("")]
	public string FeedSymbol
	{
		get { return _FeedSymbol; }
		set { _FeedSymbol = value; }
	}
	[global::ProtoBuf.ProtoMemberAttribute(14)]
	[global::System.ComponentModel.DefaultValue("")]
	public string Isin
	{
		get { return _Isin; }
		set { _Isin = value; }
	}
		/// <summary>
		/// PositionId takes field 15, after the string fields, so a message without it still
		/// decodes, with PositionId left at 0.
		/// </summary>
		[global::ProtoBuf.ProtoMemberAttribute(15, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long PositionId
		{
			get { return _PositionId; }
			set { _PositionId = value; }
		}
  [global::ProtoBuf.ProtoContractAttribute()]
  public enum SnapTypeEnum
  {
    Historical = 1,
    RealTime = 2
  }
  
}

/// <summary>
/// Balance and limit values are all doubles sent as fixed 64-bit fields. Only AccNumber uses
/// ZigZag, and only Description is a string with an empty default.
/// </summary>
[global::ProtoBuf.ProtoContractAttribute()]
public class BalanceMsg : global::ProtoBuf.IExtensible
{
    private global::ProtoBuf.IExtension extensionObject;

		private double _Balance;
		private long _AccNumber;
		private string _Description = global::System.String.Empty;
		private double _MarginUsed;
		private double _StopDrawdownOverall;
		private double _StopDrawdownIntraday;
		private double _ProfitTarget;
		private double _MarginAvailable;
		private double _StopDrawdownWeekly;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
    {
        return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing);
    }
		[global::ProtoBuf.ProtoMemberAttribute(1)]
		public double Balance
		{
			get { return _Balance; }
			set { _Balance = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(2, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
		public long AccNumber
		{
			get { return _AccNumber; }
			set { _AccNumber = value; }
		}
	[global::ProtoBuf.ProtoMemberAttribute(3)]
	[global::System.ComponentModel.DefaultValue("")]
	public string Description
	{
		get { return _Description; }
		set { _Description = value; }
	}
		[global::ProtoBuf.ProtoMemberAttribute(4)]
		public double MarginUsed
		{
			get { return _MarginUsed; }
			set { _MarginUsed = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(5)]
		public double StopDrawdownOverall
		{
			get { return _StopDrawdownOverall; }
			set { _StopDrawdownOverall = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(6)]
		public double StopDrawdownIntraday
		{
			get { return _StopDrawdownIntraday; }
			set { _StopDrawdownIntraday = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(7)]
		public double ProfitTarget
		{
			get { return _ProfitTarget; }
			set { _ProfitTarget = value; }
		}
		[global::ProtoBuf.ProtoMemberAttribute(8)]
		public double MarginAvailable
		{
			get { return _MarginAvailable; }
			set { _MarginAvailable = value; }
		}
		/// <summary>
		/// StopDrawdownWeekly is field 9, declared after MarginAvailable. Field numbers, not
		/// declaration order, decide how it is matched on the wire.
		/// </summary>
		[global::ProtoBuf.ProtoMemberAttribute(9)]
		public double StopDrawdownWeekly
		{
			get { return _StopDrawdownWeekly; }
			set { _StopDrawdownWeekly = value; }
		}
}
}
