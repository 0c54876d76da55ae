' Models the compact variant of the CFE PITCH order-modify message. Quantity and Price are 16-bit
' here, while the other fields match the long form. The fields are serialized to a byte payload,
' parsed back in the same order, and shown as a one-element XML string. The write and read helper
' for each field must use the same width, or every later field is misaligned.
Imports System.IO
Imports System.Xml

<System.CLSCompliant(False)> _
<CFEPITCH.PITCHMessageType(40, MessageType.CFEPITCHModifyOrderShort)> _
Public Class MsgCFEPITCHModifyOrderShort
    Inherits MsgCFEPITCH

    Public TimeOffset As UInt32
    Public OrderID As UInt64
    ''' <summary>
    ''' Quantity holds 0 to 65535 and Price holds -32768 to 32767; a quantity of 70000 or a price of
    ''' 40000 cannot be stored in this message and needs one with wider fields.
    ''' </summary>
    Public Quantity As UInt16
    Public Price As Int16

#Region " Construction "

    Public Sub New()
        MyBase.New(MessageType.CFEPITCHModifyOrderShort, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CFEPITCHModifyOrderShort, MessageCategory.Misc, piMessageVersion, pbData)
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
        ' The 16-bit writers here must pair with the 16-bit readers in ParseMessageBytes; using a
        ' 32-bit helper on only one side shifts the stream for anything that follows.
        WritePITCHUInt16(Quantity, oWriter)
        WritePITCHInt16(Price, oWriter)
        Return oStream.ToArray
    End Function

    ''' <summary>
    ''' Reads sequentially from a fresh stream over pbData, so field order alone decides which bytes
    ''' land in which field.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Using oReader As New BinaryReader(New MemoryStream(pbData))
            TimeOffset = ReadPITCHUInt32(oReader)
            OrderID = ReadPITCHUInt64(oReader)
            Quantity = ReadPITCHUInt16(oReader)
            Price = ReadPITCHInt16(oReader)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a single element named after the MessageType enum value and returns its OuterXml, one
    ''' attribute per field.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As XmlDocument = New XmlDocument()
        Dim oEntry As XmlNode

        oEntry = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oEntry)

        XMLUtil.SaveAttribute(oEntry, "TimeOffset", TimeOffset)
        XMLUtil.SaveAttribute(oEntry, "OrderID", OrderID)
        XMLUtil.SaveAttribute(oEntry, "Quantity", Quantity)
        XMLUtil.SaveAttribute(oEntry, "Price", Price)

        Return oEntry.OuterXml
    End Function

#End Region

End Class
