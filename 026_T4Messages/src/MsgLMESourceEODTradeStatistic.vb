' Carries end-of-day open, high, low and close prices for one order book. The payload is a
' 2-character source followed by six Int64 values (event time, order book ID and the four prices),
' 2 + 6×8 = 50 bytes. ParseMessageBytes reads it back in the same order, and BuildMessageXML puts
' every field on one element.
#Region "Includes"
Imports System.IO


#End Region
<System.CLSCompliant(False)> _
<LMESource.LMESourceMessageTypeAttribute(351, T4.Messages.MessageType.LMESourceEODTradeStatistic)> _
Public Class MsgLMESourceEODTradeStatistic

#Region "Includes"

    Inherits MsgLMESource

#End Region

#Region "Constants"


#End Region

#Region "Member Variables"

    Public MDSource As String

    Public TimeOfEvent As Int64

    Public OrderbookID As Int64

    Public OpenPrice As Int64

    Public HighPrice As Int64

    Public LowPrice As Int64

    Public ClosePrice As Int64

#End Region

#Region "Constructors"


    Public Sub New()
        MyBase.New(MessageType.LMESourceEODTradeStatistic, MessageCategory.Misc)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(MessageType.LMESourceEODTradeStatistic, MessageCategory.Misc, piMessageVersion, pbData)

    End Sub


#End Region

#Region "Methods"

    ''' <summary>
    ''' Only MDSource needs a value; the Int64 fields default to 0.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.MDSource = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMSWriter As MemoryStream = New MemoryStream
        Dim loWriter As BinaryWriter = New BinaryWriter(loMSWriter)
        'Write Data

        MsgLMESource.WriteLMEString(Me.MDSource, 2, loWriter)
        ' Each Int64 takes 8 bytes; this order must stay the same as the reads in
        ' ParseMessageBytes.
        MsgLMESource.WriteLMEInt64(Me.TimeOfEvent, loWriter)
        MsgLMESource.WriteLMEInt64(Me.OrderbookID, loWriter)
        MsgLMESource.WriteLMEInt64(Me.OpenPrice, loWriter)
        MsgLMESource.WriteLMEInt64(Me.HighPrice, loWriter)
        MsgLMESource.WriteLMEInt64(Me.LowPrice, loWriter)
        MsgLMESource.WriteLMEInt64(Me.ClosePrice, loWriter)

        Return loMSWriter.ToArray()
    End Function


    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loRdr As BinaryReader
        Dim loMs As MemoryStream

        loMs = New MemoryStream(pbData)
        loRdr = New BinaryReader(loMs)

        ' An all-zero source field reads back as "".
        Me.MDSource = MsgLMESource.ReadLMEString(loRdr, 2)
        Me.TimeOfEvent = MsgLMESource.ReadLMEInt64(loRdr)
        Me.OrderbookID = MsgLMESource.ReadLMEInt64(loRdr)
        Me.OpenPrice = MsgLMESource.ReadLMEInt64(loRdr)
        Me.HighPrice = MsgLMESource.ReadLMEInt64(loRdr)
        Me.LowPrice = MsgLMESource.ReadLMEInt64(loRdr)
        Me.ClosePrice = MsgLMESource.ReadLMEInt64(loRdr)

        loRdr.Close()
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As Xml.XmlDocument

        'Create the root node
        loDoc = New Xml.XmlDocument
        Dim loMain As Xml.XmlNode
        loMain = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        loDoc.AppendChild(loMain)

        'Save the attributes from the message
        If Me.SeqNum > 0 Then XMLUtil.SaveAttribute(loMain, "SeqNum", Me.SeqNum.ToString)
        ' An empty MDSource is still written as an attribute.
        XMLUtil.SaveAttribute(loMain, "MDSource", Me.MDSource)
        XMLUtil.SaveAttribute(loMain, "TimeOfEvent", Me.TimeOfEvent)
        XMLUtil.SaveAttribute(loMain, "OrderbookID", Me.OrderbookID)
        XMLUtil.SaveAttribute(loMain, "OpenPrice", Me.OpenPrice)
        XMLUtil.SaveAttribute(loMain, "HighPrice", Me.HighPrice)
        XMLUtil.SaveAttribute(loMain, "LowPrice", Me.LowPrice)
        XMLUtil.SaveAttribute(loMain, "ClosePrice", Me.ClosePrice)


        'Return the XML
        Return loMain.OuterXml

    End Function

#End Region


#Region "Properties"

#End Region
End Class
