' Models the long form of a CFE PITCH reduce-size message: a time offset, an order ID and a 32-bit
' canceled quantity. The three fields are written to a byte payload, parsed back in the same
' order, and rendered as one XML element.
Imports System.IO
Imports System.Xml

<System.CLSCompliant(False)> _
<CFEPITCH.PITCHMessageType(37, MessageType.CFEPITCHReduceSizeLong)> _
Public Class MsgCFEPITCHReduceSizeLong
    Inherits MsgCFEPITCH

    Public TimeOffset As UInt32
    Public OrderID As UInt64
    ''' <summary>
    ''' A UInt32 here allows a cancellation of 100000, which is beyond the 65535 that the short
    ''' form's UInt16 can hold.
    ''' </summary>
    Public CanceledQuantity As UInt32

#Region " Construction "

    Public Sub New()
        MyBase.New(MessageType.CFEPITCHReduceSizeLong, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CFEPITCHReduceSizeLong, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Message Data Management "

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)

        ' Byte order of fields is TimeOffset, OrderID, CanceledQuantity, and ParseMessageBytes
        ' must keep it.
        WritePITCHUInt32(TimeOffset, oWriter)
        WritePITCHUInt64(OrderID, oWriter)
        WritePITCHUInt32(CanceledQuantity, oWriter)
        Return oStream.ToArray
    End Function

    ''' <summary>
    ''' Each read pulls the next field from the stream, so a change of type or order in
    ''' BuildMessageBytes must be made here too.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Using oReader As New BinaryReader(New MemoryStream(pbData))
            TimeOffset = ReadPITCHUInt32(oReader)
            OrderID = ReadPITCHUInt64(oReader)
            CanceledQuantity = ReadPITCHUInt32(oReader)
        End Using
    End Sub

    ''' <summary>
    ''' Builds one element named from MessageType with three attributes and returns its OuterXml.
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
