' Models the short form of a CFE PITCH reduce-size message: a time offset, an order ID and a
' 16-bit canceled quantity. The fields are written to a byte payload, parsed back in the same
' order, and rendered as one XML element. The short and long forms differ only in the width of the
' canceled quantity.
Imports System.IO
Imports System.Xml

<System.CLSCompliant(False)> _
<CFEPITCH.PITCHMessageType(38, MessageType.CFEPITCHReduceSizeShort)> _
Public Class MsgCFEPITCHReduceSizeShort
    Inherits MsgCFEPITCH

    Public TimeOffset As UInt32
    Public OrderID As UInt64
    ''' <summary>
    ''' CanceledQuantity ranges from 0 to 65535, so a cancellation of 70000 cannot be represented in
    ''' this message.
    ''' </summary>
    Public CanceledQuantity As UInt16

#Region " Construction "

    Public Sub New()
        MyBase.New(MessageType.CFEPITCHReduceSizeShort, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CFEPITCHReduceSizeShort, MessageCategory.Misc, piMessageVersion, pbData)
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
        ' The 16-bit writer here pairs with the 16-bit reader in ParseMessageBytes; both must
        ' change together.
        WritePITCHUInt16(CanceledQuantity, oWriter)
        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Reads from a new stream over pbData in the order TimeOffset, OrderID, CanceledQuantity.
        Using oReader As New BinaryReader(New MemoryStream(pbData))
            TimeOffset = ReadPITCHUInt32(oReader)
            OrderID = ReadPITCHUInt64(oReader)
            CanceledQuantity = ReadPITCHUInt16(oReader)
        End Using
    End Sub

    ''' <summary>
    ''' Returns one element named after the MessageType enum value, with an attribute for each of
    ''' the three fields.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As XmlDocument = New XmlDocument()
        Dim oEntry As XmlNode

        oEntry = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oEntry)

        XMLUtil.SaveAttribute(oEntry, "TimeOffset", TimeOffset)
        XMLUtil.SaveAttribute(oEntry, "OrderID", OrderID)
        XMLUtil.SaveAttribute(oEntry, "CanceledQuantity", CanceledQuantity)

        Return oEntry.OuterXml
    End Function

#End Region

End Class
