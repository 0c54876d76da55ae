' Holds one trade update on an order, on top of the fields kept by MsgOrderUpdateBaseD, and turns
' it into bytes, back from bytes, and into XML. BuildMessageBytes and ParseMessageBytes each let
' the base class handle its own fields first and then walk this class's fields in one fixed order.
' The bytes carry no field names, so the two methods must always be changed together. A further
' constructor fills the message from a MsgOrderUpdateTrade, which lets an update held in that
' layout be sent in this one.
Imports System.IO
Imports System.Text
Imports System.Xml
Public Class MsgOrderUpdateTradeD
    Inherits MsgOrderUpdateBaseD

    '------------------------------------------------------------------------------------------------------------------------
    Private Const mciMessageVersion As Short = 1
    '------------------------------------------------------------------------------------------------------------------------

    '------------------------------------------------------------------------------------------------------------------------------------
    'Shared data
    '------------------------------------------------------------------------------------------------------------------------------------
    Public TotalFillVolume As Integer, WorkingVolume As Integer, Volume As Integer, ResidualVolume As Integer
    '------------------------------------------------------------------------------------------------------------------------------------
    Public ExchangeTradeID As String, ContraTrader As String, ContraBroker As String
    Public TradeDate As Date, SequenceOrder As Integer
    '------------------------------------------------------------------------------------------------------------------------------------
    Public Price As Price

    Public Sub New()
        MyBase.New(MessageType.OrderUpdateTradeD, mciMessageVersion)
    End Sub
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.OrderUpdateTradeD, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Converts a MsgOrderUpdateTrade: CopyFrom brings across the base fields first, then each
    ''' trade field is assigned; the source's Ticks value has no field here and is not carried, only
    ''' Price is.
    ''' </summary>
    <Obsolete("Not needed when all clients are running 4.7.14")>
    Public Sub New(poMessage As MsgOrderUpdateTrade)
        MyBase.New(MessageType.OrderUpdateTradeD, mciMessageVersion)
        CopyFrom(poMessage)
        TotalFillVolume = poMessage.TotalFillVolume
        WorkingVolume = poMessage.WorkingVolume
        Volume = poMessage.Volume
        ' The source Price is nullable and this one is not, so GetValueOrDefault turns a Nothing
        ' source price into the default Price value.
        Price = poMessage.Price.GetValueOrDefault()
        ExchangeTradeID = poMessage.ExchangeTradeID
        ContraTrader = poMessage.ContraTrader
        ContraBroker = poMessage.ContraBroker
        ResidualVolume = poMessage.ResidualVolume
        TradeDate = poMessage.TradeDate
        SequenceOrder = poMessage.SequenceOrder
    End Sub
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ' Only the three strings get defaults, so a freshly made message never holds Nothing in
        ' them; the numeric fields keep their type defaults.
        ExchangeTradeID = ""
        ContraTrader = ""
        ContraBroker = ""
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New MemoryStream
        Dim oBinaryWriter As New BinaryWriter(oMemoryStream, Encoding.UTF8)

        ' Base fields go first, and ParseMessageBytes reads them first too; every field after this
        ' has to keep the same position in both methods, or each later field is read from the
        ' wrong bytes.
        BaseBuildMessageBytes(oBinaryWriter)
        Write7BitInt(oBinaryWriter, TotalFillVolume)
        Write7BitInt(oBinaryWriter, WorkingVolume)
        Write7BitInt(oBinaryWriter, Volume)
        Write7BitInt(oBinaryWriter, ResidualVolume)
        WriteShortString(oBinaryWriter, ExchangeTradeID)
        WriteShortString(oBinaryWriter, ContraTrader)
        WriteShortString(oBinaryWriter, ContraBroker)
        ' The date goes through the 7-bit date helper and is read back by Read7BitDatetime at the
        ' matching position, between ContraBroker and SequenceOrder.
        Write7BitDatetime(oBinaryWriter, TradeDate)
        Write7BitInt(oBinaryWriter, SequenceOrder)
        Write7BitPrice(oBinaryWriter, Price)
        Return oMemoryStream.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oMemoryStream As New MemoryStream(pbData)
        Dim oBinaryReader As New BinaryReader(oMemoryStream, Encoding.UTF8)

        BaseParseMessageBytes(oBinaryReader)
        TotalFillVolume = Read7BitInt(oBinaryReader)
        WorkingVolume = Read7BitInt(oBinaryReader)
        Volume = Read7BitInt(oBinaryReader)
        ResidualVolume = Read7BitInt(oBinaryReader)
        ExchangeTradeID = ReadShortString(oBinaryReader)
        ContraTrader = ReadShortString(oBinaryReader)
        ContraBroker = ReadShortString(oBinaryReader)
        TradeDate = Read7BitDatetime(oBinaryReader)
        SequenceOrder = Read7BitInt(oBinaryReader)
        Price = Read7BitPrice(oBinaryReader)
    End Sub
    Protected Overrides Function BuildMessageXML() As String
        Dim oDocument As New XmlDocument, oElement As XmlNode

        oElement = oDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDocument.AppendChild(oElement)
        BaseToXML(oElement)
        XMLUtil.SaveAttribute(oElement, "TotalFillVolume", TotalFillVolume)
        XMLUtil.SaveAttribute(oElement, "WorkingVolume", WorkingVolume)
        XMLUtil.SaveAttribute(oElement, "Volume", Volume)
        ' Attribute order here differs from the byte order (Price sits between Volume and
        ' ResidualVolume), which is harmless because XML attributes are found by name, not by
        ' position.
        XMLUtil.SaveAttribute(oElement, "Price", Price)
        XMLUtil.SaveAttribute(oElement, "ResidualVolume", ResidualVolume)
        XMLUtil.SaveAttribute(oElement, "ExchangeTradeID", ExchangeTradeID)
        XMLUtil.SaveAttribute(oElement, "ContraTrader", ContraTrader)
        XMLUtil.SaveAttribute(oElement, "ContraBroker", ContraBroker)
        XMLUtil.SaveAttribute(oElement, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(oElement, "SequenceOrder", SequenceOrder)
        Return oElement.OuterXml
    End Function

End Class
