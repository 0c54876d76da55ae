' Models one CFE PITCH order-modify message with a time offset, an order ID, a quantity and a
' price. It turns those fields into a byte payload, reads them back from one, and renders them as
' a one-element XML string. BuildMessageBytes and ParseMessageBytes go through the four fields in
' the same order using matching write/read helpers, so any change to one must be mirrored in the
' other.
Imports System.IO
Imports System.Xml

<System.CLSCompliant(False)> _
<CFEPITCH.PITCHMessageType(39, MessageType.CFEPITCHModifyOrderLong)> _
Public Class MsgCFEPITCHModifyOrderLong
    Inherits MsgCFEPITCH

    ''' <summary>
    ''' Quantity and Price use 32- and 64-bit types, so a quantity of 70000 fits here even though it
    ''' is above the 65535 ceiling of a UInt16 field; these unsigned public fields are not
    ''' CLS-compliant types.
    ''' </summary>
    Public TimeOffset As UInt32
    Public OrderID As UInt64
    Public Quantity As UInt32
    Public Price As Int64

#Region " Construction "

    Public Sub New()
        MyBase.New(MessageType.CFEPITCHModifyOrderLong, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CFEPITCHModifyOrderLong, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Message Data Management "

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)

        ' Field order on the wire is TimeOffset, OrderID, Quantity, Price, and ParseMessageBytes
        ' reads in exactly this order.
        WritePITCHUInt32(TimeOffset, oWriter)
        WritePITCHUInt64(OrderID, oWriter)
        WritePITCHUInt32(Quantity, oWriter)
        WritePITCHInt64(Price, oWriter)
        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Using oReader As New BinaryReader(New MemoryStream(pbData))
            TimeOffset = ReadPITCHUInt32(oReader)
            OrderID = ReadPITCHUInt64(oReader)
            Quantity = ReadPITCHUInt32(oReader)
            Price = ReadPITCHInt64(oReader)
        End Using
    End Sub

    ''' <summary>
    ''' The XmlDocument only creates the node: the result is a single element named after the
    ''' MessageType enum value, with one attribute per field.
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
