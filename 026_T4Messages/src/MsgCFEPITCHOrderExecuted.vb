' Models a CFE PITCH order-executed message: time offset, order ID, executed quantity, execution
' ID and a one-width trade condition. BuildMessageBytes writes the five fields in sequence and
' ParseMessageBytes reads them back in that same sequence. BuildMessageXML renders them as
' attributes of one element named after the message type. The trade condition is the last field on
' the wire, and its width of 1 is given separately on each side.
Imports System.IO
Imports System.Xml

<System.CLSCompliant(False)> _
<CFEPITCH.PITCHMessageType(35, MessageType.CFEPITCHOrderExecuted)> _
Public Class MsgCFEPITCHOrderExecuted
    Inherits MsgCFEPITCH

    Public TimeOffset As UInt32
    Public OrderID As UInt64
    ''' <summary>
    ''' ExecutedQuantity is the only quantity carried; this message has no remaining-quantity or
    ''' price field.
    ''' </summary>
    Public ExecutedQuantity As UInt32
    Public ExecutionID As UInt64
    Public TradeCondition As String

#Region " Construction "

    Public Sub New()
        MyBase.New(MessageType.CFEPITCHOrderExecuted, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CFEPITCHOrderExecuted, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Message Data Management "

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)

        WritePITCHUInt32(TimeOffset, oWriter)
        WritePITCHUInt64(OrderID, oWriter)
        WritePITCHUInt32(ExecutedQuantity, oWriter)
        WritePITCHUInt64(ExecutionID, oWriter)
        ' TradeCondition is written with width 1; the matching read also passes 1, and both must
        ' change together if the field width ever changes.
        WritePITCHString(TradeCondition, 1, oWriter)
        Return oStream.ToArray
    End Function

    ''' <summary>
    ''' Reads TimeOffset, OrderID, ExecutedQuantity, ExecutionID and TradeCondition in that order
    ''' from a stream over pbData, overwriting all five fields.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Using oReader As New BinaryReader(New MemoryStream(pbData))
            TimeOffset = ReadPITCHUInt32(oReader)
            OrderID = ReadPITCHUInt64(oReader)
            ExecutedQuantity = ReadPITCHUInt32(oReader)
            ExecutionID = ReadPITCHUInt64(oReader)
            TradeCondition = ReadPITCHString(oReader, 1)
        End Using
    End Sub

    ''' <summary>
    ''' Returns one element whose name is the MessageType enum text, with five attributes that
    ''' mirror the byte fields.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As XmlDocument = New XmlDocument()
        Dim oEntry As XmlNode

        oEntry = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oEntry)

        XMLUtil.SaveAttribute(oEntry, "TimeOffset", TimeOffset)
        XMLUtil.SaveAttribute(oEntry, "OrderID", OrderID)
        XMLUtil.SaveAttribute(oEntry, "ExecutedQuantity", ExecutedQuantity)
        XMLUtil.SaveAttribute(oEntry, "ExecutionID", ExecutionID)
        XMLUtil.SaveAttribute(oEntry, "TradeCondition", TradeCondition)

        Return oEntry.OuterXml
    End Function

#End Region

End Class
