' Holds one order-update message (the order's current and new terms, identity, routing and account
' fields, its fills in Trades and its per-leg fills in TradeLegs) and turns it into a binary body,
' back from one, or into XML. BuildMessageBytes writes the base header, the fixed fields, a
' counted block for each list, then later blocks ending with one price per fill and leg, the
' extra-instruction dictionary and ActivationDetails. ParseMessageBytes reads the same sequence
' and skips each later block when MessageVersion is too low, filling a default instead. The
' message and both lists share one SyncCtl, which the two builders and each list's Add enter. Fill
' prices travel apart from their records, so the price pass depends on the count read in the
' record pass.
Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Both constructors pass MessageType.OrderUpdate to MsgOrderUpdateBase, which handles the header
''' through the Base* calls; this class adds only the order-specific body.
''' </summary>
<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgOrderUpdate
  Inherits MsgOrderUpdateBase

  ''' <summary>
  ''' The version this class writes. BuildMessageBytes emits every block through ActivationDetails,
  ''' and ParseMessageBytes reads a block only when MessageVersion &gt; n, so 18 is the first
  ''' version that carries the last (&gt; 17) block. A new field belongs at the end of both methods
  ''' under the next number, or bodies from older senders would be read out of step.
  ''' </summary>
  Private Const mciMessageVersion As Int16 = 18

  ''' <summary>
  ''' One controller for the whole message: BuildMessageBytes, BuildMessageXML and the Add of both
  ''' lists enter it, so the lists have no lock of their own.
  ''' </summary>
  Public ReadOnly SyncCtl As SyncController

  ' Last Current Values
  Public ExchangeOrderID As String
  ''' <summary>
  ''' Dates go on the wire as their Ticks and come back through New Date(ticks), so a round trip
  ''' keeps the instant but not the DateTimeKind.
  ''' </summary>
  Public SubmitTime As Date
  Public TradeDate As Date
  Public ExchangeID As String
  Public ExchangeLoginID As String
  Public ExecutingLoginID As String
  Public ExchangeLocation As String
  ''' <summary>
  ''' Parsing upper-cases UserID, ExecutingGroupID, SessionID and AppID, so after a round trip these
  ''' read in capitals even if sent in mixed case; building sends them as held.
  ''' </summary>
  Public UserID As String
  Public UserName As String
  Public UserAddress As String
  Public SessionID As String
  Public AppID As String
  Public AppName As String
  ''' <summary>
  ''' Enum fields like this one are written as Int32 through Convert.ToInt32 and read back by
  ''' assigning ReadInt32 to the field, so their numeric values are the wire form and must stay
  ''' stable.
  ''' </summary>
  Public BuySell As BuySell
  Public PriceType As PriceType
  Public TimeType As TimeType
  Public CurrentVolume As Integer
  <Obsolete("Use Price Instead")>
  Public CurrentLimitTicks As Integer
  Public CurrentLimitPrice As Price?
  <Obsolete("Use Price Instead")>
  Public CurrentStopTicks As Integer
  Public CurrentStopPrice As Price?
  Public NewVolume As Integer
  <Obsolete("Use Price Instead")>
  Public NewLimitTicks As Integer
  Public NewLimitPrice As Price?
  <Obsolete("Use Price Instead")>
  Public NewStopTicks As Integer
  Public NewStopPrice As Price?
  Public OpenClose As OpenClose
  Public AccountNumber As String
  Public CTI As CTI
  Public Origin As Origin
  Public AccountCode As AccountCode
  Public MemberAllocation As String
  Public TraderAllocation As String
  Public CustomerReference As String
  Public BillingFee As BillingFee
  Public OmnibusAccount As String
  Public ExecutingGroupID As String
  Public Tag As String
  Public TotalFillVolume As Integer
  Public WorkingVolume As Integer
  Public ExchangeTotalFillVolume As Integer
  <Obsolete("Use Price Instead")>
  Public TrailTicks As Integer
  Public TrailPrice As Price?
  Public TrailRevisionInterval As Integer
  Public TrailRevisionChange As Integer
  Public OrderLink As OrderLink
  Public OrdersLinked As String
  Public ActivationType As ActivationType
  <Obsolete("Use ActivationDetails Instead")>
  Public ActivationValue As String
  Public PrimaryUser As PrimaryUserType
  Public CurrentMaxShow As Integer
  Public NewMaxShow As Integer
  ''' <summary>
  ''' When the body's MessageVersion is 1 or lower these are not on the wire and are copied from
  ''' UserID and UserName instead.
  ''' </summary>
  Public RoutingUserID As String
  Public RoutingUserName As String
  ''' <summary>
  ''' OrderSource, AppType, MasterType and OrderSourceMethod travel as one-byte integers through
  ''' Message.WriteInt/ReadInt with IntSize.Byte, unlike the Int32 enums above, so writer and reader
  ''' must keep that size.
  ''' </summary>
  Public OrderSource As OrderSource
  Public OrderSourceMethod As OrderSourceMethod
  Public AppType As ApplicationType
  Public MasterType As MasterType
  Public TagClOrdID As String
  Public TagOrigClOrdID As String
  Public TagRelationID As String
  Public SMPID As String
  ''' <summary>
  ''' Set to -1 when parsing a body whose MessageVersion is 9 or lower, since the value is not on
  ''' the wire there.
  ''' </summary>
  Public SequenceOrder As Integer
  Public ATSRegulatoryID As String
  ''' <summary>
  ''' Set to 0 when parsing a body whose MessageVersion is 11 or lower.
  ''' </summary>
  Public MaxVolume As Integer
  Public AuthorizedTraderID As String
  ''' <summary>
  ''' Free-form key/value pairs, written with Message.WriteStringDictionary and shown in XML as
  ''' Detail children; a body with MessageVersion 16 or lower yields an empty dictionary, not
  ''' Nothing.
  ''' </summary>
  Public InstructionExtra As Dictionary(Of String, String)
  ''' <summary>
  ''' Becomes New DateTime(0), that is DateTime.MinValue, for a body whose MessageVersion is 14 or
  ''' lower.
  ''' </summary>
  Public ReceiveTime As System.DateTime
  Public ActivationDetails As String

  ''' <summary>
  ''' Replaced with a new list by InitMessageData and at the start of ParseMessageBytes, so a caller
  ''' still holding a list from the Trades property keeps one the message no longer uses.
  ''' </summary>
  Private moTrades As TradeList
  Private moTradeLegs As TradeLegList

  ''' <summary>
  ''' No setter: fills enter only through Trades.Add or through parsing.
  ''' </summary>
  Public ReadOnly Property Trades() As TradeList
    Get
      Return moTrades
    End Get
  End Property

  Public ReadOnly Property TradeLegs() As TradeLegList
    Get
      Return moTradeLegs
    End Get
  End Property

  ''' <summary>
  ''' Creates an empty message at this class's own version, ready to be filled and built.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.OrderUpdate, mciMessageVersion)
    SyncCtl = New SyncController("T4Messages.MsgOrderUpdate")
  End Sub

  ''' <summary>
  ''' Used for a received body: the sender's version, this class's version and the bytes go to the
  ''' base constructor, and ParseMessageBytes later checks MessageVersion for each optional block.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderUpdate, piMessageVersion, mciMessageVersion, pbData)
    SyncCtl = New SyncController("T4Messages.MsgOrderUpdate")
  End Sub

  ''' <summary>
  ''' Resets the string fields to "" and gives the message new, empty lists and dictionary; numeric,
  ''' date and most enum fields are left as they were.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    ' The base fields are reset first, then this class's own.
    BaseInitMessageData()

    ' Last Current Values
    ExchangeOrderID = ""
    ExchangeID = ""
    ExchangeLoginID = ""
    ExecutingLoginID = ""
    ExchangeLocation = ""
    UserID = ""
    UserName = ""
    UserAddress = ""
    SessionID = ""
    AppID = ""
    AppName = ""
    AccountNumber = ""
    MemberAllocation = ""
    TraderAllocation = ""
    CustomerReference = ""
    OmnibusAccount = ""
    ExecutingGroupID = ""
    Tag = ""
    OrdersLinked = ""
    ActivationValue = ""
    RoutingUserID = ""
    RoutingUserName = ""
    OrderSource = OrderSource.NotSet
    OrderSourceMethod = OrderSourceMethod.NotSet
    ' The lists get Me as parent so their Add uses this message's SyncCtl.
    moTrades = New TradeList(Me)
    moTradeLegs = New TradeLegList(Me)
    TagClOrdID = ""
    TagOrigClOrdID = ""
    TagRelationID = ""
    SMPID = ""
    ATSRegulatoryID = ""
    AuthorizedTraderID = ""
    InstructionExtra = New Dictionary(Of String, String)
    ActivationDetails = ""
  End Sub

  ''' <summary>
  ''' Produces the binary body under SyncCtl. The order of writes here is the wire format and must
  ''' match ParseMessageBytes step for step, because nothing in the stream names a field.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lo_Stream As New MemoryStream
    ' UTF-8 governs the length-prefixed strings BinaryWriter.Write(String) produces; the parser
    ' opens its BinaryReader with the same encoding so these strings read back unchanged.
    Dim loWriter As New BinaryWriter(lo_Stream, Encoding.UTF8)

    ' Held across every write, including the lists, so an Add cannot change a list while its count
    ' and records are being written; Finally releases it even if a write throws.
    SyncCtl.EnterLock("MsgOrderUpdate::BuildMessageBytes")
    Try
      ' Base fields come first because ParseMessageBytes reads them first.
      BaseBuildMessageBytes(loWriter)

      ' Message.IfNull turns Nothing into "" because BinaryWriter.Write(String) throws on a null
      ' string.
      loWriter.Write(Message.IfNull(ExchangeOrderID, ""))
      loWriter.Write(TradeDate.Ticks)
      loWriter.Write(Message.IfNull(ExchangeID, ""))
      loWriter.Write(Message.IfNull(ExchangeLoginID, ""))
      loWriter.Write(Message.IfNull(UserID, ""))
      loWriter.Write(Message.IfNull(UserName, ""))
      loWriter.Write(Message.IfNull(UserAddress, ""))
      loWriter.Write(Convert.ToInt32(BuySell))
      loWriter.Write(Convert.ToInt32(PriceType))
      loWriter.Write(Convert.ToInt32(TimeType))
      loWriter.Write(CurrentVolume)
      ' Tick prices still go in the original block so readers of every version find them here; the
      ' Price values follow much later.
      loWriter.Write(CurrentLimitTicks)
      loWriter.Write(CurrentStopTicks)
      loWriter.Write(NewVolume)
      loWriter.Write(NewLimitTicks)
      loWriter.Write(NewStopTicks)
      loWriter.Write(Convert.ToInt32(OpenClose))
      loWriter.Write(Message.IfNull(AccountNumber, ""))
      loWriter.Write(Convert.ToInt32(CTI))
      loWriter.Write(Convert.ToInt32(Origin))
      loWriter.Write(Convert.ToInt32(AccountCode))
      loWriter.Write(Message.IfNull(MemberAllocation, ""))
      loWriter.Write(Message.IfNull(TraderAllocation, ""))
      loWriter.Write(Message.IfNull(CustomerReference, ""))
      loWriter.Write(Message.IfNull(Tag, ""))
      loWriter.Write(TotalFillVolume)
      loWriter.Write(WorkingVolume)
      loWriter.Write(Message.IfNull(ExecutingLoginID, ""))
      loWriter.Write(TrailTicks)
      loWriter.Write(TrailRevisionInterval)
      loWriter.Write(TrailRevisionChange)
      loWriter.Write(Convert.ToInt32(OrderLink))
      loWriter.Write(Message.IfNull(OrdersLinked, ""))
      loWriter.Write(SubmitTime.Ticks)
      loWriter.Write(Convert.ToInt32(BillingFee))
      loWriter.Write(Message.IfNull(OmnibusAccount, ""))
      loWriter.Write(Message.IfNull(ExecutingGroupID, ""))
      loWriter.Write(Message.IfNull(SessionID, ""))
      loWriter.Write(Message.IfNull(AppID, ""))
      loWriter.Write(Message.IfNull(AppName, ""))
      loWriter.Write(Convert.ToInt32(ActivationType))
      loWriter.Write(Message.IfNull(ActivationValue, ""))

      ' Each list writes an Int32 count and then its records here, in the middle of the original
      ' block; the fields after them are only found if the reader consumes exactly those records.
      moTrades.BuildMessageBytes(loWriter)
      moTradeLegs.BuildMessageBytes(loWriter)

      ' From here on, each group matches one MessageVersion test in ParseMessageBytes: PrimaryUser
      ' through NewMaxShow always, routing at > 1, location at > 2, the four one-byte enums at > 3
      ' to > 6, the three tags at > 7, SMPID at > 8, and so on down the body.
      loWriter.Write(Convert.ToInt32(PrimaryUser))
      loWriter.Write(CurrentMaxShow)
      loWriter.Write(NewMaxShow)
      loWriter.Write(Message.IfNull(RoutingUserID, ""))
      loWriter.Write(Message.IfNull(RoutingUserName, ""))
      loWriter.Write(Message.IfNull(ExchangeLocation, ""))
      Message.WriteInt(loWriter, Convert.ToInt32(OrderSource), Message.IntSize.Byte)
      Message.WriteInt(loWriter, AppType, Message.IntSize.Byte)
      Message.WriteInt(loWriter, MasterType, Message.IntSize.Byte)
      Message.WriteInt(loWriter, Convert.ToInt32(OrderSourceMethod), Message.IntSize.Byte)
      Message.WriteShortString(loWriter, TagClOrdID)
      Message.WriteShortString(loWriter, TagOrigClOrdID)
      Message.WriteShortString(loWriter, TagRelationID)
      Message.WriteShortString(loWriter, SMPID)
      loWriter.Write(SequenceOrder)
      Message.WriteShortString(loWriter, ATSRegulatoryID)
      loWriter.Write(MaxVolume)
      ' The base class's extra block, read back only when MessageVersion > 12.
      BaseBuildMessageBytes3(loWriter, Me)
      Message.WriteShortString(loWriter, AuthorizedTraderID)

      ' Read back only when MessageVersion > 14.
      loWriter.Write(ReceiveTime.Ticks)
      ' This group of five prices and the two list price passes below are read back together only
      ' when MessageVersion > 15.
      Message.WritePrice(loWriter, CurrentLimitPrice)
      Message.WritePrice(loWriter, CurrentStopPrice)
      Message.WritePrice(loWriter, NewLimitPrice)
      Message.WritePrice(loWriter, NewStopPrice)
      Message.WritePrice(loWriter, TrailPrice)

      ' One price per record already written above, with no count of their own; the parser matches
      ' them to records by position.
      moTrades.BuildMessageBytes16(loWriter)
      moTradeLegs.BuildMessageBytes16(loWriter)

      ' Dictionary read only when MessageVersion > 16, ActivationDetails only when > 17.
      Message.WriteStringDictionary(loWriter, InstructionExtra)
      loWriter.Write(Message.IfNull(ActivationDetails, ""))
    Finally
      SyncCtl.ExitLock("MsgOrderUpdate::BuildMessageBytes")
    End Try

    ' The stream is local, so the lock only needs to cover reading the fields, not copying the
    ' bytes out.
    Return lo_Stream.ToArray
  End Function

  ''' <summary>
  ''' Reads the body in the exact order BuildMessageBytes wrote it. The fixed fields through
  ''' NewMaxShow are read unconditionally; each later block is read only when MessageVersion passes
  ''' its threshold, otherwise its fields get defaults and the reader is not advanced.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim lo_Stream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(lo_Stream, Encoding.UTF8)

    ' Fresh lists so parsed records are appended to empty lists and ParseMessageBytes16 later
    ' walks only this body's records.
    moTrades = New TradeList(Me)
    moTradeLegs = New TradeLegList(Me)

    ' The base fields sit first in the body, so they must be consumed before this class's fields.
    BaseParseMessageBytes(loReader)

    ExchangeOrderID = loReader.ReadString()
    TradeDate = New Date(loReader.ReadInt64())
    ExchangeID = loReader.ReadString()
    ExchangeLoginID = loReader.ReadString()
    UserID = UCase(loReader.ReadString())
    UserName = loReader.ReadString()
    UserAddress = loReader.ReadString()
    ' The Int32 is assigned straight to the enum field; an unknown number is kept as that numeric
    ' value.
    BuySell = loReader.ReadInt32()
    PriceType = loReader.ReadInt32()
    TimeType = loReader.ReadInt32()
    CurrentVolume = loReader.ReadInt32()
    CurrentLimitTicks = loReader.ReadInt32()
    CurrentStopTicks = loReader.ReadInt32()
    NewVolume = loReader.ReadInt32()
    NewLimitTicks = loReader.ReadInt32()
    NewStopTicks = loReader.ReadInt32()
    OpenClose = loReader.ReadInt32()
    AccountNumber = loReader.ReadString()
    CTI = loReader.ReadInt32()
    Origin = loReader.ReadInt32()
    AccountCode = loReader.ReadInt32()
    MemberAllocation = loReader.ReadString()
    TraderAllocation = loReader.ReadString()
    CustomerReference = loReader.ReadString()
    Tag = loReader.ReadString()
    TotalFillVolume = loReader.ReadInt32()
    WorkingVolume = loReader.ReadInt32()
    ExecutingLoginID = loReader.ReadString()
    TrailTicks = loReader.ReadInt32()
    TrailRevisionInterval = loReader.ReadInt32()
    TrailRevisionChange = loReader.ReadInt32()
    OrderLink = loReader.ReadInt32()
    OrdersLinked = loReader.ReadString()
    SubmitTime = New Date(loReader.ReadInt64())
    BillingFee = loReader.ReadInt32()
    OmnibusAccount = loReader.ReadString()
    ExecutingGroupID = UCase(loReader.ReadString())
    SessionID = UCase(loReader.ReadString())
    AppID = UCase(loReader.ReadString())
    AppName = loReader.ReadString()
    ActivationType = loReader.ReadInt32()
    ActivationValue = loReader.ReadString()

    ' Each list reads its own Int32 count and that many records; prices for those records come
    ' later in the body.
    moTrades.ParseMessageBytes(loReader)
    moTradeLegs.ParseMessageBytes(loReader)

    PrimaryUser = loReader.ReadInt32()
    CurrentMaxShow = loReader.ReadInt32()
    NewMaxShow = loReader.ReadInt32()
    ' Worked case: a body at MessageVersion 3 reads the routing pair and ExchangeLocation, then
    ' sets the four byte enums to NotSet, the tags and SMPID to "", SequenceOrder to -1, MaxVolume
    ' to 0 and so on to ActivationDetails, without reading any further bytes.
    If MessageVersion > 1 Then
      RoutingUserID = loReader.ReadString()
      RoutingUserName = loReader.ReadString()
    Else
      ' A body at version 1 has no routing fields, so the routing user is taken to be the
      ' submitting user.
      RoutingUserID = UserID
      RoutingUserName = UserName
    End If

    If MessageVersion > 2 Then
      ExchangeLocation = loReader.ReadString()
    Else
      ExchangeLocation = ""
    End If
    If MessageVersion > 3 Then
      OrderSource = Message.ReadInt(loReader, Message.IntSize.Byte)
    Else
      OrderSource = OrderSource.NotSet
    End If
    If MessageVersion > 4 Then
      AppType = Message.ReadInt(loReader, Message.IntSize.Byte)
    Else
      AppType = ApplicationType.NotSet
    End If
    If MessageVersion > 5 Then
      MasterType = Message.ReadInt(loReader, Message.IntSize.Byte)
    Else
      MasterType = MasterType.NotSet
    End If
    If MessageVersion > 6 Then
      OrderSourceMethod = Message.ReadInt(loReader, Message.IntSize.Byte)
    Else
      OrderSourceMethod = OrderSourceMethod.NotSet
    End If
    If MessageVersion > 7 Then
      TagClOrdID = Message.ReadShortString(loReader)
      TagOrigClOrdID = Message.ReadShortString(loReader)
      TagRelationID = Message.ReadShortString(loReader)
    Else
      TagClOrdID = ""
      TagOrigClOrdID = ""
      TagRelationID = ""
    End If
    If MessageVersion > 8 Then
      SMPID = Message.ReadShortString(loReader)
    Else
      SMPID = ""
    End If
    If MessageVersion > 9 Then
      SequenceOrder = loReader.ReadInt32()
    Else
      SequenceOrder = -1
    End If
    If MessageVersion > 10 Then
      ATSRegulatoryID = Message.ReadShortString(loReader)
    Else
      ATSRegulatoryID = ""
    End If

    If MessageVersion > 11 Then
      MaxVolume = loReader.ReadInt32()
    Else
      MaxVolume = 0
    End If

    ' This block has no Else, so for lower versions nothing is reset here and the base keeps
    ' whatever it held.
    If MessageVersion > 12 Then
      BaseParseMessageBytes3(loReader, Me)
    End If
    If MessageVersion > 13 Then
      AuthorizedTraderID = Message.ReadShortString(loReader)
    Else
      AuthorizedTraderID = ""
    End If
    If MessageVersion > 14 Then
      ReceiveTime = New System.DateTime(loReader.ReadInt64)
    Else
      ReceiveTime = New System.DateTime(0)
    End If

    ' Prices are read only for bodies that carry them; for older bodies the Price fields and each
    ' fill's Price stay unset.
    If MessageVersion > 15 Then
      CurrentLimitPrice = Message.ReadPrice(loReader)
      CurrentStopPrice = Message.ReadPrice(loReader)
      NewLimitPrice = Message.ReadPrice(loReader)
      NewStopPrice = Message.ReadPrice(loReader)
      TrailPrice = Message.ReadPrice(loReader)

      ' Walks the records parsed above, one price each, so it depends on the list holding exactly
      ' this body's records.
      moTrades.ParseMessageBytes16(loReader)
      moTradeLegs.ParseMessageBytes16(loReader)
    End If

    If MessageVersion > 16 Then
      InstructionExtra = Message.ReadStringDictionary(loReader)
    Else
      InstructionExtra = New Dictionary(Of String, String)
    End If
    If MessageVersion > 17 Then
      ActivationDetails = loReader.ReadString()
    Else
      ActivationDetails = ""
    End If
  End Sub

  ''' <summary>
  ''' Renders the message as an XML element string under SyncCtl, for display or logging; only the
  ''' binary body is read back by this class.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim loDoc As New XmlDocument()
    Dim loElmt As XmlNode
    Dim loIExElmt As XmlNode

    ' The root element is named after the message type's enum name.
    loElmt = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    loDoc.AppendChild(loElmt)

    SyncCtl.EnterLock("MsgOrderUpdate::BuildMessageXML")
    Try
      ' Base fields become attributes on the root before this class's attributes.
      BaseToXML(loElmt)

      XMLUtil.SaveAttribute(loElmt, "ExchangeOrderID", ExchangeOrderID)
      XMLUtil.SaveAttribute(loElmt, "TradeDate", TradeDate.ToString())
      XMLUtil.SaveAttribute(loElmt, "ExchangeID", ExchangeID)
      XMLUtil.SaveAttribute(loElmt, "ExchangeLoginID", ExchangeLoginID)
      XMLUtil.SaveAttribute(loElmt, "UserID", UserID)
      XMLUtil.SaveAttribute(loElmt, "UserName", UserName)
      XMLUtil.SaveAttribute(loElmt, "UserAddress", UserAddress)
      XMLUtil.SaveAttribute(loElmt, "BuySell", BuySell.ToString)
      XMLUtil.SaveAttribute(loElmt, "PriceType", PriceType.ToString)
      XMLUtil.SaveAttribute(loElmt, "TimeType", TimeType.ToString)
      XMLUtil.SaveAttribute(loElmt, "CurrentVolume", CurrentVolume.ToString)
      XMLUtil.SaveAttribute(loElmt, "CurrentLimitTicks", CurrentLimitTicks.ToString)
      ' The nullable Price is passed straight to an XMLUtil.SaveAttribute overload; the matching
      ' Ticks value is saved as its own attribute alongside.
      XMLUtil.SaveAttribute(loElmt, "CurrentLimitPrice", CurrentLimitPrice)
      XMLUtil.SaveAttribute(loElmt, "CurrentStopTicks", CurrentStopTicks.ToString)
      XMLUtil.SaveAttribute(loElmt, "CurrentStopPrice", CurrentStopPrice)
      XMLUtil.SaveAttribute(loElmt, "NewVolume", NewVolume.ToString)
      XMLUtil.SaveAttribute(loElmt, "NewLimitTicks", NewLimitTicks.ToString)
      XMLUtil.SaveAttribute(loElmt, "NewLimitPrice", NewLimitPrice)
      XMLUtil.SaveAttribute(loElmt, "NewStopTicks", NewStopTicks.ToString)
      XMLUtil.SaveAttribute(loElmt, "NewStopPrice", NewStopPrice)
      XMLUtil.SaveAttribute(loElmt, "OpenClose", OpenClose.ToString)
      XMLUtil.SaveAttribute(loElmt, "AccountNumber", AccountNumber)
      XMLUtil.SaveAttribute(loElmt, "CTI", CTI.ToString)
      XMLUtil.SaveAttribute(loElmt, "Origin", Origin.ToString)
      XMLUtil.SaveAttribute(loElmt, "AccountCode", AccountCode.ToString)
      XMLUtil.SaveAttribute(loElmt, "MemberAllocation", MemberAllocation)
      XMLUtil.SaveAttribute(loElmt, "TraderAllocation", TraderAllocation)
      XMLUtil.SaveAttribute(loElmt, "CustomerReference", CustomerReference)
      XMLUtil.SaveAttribute(loElmt, "Tag", Tag)
      XMLUtil.SaveAttribute(loElmt, "TotalFillVolume", TotalFillVolume.ToString)
      XMLUtil.SaveAttribute(loElmt, "WorkingVolume", WorkingVolume.ToString)
      XMLUtil.SaveAttribute(loElmt, "ExecutingLoginID", ExecutingLoginID.ToString)
      XMLUtil.SaveAttribute(loElmt, "TrailTicks", TrailTicks.ToString)
      XMLUtil.SaveAttribute(loElmt, "TrailPrice", TrailPrice)
      XMLUtil.SaveAttribute(loElmt, "TrailRevisionInterval", TrailRevisionInterval.ToString)
      XMLUtil.SaveAttribute(loElmt, "TrailRevisionChange", TrailRevisionChange.ToString)
      XMLUtil.SaveAttribute(loElmt, "OrderLink", OrderLink.ToString)
      XMLUtil.SaveAttribute(loElmt, "OrdersLinked", OrdersLinked)
      XMLUtil.SaveAttribute(loElmt, "SubmitTime", SubmitTime.ToString)
      XMLUtil.SaveAttribute(loElmt, "BillingFee", BillingFee.ToString)
      XMLUtil.SaveAttribute(loElmt, "OmnibusAccount", OmnibusAccount)
      XMLUtil.SaveAttribute(loElmt, "ExecutingGroupID", ExecutingGroupID)
      XMLUtil.SaveAttribute(loElmt, "SessionID", SessionID)
      XMLUtil.SaveAttribute(loElmt, "AppID", AppID)
      XMLUtil.SaveAttribute(loElmt, "AppName", AppName)
      XMLUtil.SaveAttribute(loElmt, "ActivationType", ActivationType.ToString)
      XMLUtil.SaveAttribute(loElmt, "ActivationValue", ActivationValue)
      XMLUtil.SaveAttribute(loElmt, "ActivationDetails", ActivationDetails)
      XMLUtil.SaveAttribute(loElmt, "PrimaryUser", PrimaryUser.ToString)
      XMLUtil.SaveAttribute(loElmt, "CurrentMaxShow", CurrentMaxShow.ToString)
      XMLUtil.SaveAttribute(loElmt, "NewMaxShow", NewMaxShow.ToString)
      XMLUtil.SaveAttribute(loElmt, "RoutingUserID", RoutingUserID)
      XMLUtil.SaveAttribute(loElmt, "RoutingUserName", RoutingUserName)
      XMLUtil.SaveAttribute(loElmt, "ExchangeLocation", ExchangeLocation)
      XMLUtil.SaveAttribute(loElmt, "OrderSource", OrderSource.ToString)
      XMLUtil.SaveAttribute(loElmt, "OrderSourceMethod", OrderSourceMethod.ToString)
      XMLUtil.SaveAttribute(loElmt, "AppType", AppType.ToString)
      XMLUtil.SaveAttribute(loElmt, "MasterType", MasterType.ToString)
      XMLUtil.SaveAttribute(loElmt, "TagClOrdID", TagClOrdID)
      XMLUtil.SaveAttribute(loElmt, "TagOrigClOrdID", TagOrigClOrdID)
      XMLUtil.SaveAttribute(loElmt, "TagRelationID", TagRelationID)
      XMLUtil.SaveAttribute(loElmt, "SMPID", SMPID)
      XMLUtil.SaveAttribute(loElmt, "SequenceOrder", SequenceOrder)
      XMLUtil.SaveAttribute(loElmt, "ATSRegulatoryID", ATSRegulatoryID)
      XMLUtil.SaveAttribute(loElmt, "MaxVolume", MaxVolume)
      XMLUtil.SaveAttribute(loElmt, "AuthorizedTraderID", AuthorizedTraderID)
      ' ReceiveTime is passed as the DateTime itself, not as ToString like the other dates, so its
      ' text comes from that SaveAttribute overload.
      XMLUtil.SaveAttribute(loElmt, "ReceiveTime", ReceiveTime)

      ' The InstructionExtra element is added even when the dictionary is empty, with one Detail
      ' child per pair.
      loIExElmt = loDoc.CreateNode(XmlNodeType.Element, "InstructionExtra", "")
      loElmt.AppendChild(loIExElmt)
      For Each loKp As KeyValuePair(Of String, String) In InstructionExtra
        Dim ioDetail As XmlNode = loDoc.CreateNode(XmlNodeType.Element, "Detail", "")
        loIExElmt.AppendChild(ioDetail)
        XMLUtil.SaveAttribute(ioDetail, "Key", loKp.Key)
        XMLUtil.SaveAttribute(ioDetail, "Value", loKp.Value)
      Next

      ' Trade and TradeLeg elements follow InstructionExtra as further children of the root.
      moTrades.BuildMessageXML(loElmt)
      moTradeLegs.BuildMessageXML(loElmt)
    Finally
      SyncCtl.ExitLock("MsgOrderUpdate::BuildMessageXML")
    End Try

    ' The document only serves to create nodes; the result is the root element's markup.
    Return loElmt.OuterXml

  End Function

  ''' <summary>
  ''' One fill of the order. Volume is fixed at construction; Price stays writable because parsing
  ''' sets it in a second pass after the records are built.
  ''' </summary>
  Public Class Trade
    Public ReadOnly Volume As Integer
    <Obsolete("Use Price Instead")>
    Public Ticks As Integer
    Public Price As Price?
    Public ResidualVolume As Integer
    Public Time As Date
    Public ExchangeTradeID As String
    Public ExchangeTime As Date
    Public ContraTrader As String
    Public ContraBroker As String
    Public TradeDate As Date
    Public SequenceOrder As Integer

    ''' <summary>
    ''' Copies each argument into the matching field with no checks.
    ''' </summary>
    Public Sub New(ByVal piSequenceOrder As Integer,
                   ByVal piVolume As Integer,
                   ByVal piTicks As Integer,
                   ByVal poPrice As Price?,
                   ByVal piResidualVolume As Integer,
                   ByVal pdTime As Date,
                   ByVal psExchangeTradeID As String,
                   ByVal pdExchangeTime As Date,
                   ByVal psContraTrader As String,
                   ByVal psContraBroker As String,
                   ByVal pdTradeDate As Date)

      SequenceOrder = piSequenceOrder
      Volume = piVolume
      Ticks = piTicks
      Price = poPrice
      ResidualVolume = piResidualVolume
      Time = pdTime
      ExchangeTradeID = psExchangeTradeID
      ExchangeTime = pdExchangeTime
      ContraTrader = psContraTrader
      ContraBroker = psContraBroker
      TradeDate = pdTradeDate

    End Sub

    ''' <summary>
    ''' Appends a Trade element to poNode, created through poNode's OwnerDocument so it belongs to
    ''' the same document.
    ''' </summary>
    Public Sub BuildMessageXML(ByVal poNode As XmlNode)
      Dim loElmt As XmlNode

      loElmt = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Trade", "")
      poNode.AppendChild(loElmt)

      XMLUtil.SaveAttribute(loElmt, "SequenceOrder", SequenceOrder)
      XMLUtil.SaveAttribute(loElmt, "Volume", Volume.ToString)
      XMLUtil.SaveAttribute(loElmt, "Ticks", Ticks.ToString)
      XMLUtil.SaveAttribute(loElmt, "Price", Price)
      XMLUtil.SaveAttribute(loElmt, "ResidualVolume", ResidualVolume.ToString)
      XMLUtil.SaveAttribute(loElmt, "Time", Time.ToString)
      XMLUtil.SaveAttribute(loElmt, "ExchangeTradeID", ExchangeTradeID)
      XMLUtil.SaveAttribute(loElmt, "ExchangeTime", ExchangeTime.ToString)
      XMLUtil.SaveAttribute(loElmt, "ContraTrader", ContraTrader)
      XMLUtil.SaveAttribute(loElmt, "ContraBroker", ContraBroker)
      XMLUtil.SaveAttribute(loElmt, "TradeDate", TradeDate.ToString)

    End Sub
  End Class

  ''' <summary>
  ''' Ordered collection of the message's fills, bound to the parent message so Add can use its
  ''' SyncCtl.
  ''' </summary>
  Public Class TradeList
    ''' <summary>
    ''' Untyped ArrayList; Item returns its entries as Trade by implicit conversion.
    ''' </summary>
    Dim moCol As New ArrayList
    Dim moParent As MsgOrderUpdate

    Friend Sub New(ByVal poParent As MsgOrderUpdate)
      moParent = poParent
    End Sub

    ''' <summary>
    ''' Builds the Trade outside the lock and holds SyncCtl only for the append, so an Add waits
    ''' while the parent is building bytes or XML.
    ''' </summary>
    Public Function Add(ByVal piSequenceOrder As Integer,
                        ByVal piVolume As Integer,
                        ByVal piTicks As Integer,
                        ByVal poPrice As Price?,
                        ByVal piResidualVolume As Integer,
                        ByVal pdTime As Date,
                        ByVal psExchangeTradeID As String,
                        ByVal pdExchangeTime As Date,
                        ByVal psContraTrader As String,
                        ByVal psContraBroker As String,
                        ByVal pdTradeDate As Date) As Trade

      Dim loTrade As New Trade(piSequenceOrder, piVolume, piTicks, poPrice, piResidualVolume, pdTime, psExchangeTradeID, pdExchangeTime, psContraTrader, psContraBroker, pdTradeDate)

      moParent.SyncCtl.EnterLock("MsgOrderUpdate::TradeList::Add")
      Try
        moCol.Add(loTrade)
      Finally
        moParent.SyncCtl.ExitLock("MsgOrderUpdate::TradeList::Add")
      End Try

      Return loTrade

    End Function

    ''' <summary>
    ''' Out-of-range index raises the ArrayList's ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Trade
      Get
        Return moCol(index)
      End Get
    End Property

    Public ReadOnly Property Count() As Integer
      Get
        Return moCol.Count
      End Get
    End Property

    ''' <summary>
    ''' Gives For Each access to the underlying ArrayList; its enumerator throws
    ''' InvalidOperationException if the list changes during the loop.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator
      Dim loEnum As IEnumerator

      loEnum = moCol.GetEnumerator
      Return loEnum

    End Function

    ''' <summary>
    ''' ArrayList.Clone is shallow: a new list that holds the same Trade objects.
    ''' </summary>
    Public Function Clone() As ArrayList
      Return moCol.Clone
    End Function

    ''' <summary>
    ''' Writes an Int32 count, then for each fill Volume, Ticks, ResidualVolume, Time,
    ''' ExchangeTradeID, ExchangeTime, ContraTrader, ContraBroker and TradeDate. SequenceOrder and
    ''' Price are not written here.
    ''' </summary>
    Friend Sub BuildMessageBytes(ByVal poWriter As BinaryWriter)
      Dim loTrade As Trade
      Dim liInx As Integer

      poWriter.Write(moCol.Count)
      For liInx = 0 To moCol.Count - 1
        loTrade = Item(liInx)
        poWriter.Write(loTrade.Volume)
        poWriter.Write(loTrade.Ticks)
        poWriter.Write(loTrade.ResidualVolume)
        poWriter.Write(loTrade.Time.Ticks)
        poWriter.Write(Message.IfNull(loTrade.ExchangeTradeID, ""))
        poWriter.Write(loTrade.ExchangeTime.Ticks)
        poWriter.Write(Message.IfNull(loTrade.ContraTrader, ""))
        poWriter.Write(Message.IfNull(loTrade.ContraBroker, ""))
        poWriter.Write(loTrade.TradeDate.Ticks)
      Next
    End Sub

    ''' <summary>
    ''' Reads the count and that many records in BuildMessageBytes order, appending to the existing
    ''' list. SequenceOrder is not on the wire and becomes the record's position: three records
    ''' parse as 0, 1 and 2 whatever the sender held. A count of 0 or less adds nothing.
    ''' </summary>
    Friend Sub ParseMessageBytes(ByVal poReader As BinaryReader)
      Dim liVolume As Integer
      Dim liTicks As Integer
      Dim loPrice As Price?
      Dim liResidualVolume As Integer
      Dim ldTime As Date
      Dim lsExchangeTradeID As String
      Dim ldExchangeTime As Date
      Dim lsContraTrader As String
      Dim lsContraBroker As String
      Dim ldTradeDate As Date
      Dim liInx, liNum As Integer

      liNum = poReader.ReadInt32
      For liInx = 0 To liNum - 1
        liVolume = poReader.ReadInt32
        liTicks = poReader.ReadInt32
        liResidualVolume = poReader.ReadInt32
        ldTime = New Date(poReader.ReadInt64)
        lsExchangeTradeID = poReader.ReadString
        ldExchangeTime = New Date(poReader.ReadInt64)
        lsContraTrader = poReader.ReadString
        lsContraBroker = poReader.ReadString
        ldTradeDate = New Date(poReader.ReadInt64)
        ' loPrice is never assigned, so each fill starts with no Price until ParseMessageBytes16
        ' fills it.
        moCol.Add(New Trade(liInx, liVolume, liTicks, loPrice, liResidualVolume, ldTime, lsExchangeTradeID, ldExchangeTime, lsContraTrader, lsContraBroker, ldTradeDate))
      Next

    End Sub

    ''' <summary>
    ''' Writes one Price per fill in list order, with no count, matching the records
    ''' BuildMessageBytes wrote earlier.
    ''' </summary>
    Friend Sub BuildMessageBytes16(ByVal poWriter As BinaryWriter)
      Dim loTrade As Trade

      For liInx As Integer = 0 To moCol.Count - 1
        loTrade = Item(liInx)
        Message.WritePrice(poWriter, loTrade.Price)
      Next
    End Sub

    ''' <summary>
    ''' Reads one Price per fill already in the list and sets it by position; with two fills it
    ''' reads exactly two prices and leaves the rest of the stream for the next reader.
    ''' </summary>
    Friend Sub ParseMessageBytes16(ByVal poReader As BinaryReader)
      For liInx As Integer = 0 To moCol.Count - 1
        Item(liInx).Price = Message.ReadPrice(poReader)
      Next
    End Sub

    ''' <summary>
    ''' Same record layout as BuildMessageBytes, but the three strings go through
    ''' Message.WriteShortString, so only ParseMessageBytes2 can read this form back.
    ''' </summary>
    Friend Sub BuildMessageBytes2(ByVal poWriter As BinaryWriter)
      Dim loTrade As Trade
      Dim liInx As Integer

      poWriter.Write(moCol.Count)
      For liInx = 0 To moCol.Count - 1
        loTrade = Item(liInx)
        poWriter.Write(loTrade.Volume)
        poWriter.Write(loTrade.Ticks)
        poWriter.Write(loTrade.ResidualVolume)
        poWriter.Write(loTrade.Time.Ticks)
        Message.WriteShortString(poWriter, loTrade.ExchangeTradeID)
        poWriter.Write(loTrade.ExchangeTime.Ticks)
        Message.WriteShortString(poWriter, loTrade.ContraTrader)
        Message.WriteShortString(poWriter, loTrade.ContraBroker)
        poWriter.Write(loTrade.TradeDate.Ticks)
      Next
    End Sub

    ''' <summary>
    ''' Counterpart of BuildMessageBytes2: same field order, strings through
    ''' Message.ReadShortString, and SequenceOrder set to the record's position.
    ''' </summary>
    Friend Sub ParseMessageBytes2(ByVal poReader As BinaryReader)
      Dim liVolume As Integer
      Dim liTicks As Integer
      Dim loPrice As Price?
      Dim liResidualVolume As Integer
      Dim ldTime As Date
      Dim lsExchangeTradeID As String
      Dim ldExchangeTime As Date
      Dim lsContraTrader As String
      Dim lsContraBroker As String
      Dim ldTradeDate As Date
      Dim liInx, liNum As Integer

      liNum = poReader.ReadInt32
      For liInx = 0 To liNum - 1
        liVolume = poReader.ReadInt32
        liTicks = poReader.ReadInt32
        liResidualVolume = poReader.ReadInt32
        ldTime = New Date(poReader.ReadInt64)
        lsExchangeTradeID = Message.ReadShortString(poReader)
        ldExchangeTime = New Date(poReader.ReadInt64)
        lsContraTrader = Message.ReadShortString(poReader)
        lsContraBroker = Message.ReadShortString(poReader)
        ldTradeDate = New Date(poReader.ReadInt64)
        moCol.Add(New Trade(liInx, liVolume, liTicks, loPrice, liResidualVolume, ldTime, lsExchangeTradeID, ldExchangeTime, lsContraTrader, lsContraBroker, ldTradeDate))
      Next

    End Sub

    ''' <summary>
    ''' Appends one Trade element per fill to poNode, in list order.
    ''' </summary>
    Public Sub BuildMessageXML(ByVal poNode As XmlNode)
      For Each loTrade As Trade In moCol
        loTrade.BuildMessageXML(poNode)
      Next
    End Sub
  End Class

  ''' <summary>
  ''' One fill of one leg. Every field is writable, and Price is set in the later price pass during
  ''' parsing.
  ''' </summary>
  Public Class TradeLeg
    Public LegIndex As Integer
    Public Volume As Integer
    <Obsolete("Use Price Instead")>
    Public Ticks As Integer
    Public Price As Price?
    Public Time As Date
    Public ExchangeTradeID As String
    Public ExchangeTime As Date
    Public ContraTrader As String
    Public ContraBroker As String
    Public ResidualVolume As Integer
    Public TradeDate As Date
    Public SequenceOrder As Integer

    ''' <summary>
    ''' Copies each argument into the matching field with no checks; note that ResidualVolume comes
    ''' after ContraBroker here, unlike in Trade.
    ''' </summary>
    Public Sub New(ByVal piSequenceOrder As Integer,
                   ByVal piLegIndex As Integer,
                     ByVal piVolume As Integer,
                     ByVal piTicks As Integer,
                     ByVal poPrice As Price?,
                     ByVal pdTime As Date,
                     ByVal psExchangeTradeID As String,
                     ByVal pdExchangeTime As Date,
                     ByVal psContraTrader As String,
                     ByVal psContraBroker As String,
                     ByVal piResidualVolume As Integer,
                     ByVal pdTradeDate As Date)

      SequenceOrder = piSequenceOrder
      LegIndex = piLegIndex
      Volume = piVolume
      Ticks = piTicks
      Price = poPrice
      Time = pdTime
      ExchangeTradeID = psExchangeTradeID
      ExchangeTime = pdExchangeTime
      ContraTrader = psContraTrader
      ContraBroker = psContraBroker
      ResidualVolume = piResidualVolume
      TradeDate = pdTradeDate

    End Sub

    ''' <summary>
    ''' Appends a TradeLeg element to poNode, created through poNode's OwnerDocument.
    ''' </summary>
    Public Sub BuildMessageXML(ByVal poNode As XmlNode)
      Dim loElmt As XmlNode

      loElmt = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "TradeLeg", "")
      poNode.AppendChild(loElmt)

      XMLUtil.SaveAttribute(loElmt, "SequenceOrder", SequenceOrder)
      XMLUtil.SaveAttribute(loElmt, "LegIndex", LegIndex.ToString)
      XMLUtil.SaveAttribute(loElmt, "Volume", Volume.ToString)
      XMLUtil.SaveAttribute(loElmt, "Ticks", Ticks.ToString)
      XMLUtil.SaveAttribute(loElmt, "Price", Price)
      XMLUtil.SaveAttribute(loElmt, "ResidualVolume", ResidualVolume.ToString)
      XMLUtil.SaveAttribute(loElmt, "Time", Time.ToString)
      XMLUtil.SaveAttribute(loElmt, "ExchangeTradeID", ExchangeTradeID)
      XMLUtil.SaveAttribute(loElmt, "ExchangeTime", ExchangeTime.ToString)
      XMLUtil.SaveAttribute(loElmt, "ContraTrader", ContraTrader)
      XMLUtil.SaveAttribute(loElmt, "ContraBroker", ContraBroker)
      XMLUtil.SaveAttribute(loElmt, "TradeDate", TradeDate.ToString)

    End Sub
  End Class

  ''' <summary>
  ''' Ordered collection of per-leg fills, built like TradeList and bound to the parent message for
  ''' its SyncCtl.
  ''' </summary>
  Public Class TradeLegList
    Dim moCol As New ArrayList
    Dim moParent As MsgOrderUpdate

    Friend Sub New(ByVal poParent As MsgOrderUpdate)
      moParent = poParent
    End Sub

    ''' <summary>
    ''' Builds the TradeLeg outside the lock and holds the parent's SyncCtl only for the append.
    ''' </summary>
    Public Function Add(ByVal piSequenceOrder As Integer,
                        ByVal piLegIndex As Integer,
                        ByVal piVolume As Integer,
                        ByVal piTicks As Integer,
                        ByVal poPrice As Price?,
                        ByVal pdTime As Date,
                        ByVal psExchangeTradeID As String,
                        ByVal pdExchangeTime As Date,
                        ByVal psContraTrader As String,
                        ByVal psContraBroker As String,
                        ByVal piResidualVolume As Integer,
                        ByVal pdTradeDate As Date) As TradeLeg

      Dim loTradeLeg As New TradeLeg(piSequenceOrder, piLegIndex, piVolume, piTicks, poPrice, pdTime, psExchangeTradeID, pdExchangeTime, psContraTrader, psContraBroker, piResidualVolume, pdTradeDate)

      moParent.SyncCtl.EnterLock("MsgOrderUpdate::TradeLegList::Add")
      Try
        moCol.Add(loTradeLeg)
      Finally
        moParent.SyncCtl.ExitLock("MsgOrderUpdate::TradeLegList::Add")
      End Try

      Return loTradeLeg

    End Function

    ''' <summary>
    ''' Out-of-range index raises the ArrayList's ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As TradeLeg
      Get
        Return moCol(index)
      End Get
    End Property

    Public ReadOnly Property Count() As Integer
      Get
        Return moCol.Count
      End Get
    End Property

    ''' <summary>
    ''' Gives For Each access to the underlying ArrayList; changing the list during the loop makes
    ''' the enumerator throw.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator
      Dim loEnum As IEnumerator

      loEnum = moCol.GetEnumerator
      Return loEnum

    End Function

    ''' <summary>
    ''' Shallow copy: a new ArrayList holding the same TradeLeg objects.
    ''' </summary>
    Public Function Clone() As ArrayList
      Return moCol.Clone
    End Function

    ''' <summary>
    ''' Writes an Int32 count, then per leg LegIndex, Volume, Ticks, Time, ExchangeTradeID,
    ''' ExchangeTime, ContraTrader, ContraBroker, ResidualVolume and TradeDate; this order differs
    ''' from Trade's and must match ParseMessageBytes exactly.
    ''' </summary>
    Friend Sub BuildMessageBytes(ByVal poWriter As BinaryWriter)
      Dim loTradeLeg As TradeLeg
      Dim liInx As Integer

      poWriter.Write(moCol.Count)
      For liInx = 0 To moCol.Count - 1
        loTradeLeg = Item(liInx)
        poWriter.Write(loTradeLeg.LegIndex)
        poWriter.Write(loTradeLeg.Volume)
        poWriter.Write(loTradeLeg.Ticks)
        poWriter.Write(loTradeLeg.Time.Ticks)
        poWriter.Write(Message.IfNull(loTradeLeg.ExchangeTradeID, ""))
        poWriter.Write(loTradeLeg.ExchangeTime.Ticks)
        poWriter.Write(Message.IfNull(loTradeLeg.ContraTrader, ""))
        poWriter.Write(Message.IfNull(loTradeLeg.ContraBroker, ""))
        poWriter.Write(loTradeLeg.ResidualVolume)
        poWriter.Write(loTradeLeg.TradeDate.Ticks)
      Next

    End Sub

    ''' <summary>
    ''' Reads the count and that many records, appending to the existing list; LegIndex comes from
    ''' the wire while SequenceOrder becomes the record's position.
    ''' </summary>
    Friend Sub ParseMessageBytes(ByVal poReader As BinaryReader)
      Dim liLegIndex As Integer
      Dim liVolume As Integer
      Dim liTicks As Integer
      Dim loPrice As Price?
      Dim ldTime As Date
      Dim lsExchangeTradeID As String
      Dim ldExchangeTime As Date
      Dim lsContraTrader As String
      Dim lsContraBroker As String
      Dim liResidualVolume As Integer
      Dim ldTradeDate As Date
      Dim liInx, liNum As Integer

      liNum = poReader.ReadInt32
      For liInx = 0 To liNum - 1
        liLegIndex = poReader.ReadInt32
        liVolume = poReader.ReadInt32
        liTicks = poReader.ReadInt32
        ldTime = New Date(poReader.ReadInt64)
        lsExchangeTradeID = poReader.ReadString
        ldExchangeTime = New Date(poReader.ReadInt64)
        lsContraTrader = poReader.ReadString
        lsContraBroker = poReader.ReadString
        liResidualVolume = poReader.ReadInt32
        ldTradeDate = New Date(poReader.ReadInt64)
        ' loPrice is never assigned, so each leg starts with no Price until ParseMessageBytes16
        ' runs.
        moCol.Add(New TradeLeg(liInx, liLegIndex, liVolume, liTicks, loPrice, ldTime, lsExchangeTradeID, ldExchangeTime, lsContraTrader, lsContraBroker, liResidualVolume, ldTradeDate))
      Next

    End Sub

    ''' <summary>
    ''' Writes one Price per leg in list order, with no count, matching the records written earlier.
    ''' </summary>
    Friend Sub BuildMessageBytes16(ByVal poWriter As BinaryWriter)
      Dim loTradeLeg As TradeLeg

      For liInx As Integer = 0 To moCol.Count - 1
        loTradeLeg = Item(liInx)
        Message.WritePrice(poWriter, loTradeLeg.Price)
      Next
    End Sub

    ''' <summary>
    ''' Reads one Price per leg already in the list and sets it by position, so the list must hold
    ''' only this body's legs.
    ''' </summary>
    Friend Sub ParseMessageBytes16(ByVal poReader As BinaryReader)
      For liInx As Integer = 0 To moCol.Count - 1
        Item(liInx).Price = Message.ReadPrice(poReader)
      Next
    End Sub

    ''' <summary>
    ''' Same record layout as BuildMessageBytes with the three strings through
    ''' Message.WriteShortString, readable only by ParseMessageBytes2.
    ''' </summary>
    Friend Sub BuildMessageBytes2(ByVal poWriter As BinaryWriter)
      Dim loTradeLeg As TradeLeg
      Dim liInx As Integer

      poWriter.Write(moCol.Count)
      For liInx = 0 To moCol.Count - 1
        loTradeLeg = Item(liInx)
        poWriter.Write(loTradeLeg.LegIndex)
        poWriter.Write(loTradeLeg.Volume)
        poWriter.Write(loTradeLeg.Ticks)
        poWriter.Write(loTradeLeg.Time.Ticks)
        Message.WriteShortString(poWriter, loTradeLeg.ExchangeTradeID)
        poWriter.Write(loTradeLeg.ExchangeTime.Ticks)
        Message.WriteShortString(poWriter, loTradeLeg.ContraTrader)
        Message.WriteShortString(poWriter, loTradeLeg.ContraBroker)
        poWriter.Write(loTradeLeg.ResidualVolume)
        poWriter.Write(loTradeLeg.TradeDate.Ticks)
      Next

    End Sub

    ''' <summary>
    ''' Counterpart of BuildMessageBytes2: same field order, short strings, SequenceOrder set to the
    ''' record's position.
    ''' </summary>
    Friend Sub ParseMessageBytes2(ByVal poReader As BinaryReader)
      Dim liLegIndex As Integer
      Dim liVolume As Integer
      Dim liTicks As Integer
      Dim loPrice As Price?
      Dim ldTime As Date
      Dim lsExchangeTradeID As String
      Dim ldExchangeTime As Date
      Dim lsContraTrader As String
      Dim lsContraBroker As String
      Dim liResidualVolume As Integer
      Dim ldTradeDate As Date
      Dim liInx, liNum As Integer

      liNum = poReader.ReadInt32
      For liInx = 0 To liNum - 1
        liLegIndex = poReader.ReadInt32
        liVolume = poReader.ReadInt32
        liTicks = poReader.ReadInt32
        ldTime = New Date(poReader.ReadInt64)
        lsExchangeTradeID = Message.ReadShortString(poReader)
        ldExchangeTime = New Date(poReader.ReadInt64)
        lsContraTrader = Message.ReadShortString(poReader)
        lsContraBroker = Message.ReadShortString(poReader)
        liResidualVolume = poReader.ReadInt32
        ldTradeDate = New Date(poReader.ReadInt64)
        moCol.Add(New TradeLeg(liInx, liLegIndex, liVolume, liTicks, loPrice, ldTime, lsExchangeTradeID, ldExchangeTime, lsContraTrader, lsContraBroker, liResidualVolume, ldTradeDate))
      Next

    End Sub

    ''' <summary>
    ''' Appends one TradeLeg element per leg to poNode, in list order.
    ''' </summary>
    Public Sub BuildMessageXML(ByVal poNode As XmlNode)
      For Each loTradeLeg As TradeLeg In moCol
        loTradeLeg.BuildMessageXML(poNode)
      Next
    End Sub
  End Class

End Class
