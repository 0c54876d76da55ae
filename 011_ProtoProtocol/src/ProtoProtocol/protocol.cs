/*
 * Defines protobuf-net message contracts for symbol lookups, cancel/flat requests with
 * per-contract errors, a bracket insert report, account status updates, and fill, trade and
 * fill-trade reports. Each class only holds data: ProtoMember attributes bind its properties to
 * wire field numbers, and the serializer reads and writes the bytes. The lookup and cancel/flat
 * request and response classes, and the bracket report, all put RequestId at field 1. Every class
 * implements IExtensible, so fields a reader does not recognise are kept and written back out
 * rather than dropped.
 */
namespace ProtoProtocol {
  [global::ProtoBuf.ProtoContract()]
  public class SymbolLookupReqMsg : global::ProtoBuf.IExtensible {
    /// <summary>
    /// ZigZag maps signed values to unsigned ones before varint encoding, so small negative numbers
    /// stay short: 0→0, -1→1, 1→2, -2→3. Sender and receiver must agree on this format for field 1.
    /// A value written as a plain varint would decode as a different number.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long RequestId {
      get {return __pbn__RequestId;}
      set {__pbn__RequestId = value;}
    }
    private long __pbn__RequestId;

    /// <summary>
    /// With IsRequired = false and DefaultValue(""), protobuf-net does not write Filter when it
    /// equals the empty string. On read, a missing field leaves the initializer's "" in place, so
    /// an empty filter and an absent one look the same to the receiver.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"Filter")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Filter {
      get {return __pbn__Filter;}
      set {__pbn__Filter = value;}
    }
    /// <summary>
    /// The initializer must match the DefaultValue attribute above. If they differed, an omitted
    /// field would read back as the initializer while the writer had skipped it as the attribute
    /// value.
    /// </summary>
    private string __pbn__Filter = "";

    /// <summary>
    /// Holds unknown fields from decoded messages. It stays null until the library is asked to
    /// create it through GetExtensionObject, so most instances carry no extra storage.
    /// </summary>
    private global::ProtoBuf.IExtension __pbn__SymbolLookupReqMsgextensionObject;
    /// <summary>
    /// This is an explicit interface implementation, so it is reached only through IExtensible,
    /// which is how the serializer calls it. The flag is passed straight to the library, and the
    /// ref lets the library store a newly created extension back into the field.
    /// </summary>
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool s)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__SymbolLookupReqMsgextensionObject, s);
  }

  [global::ProtoBuf.ProtoContract()]
  public class SymbolLookupRespMsg : global::ProtoBuf.IExtensible {
    [global::ProtoBuf.ProtoMember(1, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long RequestId {
      get {return __pbn__RequestId;}
      set {__pbn__RequestId = value;}
    }
    private long __pbn__RequestId;

    /// <summary>
    /// The list is readonly and initialized here, so Symbols is never null. protobuf-net appends
    /// decoded entries to this existing list instead of replacing it. Deserializing into an
    /// instance that already has entries therefore adds to them.
    /// </summary>
    private readonly global::System.Collections.Generic.List<SymbolLookupInfo> _Symbols = new global::System.Collections.Generic.List<SymbolLookupInfo>();
    /// <summary>
    /// Field 2 is repeated: each SymbolLookupInfo is written as its own length-delimited entry
    /// under tag 2, and an empty list writes nothing at all.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2)]
    public global::System.Collections.Generic.List<SymbolLookupInfo> Symbols => _Symbols;

    private global::ProtoBuf.IExtension __pbn__SymbolLookupRespMsgextensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool s)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__SymbolLookupRespMsgextensionObject, s);
  }

  [global::ProtoBuf.ProtoContract()]
  public class SymbolLookupInfo : global::ProtoBuf.IExtensible {
    /// <summary>
    /// The three string fields below follow the same rule as Filter: empty strings are not sent and
    /// read back as "".
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name=@"Symbol")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Symbol {
      get {return __pbn__Symbol;}
      set {__pbn__Symbol = value;}
    }
    private string __pbn__Symbol = "";

    [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"Description")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Description {
      get {return __pbn__Description;}
      set {__pbn__Description = value;}
    }
    private string __pbn__Description = "";

    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"Exchange")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Exchange {
      get {return __pbn__Exchange;}
      set {__pbn__Exchange = value;}
    }
    private string __pbn__Exchange = "";

    /// <summary>
    /// Doubles are written as fixed 64-bit values. There is no DefaultValue, so protobuf-net's
    /// implicit zero default omits 0.0, and an absent TickSize reads as 0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4)]
    public double TickSize {
      get {return __pbn__TickSize;}
      set {__pbn__TickSize = value;}
    }
    private double __pbn__TickSize;

    [global::ProtoBuf.ProtoMember(5)]
    public double OrderCommission {
      get {return __pbn__OrderCommission;}
      set {__pbn__OrderCommission = value;}
    }
    private double __pbn__OrderCommission;

    private global::ProtoBuf.IExtension __pbn__SymbolLookupInfoextensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool s)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__SymbolLookupInfoextensionObject, s);
  }

  [global::ProtoBuf.ProtoContract()]
  public class CancelFlatReqMsg : global::ProtoBuf.IExtensible {
    /// <summary>
    /// Enum members go on the wire as their integer values. The Name in each ProtoEnum only sets
    /// the identifier used in a generated schema, so renaming a member is harmless but renumbering
    /// one changes what old messages mean.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum ActionEnum
    {
            
      /// <summary>
      /// Flat is 0, the implicit default, so it is never written. A request whose Action was left
      /// unset, or that arrives without field 4, decodes as Flat.
      /// </summary>
      [global::ProtoBuf.ProtoEnum(Name=@"FLAT")]
      Flat = 0,
            
      [global::ProtoBuf.ProtoEnum(Name=@"CANCEL")]
      Cancel = 1,
            
      [global::ProtoBuf.ProtoEnum(Name=@"FLAT_CANCEL")]
      FlatCancel = 2,
    }

    [global::ProtoBuf.ProtoMember(1, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long RequestId {
      get {return __pbn__RequestId;}
      set {__pbn__RequestId = value;}
    }
    private long __pbn__RequestId;

    /// <summary>
    /// The account number uses the same ZigZag encoding as the request id, so both ends must agree
    /// on the format for field 2 as well.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long AccNumber {
      get {return __pbn__AccNumber;}
      set {__pbn__AccNumber = value;}
    }
    private long __pbn__AccNumber;

    /// <summary>
    /// The ids are packed: they are written as one length-delimited block of ZigZag varints rather
    /// than one tag per id. For example, ids 1 and -1 become the bytes 2 and 1 after a single tag
    /// and length. The array has no initializer, so ContractsIds is null on a new instance until it
    /// is assigned or ids are read.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, Name=@"ContractsId", DataFormat = global::ProtoBuf.DataFormat.ZigZag, IsPacked = true)]
    public long[] ContractsIds
    {
      get => __pbn__ContractsIds;
      set => __pbn__ContractsIds = value;
    }
    private long[] __pbn__ContractsIds;

    /// <summary>
    /// Action uses the default varint format, not ZigZag, which suits the enum's non-negative
    /// values. Any value added to ActionEnum must keep the existing numbers, because only the
    /// number is stored.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4)]
    public CancelFlatReqMsg.ActionEnum Action {
      get {return __pbn__Action;}
      set {__pbn__Action = value;}
    }
    private CancelFlatReqMsg.ActionEnum __pbn__Action;

    private global::ProtoBuf.IExtension __pbn__CancelFlatReqMsgextensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool s)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__CancelFlatReqMsgextensionObject, s);
  }

  [global::ProtoBuf.ProtoContract()]
  public class CancelFlatRespMsg : global::ProtoBuf.IExtensible {
    [global::ProtoBuf.ProtoMember(1, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long RequestId {
      get {return __pbn__RequestId;}
      set {__pbn__RequestId = value;}
    }
    private long __pbn__RequestId;

    /// <summary>
    /// Mirrors the request's field 2 with the same ZigZag format.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long AccNumber {
      get {return __pbn__AccNumber;}
      set {__pbn__AccNumber = value;}
    }
    private long __pbn__AccNumber;

    /// <summary>
    /// Like Symbols, the list is created once and filled by appending during deserialization. A
    /// response that carries no error entries decodes to an empty list, not null.
    /// </summary>
    private readonly global::System.Collections.Generic.List<CancelFlatErrorDetail> _Errors = new global::System.Collections.Generic.List<CancelFlatErrorDetail>();
    [global::ProtoBuf.ProtoMember(3)]
    public global::System.Collections.Generic.List<CancelFlatErrorDetail> Errors => _Errors;

    private global::ProtoBuf.IExtension __pbn__CancelFlatRespMsgextensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool s)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__CancelFlatRespMsgextensionObject, s);
  }

  [global::ProtoBuf.ProtoContract()]
  public class CancelFlatErrorDetail : global::ProtoBuf.IExtensible {
    /// <summary>
    /// ContractId is ZigZag-encoded like the ids in CancelFlatReqMsg.ContractsIds, so the two
    /// decode to the same number for the same id.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long ContractId {
      get {return __pbn__ContractId;}
      set {__pbn__ContractId = value;}
    }
    private long __pbn__ContractId;

    /// <summary>
    /// Same empty-string default rule as the other string fields: an empty Error is not sent.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"Error")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Error {
      get {return __pbn__Error;}
      set {__pbn__Error = value;}
    }
    private string __pbn__Error = "";

    private global::ProtoBuf.IExtension __pbn__CancelFlatErrorDetailextensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool s)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__CancelFlatErrorDetailextensionObject, s);
  }

  [global::ProtoBuf.ProtoContract()]
  public class BracketInsertReportMsg : global::ProtoBuf.IExtensible {
    [global::ProtoBuf.ProtoMember(1, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long RequestId {
      get {return __pbn__RequestId;}
      set {__pbn__RequestId = value;}
    }
    private long __pbn__RequestId;

    /// <summary>
    /// A bool travels as a varint 0 or 1. false is the implicit default and is omitted, so a report
    /// with Success unset reads as false.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2)]
    public bool Success {
      get {return __pbn__Success;}
      set {__pbn__Success = value;}
    }
    private bool __pbn__Success;

    /// <summary>
    /// Reason defaults to "", so a report sent without one reads back with an empty string rather
    /// than null.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"Reason")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Reason {
      get {return __pbn__Reason;}
      set {__pbn__Reason = value;}
    }
    private string __pbn__Reason = "";

    private global::ProtoBuf.IExtension __pbn__BracketInsertReportMsgextensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool s)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__BracketInsertReportMsgextensionObject, s);
  }

  [global::ProtoBuf.ProtoContract()]
  public class AccountStatusUpdateMsg : global::ProtoBuf.IExtensible {
    [global::ProtoBuf.ProtoContract()]
    public enum ActionEnum
    {
            
      /// <summary>
      /// Add is 0, the default, so an update with no Action field on the wire decodes as Add. Keep
      /// this in mind before giving 0 any other meaning.
      /// </summary>
      [global::ProtoBuf.ProtoEnum(Name=@"ADD")]
      Add = 0,
            
      [global::ProtoBuf.ProtoEnum(Name=@"UPDATE")]
      Update = 1,
            
      [global::ProtoBuf.ProtoEnum(Name=@"REMOVE")]
      Remove = 2,
    }

    [global::ProtoBuf.ProtoMember(1, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long AccountId {
      get {return __pbn__AccountId;}
      set {__pbn__AccountId = value;}
    }
    private long __pbn__AccountId;

    [global::ProtoBuf.ProtoMember(2)]
    public AccountStatusUpdateMsg.ActionEnum Action {
      get {return __pbn__Action;}
      set {__pbn__Action = value;}
    }
    private AccountStatusUpdateMsg.ActionEnum __pbn__Action;

    /// <summary>
    /// Info is a nested message with no initializer. It is null when the sender leaves it out, so
    /// code reading it must handle null for every Action value.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"Info")]
    public AccountHeaderMsg Info {
      get {return __pbn__Info;}
      set {__pbn__Info = value;}
    }
    private AccountHeaderMsg __pbn__Info;

    private global::ProtoBuf.IExtension __pbn__AccountStatusUpdateMsgextensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool s)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__AccountStatusUpdateMsgextensionObject, s);
  }

  [global::ProtoBuf.ProtoContract()]
  public class FillReportMsg : global::ProtoBuf.IExtensible {
    [global::ProtoBuf.ProtoMember(1, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long AccountId {
      get {return __pbn__AccountId;}
      set {__pbn__AccountId = value;}
    }
    private long __pbn__AccountId;

    [global::ProtoBuf.ProtoMember(2, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long FillId {
      get {return __pbn__FillId;}
      set {__pbn__FillId = value;}
    }
    private long __pbn__FillId;

    [global::ProtoBuf.ProtoMember(3, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long ContractId {
      get {return __pbn__ContractId;}
      set {__pbn__ContractId = value;}
    }
    private long __pbn__ContractId;

    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"FeedSymbol")]
    [global::System.ComponentModel.DefaultValue("")]
    public string FeedSymbol {
      get {return __pbn__FeedSymbol;}
      set {__pbn__FeedSymbol = value;}
    }
    private string __pbn__FeedSymbol = "";

    /// <summary>
    /// Utc is a signed 64-bit value with ZigZag encoding. Its unit is not fixed by this contract,
    /// so sender and receiver must interpret it the same way.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long Utc {
      get {return __pbn__Utc;}
      set {__pbn__Utc = value;}
    }
    private long __pbn__Utc;

    [global::ProtoBuf.ProtoMember(6)]
    public double Price {
      get {return __pbn__Price;}
      set {__pbn__Price = value;}
    }
    private double __pbn__Price;

    /// <summary>
    /// An int with ZigZag stays short even when negative: -3 maps to 5 and takes one byte, where a
    /// plain varint for a negative int takes ten bytes.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int Quantity {
      get {return __pbn__Quantity;}
      set {__pbn__Quantity = value;}
    }
    private int __pbn__Quantity;

    /// <summary>
    /// Commissions is a fixed 64-bit double. Like Price, a value of 0.0 is omitted and reads back
    /// as 0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(8)]
    public double Commissions {
      get {return __pbn__Commissions;}
      set {__pbn__Commissions = value;}
    }
    private double __pbn__Commissions;

    private global::ProtoBuf.IExtension __pbn__FillReportMsgextensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool s)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__FillReportMsgextensionObject, s);
  }

  [global::ProtoBuf.ProtoContract()]
  public class TradeReportMsg : global::ProtoBuf.IExtensible {
    [global::ProtoBuf.ProtoMember(1, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long AccountId {
      get {return __pbn__AccountId;}
      set {__pbn__AccountId = value;}
    }
    private long __pbn__AccountId;

    [global::ProtoBuf.ProtoMember(2, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long TradeId {
      get {return __pbn__TradeId;}
      set {__pbn__TradeId = value;}
    }
    private long __pbn__TradeId;

    [global::ProtoBuf.ProtoMember(3, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long ContractId {
      get {return __pbn__ContractId;}
      set {__pbn__ContractId = value;}
    }
    private long __pbn__ContractId;

    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"FeedSymbol")]
    [global::System.ComponentModel.DefaultValue("")]
    public string FeedSymbol {
      get {return __pbn__FeedSymbol;}
      set {__pbn__FeedSymbol = value;}
    }
    private string __pbn__FeedSymbol = "";

    [global::ProtoBuf.ProtoMember(5, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int Quantity {
      get {return __pbn__Quantity;}
      set {__pbn__Quantity = value;}
    }
    private int __pbn__Quantity;

    /// <summary>
    /// EntryUtc and ExitUtc are separate ZigZag longs. Nothing here checks their order or that both
    /// are set; either reads as 0 when absent.
    /// </summary>
    [global::ProtoBuf.ProtoMember(6, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long EntryUtc {
      get {return __pbn__EntryUtc;}
      set {__pbn__EntryUtc = value;}
    }
    private long __pbn__EntryUtc;

    [global::ProtoBuf.ProtoMember(7, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long ExitUtc {
      get {return __pbn__ExitUtc;}
      set {__pbn__ExitUtc = value;}
    }
    private long __pbn__ExitUtc;

    [global::ProtoBuf.ProtoMember(8)]
    public double OpenPrice {
      get {return __pbn__OpenPrice;}
      set {__pbn__OpenPrice = value;}
    }
    private double __pbn__OpenPrice;

    [global::ProtoBuf.ProtoMember(9)]
    public double ClosePrice {
      get {return __pbn__ClosePrice;}
      set {__pbn__ClosePrice = value;}
    }
    private double __pbn__ClosePrice;

    /// <summary>
    /// Gross profit and commissions are kept as separate fields, and nothing in this class combines
    /// them into a single figure.
    /// </summary>
    [global::ProtoBuf.ProtoMember(10)]
    public double GrossPL {
      get {return __pbn__GrossPL;}
      set {__pbn__GrossPL = value;}
    }
    private double __pbn__GrossPL;

    [global::ProtoBuf.ProtoMember(11)]
    public double Commissions {
      get {return __pbn__Commissions;}
      set {__pbn__Commissions = value;}
    }
    private double __pbn__Commissions;

    private global::ProtoBuf.IExtension __pbn__TradeReportMsgextensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool s)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__TradeReportMsgextensionObject, s);
  }

  [global::ProtoBuf.ProtoContract()]
  public class FillTradeReportMsg : global::ProtoBuf.IExtensible {
    [global::ProtoBuf.ProtoContract()]
    public enum FillTradeTypeEnum
    {
            
      /// <summary>
      /// Open is 0, the implicit default, so it is never written and an absent FillType decodes as
      /// Open.
      /// </summary>
      [global::ProtoBuf.ProtoEnum(Name=@"OPEN")]
      Open = 0,
            
      [global::ProtoBuf.ProtoEnum(Name=@"CLOSE")]
      Close = 1,
    }

    /// <summary>
    /// Field 1 here is the enum, so the numbering differs from TradeReportMsg (AccountId is 2 here
    /// and 1 there). The two messages cannot be decoded as one another even though many property
    /// names match.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1)]
    public FillTradeReportMsg.FillTradeTypeEnum FillType {
      get {return __pbn__FillType;}
      set {__pbn__FillType = value;}
    }
    private FillTradeReportMsg.FillTradeTypeEnum __pbn__FillType;

    [global::ProtoBuf.ProtoMember(2, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long AccountId {
      get {return __pbn__AccountId;}
      set {__pbn__AccountId = value;}
    }
    private long __pbn__AccountId;

    [global::ProtoBuf.ProtoMember(3, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long PositionId {
      get {return __pbn__PositionId;}
      set {__pbn__PositionId = value;}
    }
    private long __pbn__PositionId;

    [global::ProtoBuf.ProtoMember(4, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long OrderId {
      get {return __pbn__OrderId;}
      set {__pbn__OrderId = value;}
    }
    private long __pbn__OrderId;

    [global::ProtoBuf.ProtoMember(5, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long ContractId {
      get {return __pbn__ContractId;}
      set {__pbn__ContractId = value;}
    }
    private long __pbn__ContractId;

    [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name=@"FeedSymbol")]
    [global::System.ComponentModel.DefaultValue("")]
    public string FeedSymbol {
      get {return __pbn__FeedSymbol;}
      set {__pbn__FeedSymbol = value;}
    }
    private string __pbn__FeedSymbol = "";

    /// <summary>
    /// Quantity uses the same ZigZag int encoding as the other reports, so its wire form matches
    /// theirs for equal values.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int Quantity {
      get {return __pbn__Quantity;}
      set {__pbn__Quantity = value;}
    }
    private int __pbn__Quantity;

    [global::ProtoBuf.ProtoMember(8, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long EntryUtc {
      get {return __pbn__EntryUtc;}
      set {__pbn__EntryUtc = value;}
    }
    private long __pbn__EntryUtc;

    [global::ProtoBuf.ProtoMember(9, DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long ExitUtc {
      get {return __pbn__ExitUtc;}
      set {__pbn__ExitUtc = value;}
    }
    private long __pbn__ExitUtc;

    [global::ProtoBuf.ProtoMember(10)]
    public double OpenPrice {
      get {return __pbn__OpenPrice;}
      set {__pbn__OpenPrice = value;}
    }
    private double __pbn__OpenPrice;

    [global::ProtoBuf.ProtoMember(11)]
    public double ClosePrice {
      get {return __pbn__ClosePrice;}
      set {__pbn__ClosePrice = value;}
    }
    private double __pbn__ClosePrice;

    /// <summary>
    /// The two converted values are fixed 64-bit doubles, and each is omitted when it is 0.0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(12)]
    public double ConvertedGrossPL {
      get {return __pbn__ConvertedGrossPL;}
      set {__pbn__ConvertedGrossPL = value;}
    }
    private double __pbn__ConvertedGrossPL;

    [global::ProtoBuf.ProtoMember(13)]
    public double ConvertedCommissions {
      get {return __pbn__ConvertedCommissions;}
      set {__pbn__ConvertedCommissions = value;}
    }
    private double __pbn__ConvertedCommissions;

    /// <summary>
    /// Same lazily created unknown-field store as in the other messages. Fields added by a newer
    /// sender survive a read and re-write through this class.
    /// </summary>
    private global::ProtoBuf.IExtension __pbn__FillTradeReportMsgextensionObject;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool s)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__FillTradeReportMsgextensionObject, s);
  }

}
