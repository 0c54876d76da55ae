' Holds a trade on one leg of an order in the MsgOrderUpdateBase layout and converts it to and
' from bytes and XML. Bytes are written with plain BinaryWriter calls: four-byte integers, an
' eight-byte tick count for TradeDate, and length-prefixed UTF-8 strings. BuildMessageBytes always
' emits the full version 4 layout. ParseMessageBytes reads the fields added after version 1 only
' when MessageVersion is high enough, so payloads of versions 1 to 3 stop before the fields they
' lack.
Imports System.IO
Imports System.Text
Imports System.Xml
<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgOrderUpdateTradeLeg
    Inherits MsgOrderUpdateBase

    '------------------------------------------------------------------------------------------------------------------------
    Private Const mciMessageVersion As Short = 4
    '------------------------------------------------------------------------------------------------------------------------

    '------------------------------------------------------------------------------------------------------------------------------------
    'Shared data
    '------------------------------------------------------------------------------------------------------------------------------------
    Public LegIndex As Integer, Volume As Integer
    ''' <summary>
    ''' Still written and read as a four-byte integer in its fixed slot after Volume; Price is sent
    ''' separately at the very end of the payload.
    ''' </summary>
    <Obsolete("Use Price Instead")>
    Public Ticks As Integer
    Public Price As Price?
    Public ExchangeTradeID As String, ContraTrader As String, ContraBroker As String
    Public ResidualVolume As Integer
    Public TradeDate As Date, SequenceOrder As Integer

    Public Sub New()
        MyBase.New(MessageType.OrderUpdateTradeLeg, mciMessageVersion)
    End Sub
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.OrderUpdateTradeLeg, piMessageVersion, mciMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ExchangeTradeID = ""
        ContraTrader = ""
        ContraBroker = ""
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New MemoryStream
        Dim oBinaryWriter As New BinaryWriter(oMemoryStream, Encoding.UTF8)

        BaseBuildMessageBytes(oBinaryWriter)
        oBinaryWriter.Write(LegIndex)
        oBinaryWriter.Write(Volume)
        oBinaryWriter.Write(Ticks)
        ' Each string first passes through Message.IfNull with an empty default, then BinaryWriter
        ' writes it length-prefixed; ReadString takes them back in this same order.
        oBinaryWriter.Write(Message.IfNull(ExchangeTradeID, ""))
        oBinaryWriter.Write(Message.IfNull(ContraTrader, ""))
        oBinaryWriter.Write(Message.IfNull(ContraBroker, ""))
        oBinaryWriter.Write(ResidualVolume)
        ' The date travels only as its Ticks count and is rebuilt with New Date(ticks) on read, so
        ' its DateTimeKind is not carried across.
        oBinaryWriter.Write(TradeDate.Ticks)
        oBinaryWriter.Write(SequenceOrder)
        ' The base block written by BaseBuildMessageBytes3 sits between SequenceOrder and Price,
        ' matching the block the parser reads only when MessageVersion is above 2.
        BaseBuildMessageBytes3(oBinaryWriter, Me)
        WritePrice(oBinaryWriter, Price)
        Return oMemoryStream.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oMemoryStream As New MemoryStream(pbData)
        Dim oBinaryReader As New BinaryReader(oMemoryStream, Encoding.UTF8)

        BaseParseMessageBytes(oBinaryReader)
        LegIndex = oBinaryReader.ReadInt32()
        Volume = oBinaryReader.ReadInt32()
        Ticks = oBinaryReader.ReadInt32()
        ExchangeTradeID = oBinaryReader.ReadString()
        ContraTrader = oBinaryReader.ReadString()
        ContraBroker = oBinaryReader.ReadString()
        ResidualVolume = oBinaryReader.ReadInt32()
        TradeDate = New Date(oBinaryReader.ReadInt64)
        ' Worked case: for MessageVersion 2, SequenceOrder is read, then the
        ' BaseParseMessageBytes3 block and Price are both skipped, so Price is left unset and
        ' reads as Nothing on a fresh message.
        If Me.MessageVersion > 1 Then
            SequenceOrder = oBinaryReader.ReadInt32()
        End If
        If Me.MessageVersion > 2 Then
            BaseParseMessageBytes3(oBinaryReader, Me)
        End If
        If Me.MessageVersion > 3 Then
            Price = ReadPrice(oBinaryReader)
        End If
    End Sub
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument()
        Dim oMessage As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
        oDoc.AppendChild(oMessage)
        BaseToXML(oMessage)

        XMLUtil.SaveAttribute(oMessage, "LegIndex", LegIndex.ToString())
        XMLUtil.SaveAttribute(oMessage, "Volume", Volume.ToString())
        XMLUtil.SaveAttribute(oMessage, "Ticks", Ticks.ToString())
        ' XML carries both Ticks and the nullable Price, so for a payload of version 3 or lower
        ' the Price attribute is built from a Nothing value.
        XMLUtil.SaveAttribute(oMessage, "Price", Price)
        XMLUtil.SaveAttribute(oMessage, "ResidualVolume", ResidualVolume.ToString())
        XMLUtil.SaveAttribute(oMessage, "ExchangeTradeID", ExchangeTradeID)
        XMLUtil.SaveAttribute(oMessage, "ContraTrader", ContraTrader)
        XMLUtil.SaveAttribute(oMessage, "ContraBroker", ContraBroker)
        XMLUtil.SaveAttribute(oMessage, "TradeDate", TradeDate.ToString())
        XMLUtil.SaveAttribute(oMessage, "SequenceOrder", SequenceOrder)
        Return oMessage.OuterXml
    End Function

End Class
