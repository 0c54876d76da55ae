' Holds three message classes built on MsgExOrderUpdateBase: a submission result, an extended
' submission result with volumes and prices, and a trade report. They serialise with plain
' BinaryWriter calls, using four-byte integers and length-prefixed strings, unlike the 7-bit and
' short-string helpers used by the D classes. MsgExOrderUpdateSubmission2 and
' MsgExOrderUpdateTrade declare message version 2 and append nullable prices at the end of the
' byte layout. ParseMessageBytes reads those prices only when MessageVersion is above 1, so a
' version 1 payload still parses. The D classes' conversion constructors read these fields to move
' data into their own format.
Imports System.Xml
Imports T4

''' <summary>
''' Submission result in the plain BinaryWriter layout; MsgExOrderUpdateSubmissionD holds the same
''' four fields.
''' </summary>
<Obsolete("Not needed when all servers are running 4.7.15")>
Public Class MsgExOrderUpdateSubmission
  Inherits MsgExOrderUpdateBase

  'Version History
  'Version  4.2    Released: 7-Nov-2014       Initial Nullable versioned message.
  Private Const mciMessageVersion As Int16 = 1


  ' Message Specifics
  Public Success As Boolean
  Public Reason As String
  Public ExchangeOrderID As String
  Public Duration As Integer


  Public Sub New()
    MyBase.New(MessageType.ExOrderUpdateSubmission, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' The sender's version and this class's version 1 are both passed to the base with the raw
  ''' bytes.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
    MyBase.New(MessageType.ExOrderUpdateSubmission, piMessageVersion, mciMessageVersion, pbData)
  End Sub


  Protected Overrides Sub InitMessageData()
    Call MyBase.BaseInitMessageData()

    ' Defaults (as required)
    Reason = String.Empty
    ' Duration and Success keep their defaults of 0 and False.
    ExchangeOrderID = String.Empty
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMS As IO.MemoryStream = New IO.MemoryStream()
    Dim oBW As IO.BinaryWriter = New IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)
    Call MyBase.BaseBuildMessageBytes(oBW)

    oBW.Write(Success)
    ' BinaryWriter.Write(String) throws on Nothing, so the strings go through IfNull with an empty
    ' fallback, and an empty string is written as the single length byte 00.
    oBW.Write(IfNull(Reason, String.Empty))
    oBW.Write(IfNull(ExchangeOrderID, String.Empty))
    ' Duration is a fixed four-byte little-endian Int32; for example, 90 is written as 5A 00 00
    ' 00.
    oBW.Write(Duration)

    Return oMS.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
    Dim oMS As IO.MemoryStream = New IO.MemoryStream(pbData)
    Dim oBR As IO.BinaryReader = New IO.BinaryReader(oMS, System.Text.Encoding.UTF8)
    Call MyBase.BaseParseMessageBytes(oBR)

    Success = oBR.ReadBoolean()
    ' ReadString reads the length prefix written by Write(String), then that many UTF-8 bytes.
    Reason = oBR.ReadString()
    ExchangeOrderID = oBR.ReadString()
    Duration = oBR.ReadInt32()

  End Sub


  Protected Overrides Function BuildMessageXML() As String
    Dim oXD As XmlDocument = New XmlDocument()
    Dim oXN As XmlNode = oXD.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    oXD.AppendChild(oXN)
    Call MyBase.BaseToXML(oXN)
    Call XMLUtil.SaveAttribute(oXN, "Success", Success.ToString())
    Call XMLUtil.SaveAttribute(oXN, "Reason", Reason)
    Call XMLUtil.SaveAttribute(oXN, "ExchangeOrderID", ExchangeOrderID)
    Call XMLUtil.SaveAttribute(oXN, "Duration", Duration.ToString())

    Return oXN.OuterXml
  End Function


End Class

''' <summary>
''' Extended submission result. Version 2 appends nullable LimitPrice and StopPrice after the fixed
''' fields and still writes the tick fields.
''' </summary>
<Obsolete("Not needed when all servers are running 4.7.15")>
Public Class MsgExOrderUpdateSubmission2
  Inherits MsgExOrderUpdateBase

  'Version History
  'Version  4.2    Released: 7-Nov-2014       Initial Nullable versioned message.
  Private Const mciMessageVersion As Int16 = 2


  ' Message Specifics
  Public Success As Boolean
  Public Reason As String
  Public Volume As Integer
  ''' <summary>
  ''' Still written and read at its position on the wire, so removing it would shift every field
  ''' that follows.
  ''' </summary>
  <Obsolete("Use Price Instead")>
  Public LimitTicks As Integer
  Public LimitPrice As Price?
  <Obsolete("Use Price Instead")>
  Public StopTicks As Integer
  Public StopPrice As Price?
  Public TimeType As TimeType
  Public PriceType As PriceType
  Public ExchangeOrderID As String
  Public WorkingVolume As Integer
  Public TotalFillVolume As Integer
  Public MaxShow As Integer
  Public Duration As Integer


  Public Sub New()
    MyBase.New(MessageType.ExOrderUpdateSubmission2, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
    MyBase.New(MessageType.ExOrderUpdateSubmission2, piMessageVersion, mciMessageVersion, pbData)
  End Sub


  Protected Overrides Sub InitMessageData()
    Call MyBase.BaseInitMessageData()

    ' Defaults (as required)
    Reason = String.Empty
    ' The volume fields start at -1 rather than 0, while Duration, the tick fields and the prices
    ' get no explicit default.
    Volume = -1
    ExchangeOrderID = String.Empty
    WorkingVolume = -1
    TotalFillVolume = -1
    MaxShow = -1
  End Sub


  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMS As IO.MemoryStream = New IO.MemoryStream()
    Dim oBW As IO.BinaryWriter = New IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)
    Call MyBase.BaseBuildMessageBytes(oBW)

    oBW.Write(Success)
    oBW.Write(IfNull(Reason, String.Empty))
    oBW.Write(Volume)
    oBW.Write(LimitTicks)
    oBW.Write(StopTicks)
    ' Enums are written here as full four-byte integers: a TimeType of 2 becomes 02 00 00 00,
    ' whereas the D message uses one byte.
    oBW.Write(CInt(TimeType))
    oBW.Write(CInt(PriceType))
    oBW.Write(IfNull(ExchangeOrderID, String.Empty))
    oBW.Write(Duration)
    oBW.Write(WorkingVolume)
    oBW.Write(TotalFillVolume)
    oBW.Write(MaxShow)
    ' The prices are appended after all fixed fields, so a reader that stops at MaxShow still
    ' finds every earlier field in place.
    WritePrice(oBW, LimitPrice)
    WritePrice(oBW, StopPrice)

    Return oMS.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
    Dim oMS As IO.MemoryStream = New IO.MemoryStream(pbData)
    Dim oBR As IO.BinaryReader = New IO.BinaryReader(oMS, System.Text.Encoding.UTF8)
    Call MyBase.BaseParseMessageBytes(oBR)

    Success = oBR.ReadBoolean()
    Reason = oBR.ReadString()
    Volume = oBR.ReadInt32()
    LimitTicks = oBR.ReadInt32()
    StopTicks = oBR.ReadInt32()
    TimeType = CType(oBR.ReadInt32(), T4.TimeType)
    PriceType = CType(oBR.ReadInt32(), T4.PriceType)
    ExchangeOrderID = oBR.ReadString()
    Duration = oBR.ReadInt32()
    WorkingVolume = oBR.ReadInt32()
    TotalFillVolume = oBR.ReadInt32()
    MaxShow = oBR.ReadInt32()
    ' Prices are read only when MessageVersion is above 1; a version 1 payload ends after MaxShow,
    ' and the price fields are left as they were.
    If (MessageVersion > 1) Then
      LimitPrice = ReadPrice(oBR)
      StopPrice = ReadPrice(oBR)
    End If

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oXD As XmlDocument = New XmlDocument()
    Dim oXN As XmlNode = oXD.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    oXD.AppendChild(oXN)
    Call MyBase.BaseToXML(oXN)
    Call XMLUtil.SaveAttribute(oXN, "Success", Success.ToString())
    Call XMLUtil.SaveAttribute(oXN, "Reason", Reason)
    Call XMLUtil.SaveAttribute(oXN, "Volume", Volume.ToString())
    ' The XML holds both the tick form and the price form of the limit and stop values.
    Call XMLUtil.SaveAttribute(oXN, "LimitTicks", LimitTicks.ToString())
    Call XMLUtil.SaveAttribute(oXN, "LimitPrice", LimitPrice)
    Call XMLUtil.SaveAttribute(oXN, "StopTicks", StopTicks.ToString())
    Call XMLUtil.SaveAttribute(oXN, "StopPrice", StopPrice)
    Call XMLUtil.SaveAttribute(oXN, "TimeType", TimeType.ToString)
    Call XMLUtil.SaveAttribute(oXN, "PriceType", PriceType.ToString)
    Call XMLUtil.SaveAttribute(oXN, "ExchangeOrderID", ExchangeOrderID)
    Call XMLUtil.SaveAttribute(oXN, "Duration", Duration.ToString())
    Call XMLUtil.SaveAttribute(oXN, "WorkingVolume", WorkingVolume.ToString())
    Call XMLUtil.SaveAttribute(oXN, "TotalFillVolume", TotalFillVolume.ToString())
    Call XMLUtil.SaveAttribute(oXN, "MaxShow", MaxShow.ToString())

    Return oXN.OuterXml
  End Function

End Class

''' <summary>
''' Trade report in the plain BinaryWriter layout. Version 2 appends a nullable Price after the
''' fixed fields and keeps the integer Ticks.
''' </summary>
<Obsolete("Not needed when all servers are running 4.7.15")>
Public Class MsgExOrderUpdateTrade
  Inherits MsgExOrderUpdateBase

  'Version History
  'Version  Released: 15-Apr-2013       Initial Nullable Version and upgraded to message version 2.
  Private Const mciMessageVersion As Int16 = 2

  ' Message Specifics
  Public Volume As Integer
  Public Ticks As Integer
  Public Price As Price?
  Public ResidualVolume As Integer
  Public ExchangeTradeID As String
  Public OriginalExchangeTradeID As String
  Public ContraTrader As String
  Public ContraBroker As String
  Public TradeDate As Date
  Public TradeType As ExTradeType

  Public Sub New()
    MyBase.New(MessageType.ExOrderUpdateTrade, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
    MyBase.New(MessageType.ExOrderUpdateTrade, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Copies the base fields from the import by hand, forces ResidualVolume to 0, and blanks the
  ''' original trade ID and counterparties; ExchangeMessage is not set.
  ''' </summary>
  Public Sub New(ByVal poImport As MsgExOrderUpdateImport)
    MyBase.New(MessageType.ExOrderUpdateTrade, mciMessageVersion)
    Me.MessageID = poImport.MessageID
    Me.UniqueID = poImport.UniqueID
    Me.AccountID = poImport.AccountID
    Me.MarketID = poImport.MarketID
    Me.Time = poImport.Time
    Me.ExchangeTime = poImport.ExchangeTime
    Me.ExchangeSvr = poImport.ExchangeSvr
    Me.FirstExchangeTag = poImport.FirstExchangeTag
    Me.LastExchangeTag = poImport.LastExchangeTag
    Me.Volume = poImport.Volume
    Me.Ticks = poImport.Ticks
    Me.Price = poImport.Price
    Me.ResidualVolume = 0
    Me.ExchangeTradeID = poImport.ExchangeTradeID
    Me.OriginalExchangeTradeID = String.Empty
    Me.ContraTrader = String.Empty
    Me.ContraBroker = String.Empty
    Me.TradeDate = poImport.TradeDate
    Me.TradeType = poImport.TradeType
  End Sub

  Protected Overrides Sub InitMessageData()
    Call MyBase.BaseInitMessageData()

    ' Defaults (as required)
    Volume = 0
    ' ResidualVolume, Ticks, TradeDate and TradeType are not reset and keep their type defaults.
    ExchangeTradeID = String.Empty
    OriginalExchangeTradeID = String.Empty
    ContraTrader = String.Empty
    ContraBroker = String.Empty
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oMS As IO.MemoryStream = New IO.MemoryStream()
    Dim oBW As IO.BinaryWriter = New IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)
    Call MyBase.BaseBuildMessageBytes(oBW)

    oBW.Write(Volume)
    oBW.Write(Ticks)
    oBW.Write(ResidualVolume)
    oBW.Write(IfNull(ExchangeTradeID, String.Empty))
    oBW.Write(IfNull(ContraTrader, String.Empty))
    oBW.Write(IfNull(ContraBroker, String.Empty))
    ' TradeDate travels as its Int64 tick count. New Date(Int64) on the reading side rebuilds the
    ' value with DateTimeKind Unspecified, so a Local or Utc kind does not survive the round trip.
    oBW.Write(TradeDate.Ticks)
    ' From here the layout switches from plain BinaryWriter calls to the helpers: one byte for
    ' TradeType, then a short string.
    WriteInt(oBW, CInt(TradeType), IntSize.Byte)
    WriteShortString(oBW, OriginalExchangeTradeID)
    ' Price is appended last, so a version 1 payload, which stops after OriginalExchangeTradeID,
    ' still lines up field for field.
    WritePrice(oBW, Price)

    Return oMS.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
    Dim oMS As IO.MemoryStream = New IO.MemoryStream(pbData)
    Dim oBR As IO.BinaryReader = New IO.BinaryReader(oMS, System.Text.Encoding.UTF8)
    Call MyBase.BaseParseMessageBytes(oBR)

    Volume = oBR.ReadInt32()
    Ticks = oBR.ReadInt32()
    ResidualVolume = oBR.ReadInt32()
    ExchangeTradeID = oBR.ReadString()
    ContraTrader = oBR.ReadString()
    ContraBroker = oBR.ReadString()
    TradeDate = New Date(oBR.ReadInt64())
    TradeType = CType(ReadInt(oBR, IntSize.Byte), ExTradeType)
    OriginalExchangeTradeID = ReadShortString(oBR)
    ' Only a payload above version 1 carries Price; for version 1 it is not read and Price is left
    ' as it was.
    If MessageVersion > 1 Then
      Price = ReadPrice(oBR)
    End If

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oXD As XmlDocument = New XmlDocument()
    Dim oXN As XmlNode = oXD.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    oXD.AppendChild(oXN)
    Call MyBase.BaseToXML(oXN)
    Call XMLUtil.SaveAttribute(oXN, "Volume", Volume.ToString())
    Call XMLUtil.SaveAttribute(oXN, "Ticks", Ticks.ToString())
    Call XMLUtil.SaveAttribute(oXN, "Price", Price)
    Call XMLUtil.SaveAttribute(oXN, "ResidualVolume", ResidualVolume.ToString())
    Call XMLUtil.SaveAttribute(oXN, "ExchangeTradeID", ExchangeTradeID)
    Call XMLUtil.SaveAttribute(oXN, "OriginalExchangeTradeID", OriginalExchangeTradeID)
    Call XMLUtil.SaveAttribute(oXN, "ContraTrader", ContraTrader)
    Call XMLUtil.SaveAttribute(oXN, "ContraBroker", ContraBroker)
    ' TradeDate and TradeType go into the XML as ToString text, so the date follows the current
    ' culture's format and the type appears as its enum name.
    Call XMLUtil.SaveAttribute(oXN, "TradeDate", TradeDate.ToString())
    Call XMLUtil.SaveAttribute(oXN, "TradeType", TradeType.ToString())

    Return oXN.OuterXml
  End Function

End Class
