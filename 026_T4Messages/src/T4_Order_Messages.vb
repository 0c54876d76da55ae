' Defines order-update messages in two binary layouts. The plain classes write through
' BinaryWriter, using Int32 fields and length-prefixed strings. The classes whose names end in D
' use the shared helpers Write7BitInt, WriteShortString and WriteInt with IntSize.Byte. Each class
' writes its base fields first and then its own fields, and its parser reads them back in the same
' order, so that order is the contract between sender and receiver. Parsers check MessageVersion
' so that fields absent from older payloads are not read, while builders always write the current
' layout. Each D class has a constructor that converts its plain counterpart, and
' MsgExOrderUpdateMultiD converts a whole plain batch by dispatching on each child's message type.
Option Strict On

''' <summary>
''' Handover update in the plain layout: after the base fields come the executing login, the Ticks,
''' volume and MaxShow integers, the two enums as Int32, and finally a nullable Price.
''' </summary>
<Obsolete("Not needed when all servers are running 4.7.15")>
Public Class MsgExOrderUpdateHandover
  Inherits MsgExOrderUpdateBase

  ' Properties
  Private Const mciMessageVersion As Int16 = 2
  Public ExecutingLoginID As String

  ''' <summary>
  ''' Still written and read in its original slot in every version, even though Price carries the
  ''' price now; dropping it would shift every later field of both old and new payloads.
  ''' </summary>
  <Obsolete("Use Price Instead")>
  Public Ticks As Integer
  ''' <summary>
  ''' Only assigned by ParseMessageBytes when MessageVersion is 2 or more; a version 1 payload
  ''' leaves it unassigned by the parser.
  ''' </summary>
  Public Price As Price?
  Public WorkingVolume As Integer
  Public TotalVolume As Integer
  Public PriceType As PriceType
  Public TimeType As TimeType
  ''' <summary>
  ''' InitMessageData sets this to -1, so a new message carries -1 unless a caller assigns a value.
  ''' </summary>
  Public MaxShow As Integer

#Region " Constructors "

  Public Sub New()
    MyBase.New(MessageType.ExOrderUpdateHandover, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Takes the payload together with the version it was written with; ParseMessageBytes later
  ''' checks MessageVersion to decide whether the trailing Price exists.
  ''' </summary>
  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.ExOrderUpdateHandover, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Resets the base fields first, then gives the login an empty string and MaxShow its -1 default.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.BaseInitMessageData()
    ExecutingLoginID = ""
    MaxShow = -1
  End Sub

#End Region

  ''' <summary>
  ''' Write order: base fields, login, Ticks, WorkingVolume, TotalVolume, PriceType, TimeType,
  ''' MaxShow, Price. ParseMessageBytes reads in the same order, so any new field must go after
  ''' Price, together with a version bump and a gated read.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moMemory As New IO.MemoryStream
    Dim moWriter As New IO.BinaryWriter(moMemory, System.Text.Encoding.UTF8)

    BaseBuildMessageBytes(moWriter)

    ' BinaryWriter.Write(String) rejects Nothing, so a null login is sent as an empty string; the
    ' receiver then reads it back as empty rather than Nothing.
    moWriter.Write(IfNull(ExecutingLoginID, ""))

    moWriter.Write(Ticks)
    moWriter.Write(WorkingVolume)
    moWriter.Write(TotalVolume)
    ' Enums travel as Int32 and come back through CType, which does no range check, so a numeric
    ' value with no named member still survives the round trip.
    moWriter.Write(CInt(PriceType))
    moWriter.Write(CInt(TimeType))
    moWriter.Write(MaxShow)

    ' Always written; the matching read is gated on a version above 1, so version 1 payloads
    ' simply end after MaxShow.
    WritePrice(moWriter, Price)

    Return moMemory.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData As Byte())
    Dim moMemory As New IO.MemoryStream(pbData)
    Dim moReader As New IO.BinaryReader(moMemory, System.Text.Encoding.UTF8)

    MyBase.BaseParseMessageBytes(moReader)

    ExecutingLoginID = moReader.ReadString

    Ticks = CInt(moReader.ReadInt32)
    WorkingVolume = CInt(moReader.ReadInt32)
    TotalVolume = CInt(moReader.ReadInt32)
    PriceType = CType(moReader.ReadInt32, PriceType)
    TimeType = CType(moReader.ReadInt32, TimeType)
    MaxShow = CInt(moReader.ReadInt32)

    ' Reading Price from a version 1 payload would read beyond the end of the data, because those
    ' payloads stop at MaxShow.
    If MessageVersion > 1 Then
      Price = ReadPrice(moReader)
    End If
  End Sub

  ''' <summary>
  ''' Creates one element named after MessageType, lets the base add its attributes, then adds one
  ''' attribute per field and returns just that element's markup.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim moDoc As New Xml.XmlDocument
    Dim moMsgNode As Xml.XmlNode

    moMsgNode = moDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    moDoc.AppendChild(moMsgNode)

    MyBase.BaseToXML(moMsgNode)

    XMLUtil.SaveAttribute(moMsgNode, "ExecutingLoginID", ExecutingLoginID)
    XMLUtil.SaveAttribute(moMsgNode, "Ticks", Ticks.ToString)
    XMLUtil.SaveAttribute(moMsgNode, "Price", Price)
    XMLUtil.SaveAttribute(moMsgNode, "WorkingVolume", WorkingVolume.ToString)
    XMLUtil.SaveAttribute(moMsgNode, "TotalVolume", TotalVolume.ToString)
    XMLUtil.SaveAttribute(moMsgNode, "TimeType", TimeType.ToString)
    XMLUtil.SaveAttribute(moMsgNode, "PriceType", PriceType.ToString)
    XMLUtil.SaveAttribute(moMsgNode, "MaxShow", MaxShow.ToString)

    Return moMsgNode.OuterXml
  End Function

End Class

''' <summary>
''' Handover data in the D layout, with no Ticks field; only version 1 of this layout exists.
''' </summary>
Public Class MsgExOrderUpdateHandoverD
  Inherits MsgExOrderUpdateBaseD

  ' Properties
  Private Const mciMessageVersion As Int16 = 1
  Public ExecutingLoginID As String
  Public Price As Price?
  Public WorkingVolume As Integer
  Public TotalVolume As Integer
  Public PriceType As PriceType
  Public TimeType As TimeType
  Public MaxShow As Integer

#Region " Constructors "

  Public Sub New()
    MyBase.New(MessageType.ExOrderUpdateHandoverD, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.ExOrderUpdateHandoverD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Converts a plain handover: CopyFrom takes the base fields, then each handover field is copied
  ''' across. Ticks has no counterpart here, so a plain message that carried only Ticks and no Price
  ''' arrives with Price empty.
  ''' </summary>
  <Obsolete("Not needed when all servers are running 4.7.15")>
  Public Sub New(poMessage As MsgExOrderUpdateHandover)
    MyBase.New(MessageType.ExOrderUpdateHandoverD, mciMessageVersion)
    CopyFrom(poMessage)

    ExecutingLoginID = poMessage.ExecutingLoginID
    Price = poMessage.Price
    WorkingVolume = poMessage.WorkingVolume
    TotalVolume = poMessage.TotalVolume
    PriceType = poMessage.PriceType
    TimeType = poMessage.TimeType
    MaxShow = poMessage.MaxShow
  End Sub

  ''' <summary>
  ''' Same defaults as the plain handover: an empty login and MaxShow -1.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.BaseInitMessageData()
    ExecutingLoginID = ""
    MaxShow = -1
  End Sub

#End Region

  ''' <summary>
  ''' The field order differs from the plain class: Price comes right after the login, before the
  ''' volumes. The two layouts are therefore not interchangeable, and the parser below must mirror
  ''' this order exactly.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moMemory As New IO.MemoryStream
    Dim moWriter As New IO.BinaryWriter(moMemory, System.Text.Encoding.UTF8)

    BaseBuildMessageBytes(moWriter)

    WriteShortString(moWriter, ExecutingLoginID)

    ' The N variants take and return Price?, unlike the Write7BitPrice/Read7BitPrice pair that
    ' MsgExOrderUpdateImportD uses with a non-nullable Price.
    Write7BitPriceN(moWriter, Price)

    Write7BitInt(moWriter, WorkingVolume)
    Write7BitInt(moWriter, TotalVolume)
    ' PriceType and TimeType are written with IntSize.Byte here, whereas the plain class spends a
    ' full Int32 on each; the read side must use the same size.
    WriteInt(moWriter, CInt(PriceType), IntSize.Byte)
    WriteInt(moWriter, CInt(TimeType), IntSize.Byte)
    Write7BitInt(moWriter, MaxShow)

    Return moMemory.ToArray
  End Function

  ''' <summary>
  ''' No version checks are needed here because this layout has a single version; the reads simply
  ''' mirror BuildMessageBytes one for one.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(pbData As Byte())
    Dim moMemory As New IO.MemoryStream(pbData)
    Dim moReader As New IO.BinaryReader(moMemory, System.Text.Encoding.UTF8)

    MyBase.BaseParseMessageBytes(moReader)

    ExecutingLoginID = ReadShortString(moReader)

    Price = Read7BitPriceN(moReader)

    WorkingVolume = Read7BitInt(moReader)
    TotalVolume = Read7BitInt(moReader)
    PriceType = CType(ReadInt(moReader, IntSize.Byte), PriceType)
    TimeType = CType(ReadInt(moReader, IntSize.Byte), TimeType)
    MaxShow = Read7BitInt(moReader)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim moDoc As New Xml.XmlDocument
    Dim moMsgNode As Xml.XmlNode

    moMsgNode = moDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    moDoc.AppendChild(moMsgNode)

    MyBase.BaseToXML(moMsgNode)

    XMLUtil.SaveAttribute(moMsgNode, "ExecutingLoginID", ExecutingLoginID)
    XMLUtil.SaveAttribute(moMsgNode, "Price", Price)
    XMLUtil.SaveAttribute(moMsgNode, "WorkingVolume", WorkingVolume)
    XMLUtil.SaveAttribute(moMsgNode, "TotalVolume", TotalVolume)
    XMLUtil.SaveAttribute(moMsgNode, "TimeType", TimeType.ToString)
    XMLUtil.SaveAttribute(moMsgNode, "PriceType", PriceType.ToString)
    XMLUtil.SaveAttribute(moMsgNode, "MaxShow", MaxShow)

    Return moMsgNode.OuterXml
  End Function

End Class

''' <summary>
''' Trade import update in the plain layout. Three fields have been appended after the original
''' ones: AccountNumber (version 2), OrderSourceMethod (version 3) and Price (version 4).
''' </summary>
<Obsolete("Not needed when all servers are running 4.7.15")>
Public Class MsgExOrderUpdateImport
  Inherits MsgExOrderUpdateBase

  ' Properties
  Private Const mciMessageVersion As Int16 = 4
  Public Volume As Integer

  ''' <summary>
  ''' Kept in its slot right after Volume in every version; Price is carried separately, at the end
  ''' of the payload.
  ''' </summary>
  <Obsolete("Use Price Instead")>
  Public Ticks As Integer
  Public Price As Price?
  Public ExchangeTradeID As String
  ''' <summary>
  ''' Serialized as its Int64 tick count and rebuilt with New Date(Int64), so the DateTimeKind comes
  ''' back as Unspecified whatever it was when sent.
  ''' </summary>
  Public TradeDate As Date
  Public TradeType As ExTradeType
  Public ExchangeLoginID As String
  Public ExecutingLoginID As String
  Public BuySell As BuySell
  Public CTI As CTI
  Public Origin As Origin
  Public ExchangeOrderID As String
  Public OrderSource As OrderSource
  Public OrderSourceMethod As OrderSourceMethod
  Public AccountNumber As String

#Region " Constructors "

  Public Sub New()
    MyBase.New(MessageType.ExOrderUpdateImport, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.ExOrderUpdateImport, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Zeroes Volume and empties the string fields after the base reset.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.BaseInitMessageData()

    Volume = 0
    ExchangeTradeID = ""
    ExchangeLoginID = ""
    ExecutingLoginID = ""
    AccountNumber = ""
  End Sub

#End Region

  ''' <summary>
  ''' Always writes the version 4 layout, ending with AccountNumber, OrderSourceMethod and Price in
  ''' the order the parser's gated reads expect. Inserting a field before Price would misalign the
  ''' parse of every older payload.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moMemory As New IO.MemoryStream
    Dim moWriter As New IO.BinaryWriter(moMemory, System.Text.Encoding.UTF8)

    BaseBuildMessageBytes(moWriter)
    moWriter.Write(Volume)
    moWriter.Write(Ticks)
    WriteShortString(moWriter, ExchangeTradeID)
    moWriter.Write(TradeDate.Ticks)
    WriteInt(moWriter, CInt(TradeType), IntSize.Byte)
    WriteShortString(moWriter, ExchangeLoginID)
    WriteShortString(moWriter, ExecutingLoginID)
    WriteInt(moWriter, CInt(CTI), IntSize.Byte)
    WriteInt(moWriter, CInt(Origin), IntSize.Byte)
    WriteInt(moWriter, CInt(BuySell), IntSize.Byte)
    WriteShortString(moWriter, ExchangeOrderID)
    WriteInt(moWriter, CInt(OrderSource), IntSize.Byte)
    WriteShortString(moWriter, AccountNumber)
    WriteInt(moWriter, CInt(OrderSourceMethod), IntSize.Byte)
    WritePrice(moWriter, Price)
    Return moMemory.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData As Byte())
    Dim moMemory As New IO.MemoryStream(pbData)
    Dim moReader As New IO.BinaryReader(moMemory, System.Text.Encoding.UTF8)

    BaseParseMessageBytes(moReader)
    Volume = moReader.ReadInt32
    Ticks = moReader.ReadInt32
    ExchangeTradeID = ReadShortString(moReader)
    TradeDate = New Date(moReader.ReadInt64)
    TradeType = CType(ReadInt(moReader, IntSize.Byte), ExTradeType)
    ExchangeLoginID = ReadShortString(moReader)
    ExecutingLoginID = ReadShortString(moReader)
    CTI = CType(ReadInt(moReader, IntSize.Byte), CTI)
    Origin = CType(ReadInt(moReader, IntSize.Byte), Origin)
    BuySell = CType(ReadInt(moReader, IntSize.Byte), BuySell)
    ExchangeOrderID = ReadShortString(moReader)
    OrderSource = CType(ReadInt(moReader, IntSize.Byte), OrderSource)
    ' Version 1 payloads stop after OrderSource, so AccountNumber falls back to empty, and each
    ' later gate adds one more trailing field. For example, a version 3 payload reads
    ' AccountNumber and OrderSourceMethod but not Price.
    If MessageVersion > 1 Then
      AccountNumber = ReadShortString(moReader)
    Else
      AccountNumber = ""
    End If

    If MessageVersion > 2 Then
      OrderSourceMethod = CType(ReadInt(moReader, IntSize.Byte), OrderSourceMethod)
    Else
      ' Older payloads get the OrderSourceMethod member whose value is 0, whatever its name.
      OrderSourceMethod = CType(0, OrderSourceMethod)
    End If

    ' For versions below 4, this method leaves Price unassigned.
    If MessageVersion > 3 Then
      Price = ReadPrice(moReader)
    End If
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim moDoc As New Xml.XmlDocument
    Dim moMsgNode As Xml.XmlNode

    moMsgNode = moDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    moDoc.AppendChild(moMsgNode)

    MyBase.BaseToXML(moMsgNode)
    XMLUtil.SaveAttribute(moMsgNode, "Volume", Volume)
    XMLUtil.SaveAttribute(moMsgNode, "Ticks", Ticks)
    XMLUtil.SaveAttribute(moMsgNode, "Price", Price)
    XMLUtil.SaveAttribute(moMsgNode, "ExchangeTradeID", ExchangeTradeID)
    XMLUtil.SaveAttribute(moMsgNode, "TradeDate", TradeDate)
    XMLUtil.SaveAttribute(moMsgNode, "TradeType", TradeType.ToString)
    XMLUtil.SaveAttribute(moMsgNode, "ExchangeLoginID", ExchangeLoginID)
    XMLUtil.SaveAttribute(moMsgNode, "ExecutingLoginID", ExecutingLoginID)
    ' CTI, Origin and BuySell are saved as numbers, while TradeType, OrderSource and
    ' OrderSourceMethod are saved by name, so anything reading this XML must accept both forms.
    XMLUtil.SaveAttribute(moMsgNode, "CTI", CInt(CTI))
    XMLUtil.SaveAttribute(moMsgNode, "Origin", CInt(Origin))
    XMLUtil.SaveAttribute(moMsgNode, "BuySell", CInt(BuySell))
    XMLUtil.SaveAttribute(moMsgNode, "ExchangeOrderID", ExchangeOrderID)
    XMLUtil.SaveAttribute(moMsgNode, "OrderSource", OrderSource.ToString)
    XMLUtil.SaveAttribute(moMsgNode, "OrderSourceMethod", OrderSourceMethod.ToString)
    XMLUtil.SaveAttribute(moMsgNode, "AccountNumber", AccountNumber)
    Return moMsgNode.OuterXml
  End Function

End Class

''' <summary>
''' Import data in the D layout, where Price is a plain Price rather than Price? and
''' CustomerReference is added under version 2.
''' </summary>
Public Class MsgExOrderUpdateImportD
  Inherits MsgExOrderUpdateBaseD
  'D for Database

  ' Properties
  Private Const mciMessageVersion As Int16 = 2

  Public Volume As Integer
  Public Price As Price
  Public ExchangeTradeID As String
  Public TradeDate As Date
  Public TradeType As ExTradeType
  Public ExchangeLoginID As String
  Public ExecutingLoginID As String
  Public BuySell As BuySell
  Public CTI As CTI
  Public Origin As Origin
  Public ExchangeOrderID As String
  Public OrderSource As OrderSource
  Public OrderSourceMethod As OrderSourceMethod
  Public AccountNumber As String
  Public CustomerReference As String

#Region " Constructors "

  Public Sub New()
    MyBase.New(MessageType.ExOrderUpdateImportD, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.ExOrderUpdateImportD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Converts a plain import. A missing Price becomes the Price structure's default through
  ''' GetValueOrDefault, and Ticks is dropped. CustomerReference has no source field, so it is not
  ''' assigned here.
  ''' </summary>
  <Obsolete("Not needed when all servers are running 4.7.15")>
  Public Sub New(poMessage As MsgExOrderUpdateImport)
    MyBase.New(MessageType.ExOrderUpdateImportD, mciMessageVersion)
    CopyFrom(poMessage)

    Volume = poMessage.Volume
    Price = poMessage.Price.GetValueOrDefault
    ExchangeTradeID = poMessage.ExchangeTradeID
    TradeDate = poMessage.TradeDate
    TradeType = poMessage.TradeType
    ExchangeLoginID = poMessage.ExchangeLoginID
    ExecutingLoginID = poMessage.ExecutingLoginID
    BuySell = poMessage.BuySell
    CTI = poMessage.CTI
    Origin = poMessage.Origin
    ExchangeOrderID = poMessage.ExchangeOrderID
    OrderSource = poMessage.OrderSource
    OrderSourceMethod = poMessage.OrderSourceMethod
    AccountNumber = poMessage.AccountNumber
  End Sub

  Protected Overrides Sub InitMessageData()
    MyBase.BaseInitMessageData()

    Volume = 0
    ExchangeTradeID = ""
    ExchangeLoginID = ""
    ExecutingLoginID = ""
    AccountNumber = ""
    CustomerReference = ""

  End Sub

#End Region

  ''' <summary>
  ''' Same field sequence as the plain import, except that Price comes second and TradeDate goes
  ''' through Write7BitDatetime instead of raw ticks. CustomerReference is always written last, to
  ''' match the version 2 read.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moMemory As New IO.MemoryStream
    Dim moWriter As New IO.BinaryWriter(moMemory, System.Text.Encoding.UTF8)

    BaseBuildMessageBytes(moWriter)

    Write7BitInt(moWriter, Volume)
    Write7BitPrice(moWriter, Price)
    WriteShortString(moWriter, ExchangeTradeID)
    Write7BitDatetime(moWriter, TradeDate)
    WriteInt(moWriter, CInt(TradeType), IntSize.Byte)
    WriteShortString(moWriter, ExchangeLoginID)
    WriteShortString(moWriter, ExecutingLoginID)
    WriteInt(moWriter, CInt(CTI), IntSize.Byte)
    WriteInt(moWriter, CInt(Origin), IntSize.Byte)
    WriteInt(moWriter, CInt(BuySell), IntSize.Byte)
    WriteShortString(moWriter, ExchangeOrderID)
    WriteInt(moWriter, CInt(OrderSource), IntSize.Byte)
    WriteShortString(moWriter, AccountNumber)
    WriteInt(moWriter, CInt(OrderSourceMethod), IntSize.Byte)
    WriteShortString(moWriter, CustomerReference)

    Return moMemory.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData As Byte())
    Dim moMemory As New IO.MemoryStream(pbData)
    Dim moReader As New IO.BinaryReader(moMemory, System.Text.Encoding.UTF8)

    BaseParseMessageBytes(moReader)

    Volume = Read7BitInt(moReader)
    Price = Read7BitPrice(moReader)
    ExchangeTradeID = ReadShortString(moReader)
    TradeDate = Read7BitDatetime(moReader)
    TradeType = CType(ReadInt(moReader, IntSize.Byte), ExTradeType)
    ExchangeLoginID = ReadShortString(moReader)
    ExecutingLoginID = ReadShortString(moReader)
    CTI = CType(ReadInt(moReader, IntSize.Byte), CTI)
    Origin = CType(ReadInt(moReader, IntSize.Byte), Origin)
    BuySell = CType(ReadInt(moReader, IntSize.Byte), BuySell)
    ExchangeOrderID = ReadShortString(moReader)
    OrderSource = CType(ReadInt(moReader, IntSize.Byte), OrderSource)
    AccountNumber = ReadShortString(moReader)
    OrderSourceMethod = CType(ReadInt(moReader, IntSize.Byte), OrderSourceMethod)
    ' Version 1 D payloads end at OrderSourceMethod, so CustomerReference defaults to empty.
    If MessageVersion > 1 Then
      CustomerReference = ReadShortString(moReader)
    Else
      CustomerReference = ""
    End If

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim moDoc As New Xml.XmlDocument
    Dim moMsgNode As Xml.XmlNode

    moMsgNode = moDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    moDoc.AppendChild(moMsgNode)

    MyBase.BaseToXML(moMsgNode)
    XMLUtil.SaveAttribute(moMsgNode, "Volume", Volume)
    XMLUtil.SaveAttribute(moMsgNode, "Price", Price)
    XMLUtil.SaveAttribute(moMsgNode, "ExchangeTradeID", ExchangeTradeID)
    XMLUtil.SaveAttribute(moMsgNode, "TradeDate", TradeDate)
    XMLUtil.SaveAttribute(moMsgNode, "TradeType", TradeType.ToString)
    XMLUtil.SaveAttribute(moMsgNode, "ExchangeLoginID", ExchangeLoginID)
    XMLUtil.SaveAttribute(moMsgNode, "ExecutingLoginID", ExecutingLoginID)
    XMLUtil.SaveAttribute(moMsgNode, "CTI", CInt(CTI))
    XMLUtil.SaveAttribute(moMsgNode, "Origin", CInt(Origin))
    XMLUtil.SaveAttribute(moMsgNode, "BuySell", CInt(BuySell))
    XMLUtil.SaveAttribute(moMsgNode, "ExchangeOrderID", ExchangeOrderID)
    XMLUtil.SaveAttribute(moMsgNode, "OrderSource", OrderSource.ToString)
    XMLUtil.SaveAttribute(moMsgNode, "OrderSourceMethod", OrderSourceMethod.ToString)
    XMLUtil.SaveAttribute(moMsgNode, "AccountNumber", AccountNumber)
    XMLUtil.SaveAttribute(moMsgNode, "CustomerReference", CustomerReference)
    Return moMsgNode.OuterXml
  End Function

End Class

''' <summary>
''' Plain batch of order updates built on MessageArray. MarketID and AccountID come before the base
''' list bytes, and MsgExOrderUpdateMultiD's conversion constructor enumerates the items of this
''' batch.
''' </summary>
<Obsolete("Not needed when all servers are running 4.7.15")>
Public Class MsgExOrderUpdateMulti
  Inherits MessageArray

#Region " Properties "

  Public MarketID As String
  Public AccountID As String

#End Region

#Region " Constructors "

  Public Sub New()
    MyBase.New(MessageType.ExOrderUpdateMulti, MessageCategory.Order)
  End Sub

  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.ExOrderUpdateMulti, MessageCategory.Order, piMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    MyBase.BaseInitMessageData()
    MarketID = ""
    AccountID = ""
  End Sub

#End Region

#Region " Methods "

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moMemory As New IO.MemoryStream
    Dim moWriter As New IO.BinaryWriter(moMemory, System.Text.Encoding.UTF8)

    ' The two header strings are written before the base list bytes, which is why
    ' ParseMessageBytes reads them before calling the base. IfNull keeps Nothing away from
    ' BinaryWriter.Write(String).
    moWriter.Write(IfNull(MarketID, ""))
    moWriter.Write(IfNull(AccountID, ""))
    MyBase.BaseBuildMessageBytes(moWriter)

    Return moMemory.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim moMemory As New IO.MemoryStream(pbData)
    Dim moReader As New IO.BinaryReader(moMemory, System.Text.Encoding.UTF8)

    MarketID = moReader.ReadString
    ' AccountID is upper-cased on read but written as given, so a round trip normalises its case;
    ' MsgExOrderUpdateMultiD does the same.
    AccountID = UCase(moReader.ReadString)

    MyBase.BaseParseMessageBytes(moReader)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim moDoc As New Xml.XmlDocument
    Dim moMsgNode As Xml.XmlNode

    moMsgNode = moDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    moDoc.AppendChild(moMsgNode)
    XMLUtil.SaveAttribute(moMsgNode, "MarketID", MarketID)
    XMLUtil.SaveAttribute(moMsgNode, "AccountID", AccountID)
    MyBase.ListToXML(moMsgNode)

    Return moMsgNode.OuterXml
  End Function

#End Region

End Class

''' <summary>
''' Batch of D-layout updates held in List. Each child is stored as its message type, version and
''' byte length followed by its own bytes, which lets the parser cut out each child and rebuild it
''' through GetMessageFromMessageType.
''' </summary>
Public Class MsgExOrderUpdateMultiD
  Inherits Message
  'D for Database

#Region " Properties "

  Private Const mciMessageVersion As Int16 = 1

  Public MarketID As String
  Public AccountID As String
  Public List As List(Of MsgExOrderUpdateBaseD)

#End Region

#Region " Constructors "

  Public Sub New()
    MyBase.New(MessageType.ExOrderUpdateMultiD, MessageCategory.Order, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.ExOrderUpdateMultiD, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  ''' <summary>
  ''' Converts a plain batch child by child, mapping each listed plain message type to its D
  ''' counterpart. A child whose MessageType matches none of the cases is skipped without error, so
  ''' the D batch can be shorter than the source.
  ''' </summary>
  <Obsolete("Not needed when all servers are running 4.7.15")>
  Public Sub New(poMessage As MsgExOrderUpdateMulti)
    MyBase.New(MessageType.ExOrderUpdateMultiD, MessageCategory.Order, mciMessageVersion)
    TagDataCopyFrom(poMessage)

    Me.MarketID = poMessage.MarketID
    Me.AccountID = poMessage.AccountID
    Me.List = New List(Of MsgExOrderUpdateBaseD)
    Dim oReplace As MsgExOrderUpdateBaseD
    For Each oMsg As Message In poMessage
      Select Case oMsg.MessageType
        Case MessageType.ExOrderUpdateHandover
          ' Each CType cast relies on MessageType matching the runtime class; a mismatch raises
          ' InvalidCastException and aborts the whole conversion.
          oReplace = New MsgExOrderUpdateHandoverD(CType(oMsg, MsgExOrderUpdateHandover))
          Me.List.Add(oReplace)
        Case MessageType.ExOrderUpdateImport
          oReplace = New MsgExOrderUpdateImportD(CType(oMsg, MsgExOrderUpdateImport))
          Me.List.Add(oReplace)
        Case MessageType.ExOrderUpdatePull
          oReplace = New MsgExOrderUpdatePullD(CType(oMsg, MsgExOrderUpdatePull))
          Me.List.Add(oReplace)
        Case MessageType.ExOrderUpdateRevision
          oReplace = New MsgExOrderUpdateRevisionD(CType(oMsg, MsgExOrderUpdateRevision))
          Me.List.Add(oReplace)
        Case MessageType.ExOrderUpdateSent
          oReplace = New MsgExOrderUpdateSentD(CType(oMsg, MsgExOrderUpdateSent))
          Me.List.Add(oReplace)
        Case MessageType.ExOrderUpdateStatus
          oReplace = New MsgExOrderUpdateStatusD(CType(oMsg, MsgExOrderUpdateStatus))
          Me.List.Add(oReplace)
        Case MessageType.ExOrderUpdateStatusText
          oReplace = New MsgExOrderUpdateStatusTextD(CType(oMsg, MsgExOrderUpdateStatusText))
          Me.List.Add(oReplace)
        Case MessageType.ExOrderUpdateSubmission
          oReplace = New MsgExOrderUpdateSubmissionD(CType(oMsg, MsgExOrderUpdateSubmission))
          Me.List.Add(oReplace)
        Case MessageType.ExOrderUpdateSubmission2
          oReplace = New MsgExOrderUpdateSubmission2D(CType(oMsg, MsgExOrderUpdateSubmission2))
          Me.List.Add(oReplace)
        Case MessageType.ExOrderUpdateTrade
          oReplace = New MsgExOrderUpdateTradeD(CType(oMsg, MsgExOrderUpdateTrade))
          Me.List.Add(oReplace)
        Case MessageType.ExOrderUpdateTradeLeg
          oReplace = New MsgExOrderUpdateTradeLegD(CType(oMsg, MsgExOrderUpdateTradeLeg))
          Me.List.Add(oReplace)
      End Select
    Next
  End Sub

  ''' <summary>
  ''' Gives List a fresh empty list; BuildMessageBytes and BuildMessageXML read List.Count without
  ''' checking for Nothing.
  ''' </summary>
  Protected Overrides Sub InitMessageData()

    MarketID = ""
    AccountID = ""
    List = New List(Of MsgExOrderUpdateBaseD)
  End Sub

#End Region

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moMemory As New IO.MemoryStream
    Dim moWriter As New IO.BinaryWriter(moMemory, System.Text.Encoding.UTF8)
    Dim moOrderUpdate As MsgExOrderUpdateBaseD = Nothing
    Dim i As Integer

    ' Layout: MarketID, AccountID, child count, then for each child its type, version, length and
    ' bytes. For example, two children of 10 and 7 bytes give a count of 2 followed by two headers
    ' carrying 10 and 7, each followed by that child's bytes.
    WriteShortString(moWriter, MarketID)
    WriteShortString(moWriter, AccountID)
    Try
      Write7BitInt(moWriter, List.Count)
      For i = 0 To List.Count - 1
        moOrderUpdate = List(i)
        Write7BitInt(moWriter, CInt(moOrderUpdate.MessageType))
        Write7BitInt(moWriter, moOrderUpdate.MessageVersion)
        ' The length written here must equal the number of bytes written on the next line, because
        ' the parser slices each child by this length.
        Write7BitInt(moWriter, moOrderUpdate.Bytes.Length)
        moWriter.Write(moOrderUpdate.Bytes)
      Next
    Catch ex As Exception
      Trace.WriteLine(String.Format("MsgOrderUpdateMultiD::BuildMessageBytes Count: {0}, i: {1}, omsg=nothing: {2}, Error: {3}", List.Count, i, moOrderUpdate Is Nothing, ex.ToString, "Error"))
      Throw
    End Try

    Return moMemory.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim moMemory As New IO.MemoryStream(pbData)
    Dim moReader As New IO.BinaryReader(moMemory, System.Text.Encoding.UTF8)
    Dim i As Integer
    Dim x As Integer
    Dim liMessageType As Integer
    Dim liMessageVersion As Integer

    MarketID = ReadShortString(moReader)
    ' Upper-cased on read, in the same way as the plain batch.
    AccountID = UCase(ReadShortString(moReader))

    List = New List(Of MsgExOrderUpdateBaseD)
    ' x is the last index: a count of 3 gives x = 2 and iterations 0, 1 and 2, while a count of 0
    ' gives x = -1, so the loop never runs and List stays empty.
    x = Read7BitInt(moReader) - 1
    For i = 0 To x
      Dim liLength As Integer
      Dim lbData() As Byte

      liMessageType = Read7BitInt(moReader)
      liMessageVersion = Read7BitInt(moReader)

      liLength = Read7BitInt(moReader)
      ' BinaryReader.ReadBytes returns fewer bytes than requested when the stream ends early, so a
      ' truncated child is passed on short instead of failing at this point.
      lbData = moReader.ReadBytes(liLength)

      ' CShort throws OverflowException for values outside the Int16 range. The CType cast throws
      ' InvalidCastException if the factory returns a message that is not an
      ' MsgExOrderUpdateBaseD.
      Dim loOrderUpdate = CType(GetMessageFromMessageType(CShort(liMessageType), CShort(liMessageVersion), lbData), MsgExOrderUpdateBaseD)

      List.Add(loOrderUpdate)
    Next
  End Sub

  ''' <summary>
  ''' Writes the header attributes and the count, then joins every child's ToXML and assigns the
  ''' result to InnerXml. InnerXml parses that text, so each child must yield well-formed XML or the
  ''' whole call fails.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim moDoc As New Xml.XmlDocument
    Dim moNode As Xml.XmlNode
    Dim i As Integer
    Dim oMsg As Message
    Dim moXML As New Text.StringBuilder

    moNode = moDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    moDoc.AppendChild(moNode)

    XMLUtil.SaveAttribute(moNode, "MarketID", MarketID)
    XMLUtil.SaveAttribute(moNode, "AccountID", AccountID)
    XMLUtil.SaveAttribute(moNode, "Count", List.Count)

    For i = 0 To List.Count - 1
      oMsg = List(i)
      moXML.Append(oMsg.ToXML)
    Next
    moNode.InnerXml = moXML.ToString

    Return moNode.OuterXml
  End Function

End Class

''' <summary>
''' Pull result in the plain layout: after the base fields come a Boolean success flag, a
''' length-prefixed reason string and an Int32 duration. It has a single version, so there are no
''' gated reads.
''' </summary>
<Obsolete("Not needed when all servers are running 4.7.15")>
Public Class MsgExOrderUpdatePull
  Inherits MsgExOrderUpdateBase

  ' Properties
  Private Const mciMessageVersion As Int16 = 1
  Public Success As Boolean
  Public Reason As String
  Public Duration As Integer

#Region " Constructors "

  Public Sub New()
    MyBase.New(MessageType.ExOrderUpdatePull, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.ExOrderUpdatePull, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    MyBase.BaseInitMessageData()
    Reason = ""
  End Sub

#End Region

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moMemory As New IO.MemoryStream
    Dim moWriter As New IO.BinaryWriter(moMemory, System.Text.Encoding.UTF8)

    BaseBuildMessageBytes(moWriter)
    moWriter.Write(Success)
    ' Reason is the only reference field, and IfNull covers a caller setting it to Nothing after
    ' InitMessageData.
    moWriter.Write(IfNull(Reason, ""))
    moWriter.Write(Duration)
    Return moMemory.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData As Byte())
    Dim moMemory As New IO.MemoryStream(pbData)
    Dim moReader As New IO.BinaryReader(moMemory, System.Text.Encoding.UTF8)

    MyBase.BaseParseMessageBytes(moReader)
    Success = moReader.ReadBoolean
    Reason = moReader.ReadString
    Duration = moReader.ReadInt32
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim moDoc As New Xml.XmlDocument
    Dim moMsgNode As Xml.XmlNode

    moMsgNode = moDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    moDoc.AppendChild(moMsgNode)

    MyBase.BaseToXML(moMsgNode)
    XMLUtil.SaveAttribute(moMsgNode, "Success", Success.ToString)
    XMLUtil.SaveAttribute(moMsgNode, "Reason", Reason)
    XMLUtil.SaveAttribute(moMsgNode, "Duration", Duration.ToString)
    Return moMsgNode.OuterXml
  End Function

End Class
