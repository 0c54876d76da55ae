' Holds one long-form PITCH add-order message and converts it between its fields, a fixed body of
' 31 bytes when the text is ASCII, and XML. BuildMessageBytes and ParseMessageBytes call the
' MsgCFEPITCH helpers in the same order. That order is a 4-byte time offset, 8-byte order ID,
' 1-character side, 4-byte quantity, 6-character symbol and 8-byte price.
Imports System.IO
Imports System.Xml

<System.CLSCompliant(False)> _
<CFEPITCH.PITCHMessageTypeAttribute(33, MessageType.CFEPITCHAddOrderLong)> _
Public Class MsgCFEPITCHAddOrderLong
    Inherits MsgCFEPITCH

    Public TimeOffset As UInt32
    Public OrderID As UInt64
    Public SideIndicator As String
    Public Quantity As UInt32
    Public Symbol As String
    Public Price As Int64

    Public Sub New()
        MyBase.New(Messages.MessageType.CFEPITCHAddOrderLong, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(Messages.MessageType.CFEPITCHAddOrderLong, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Fields keep their type defaults, so SideIndicator and Symbol stay Nothing until set and must
    ''' be assigned before BuildMessageBytes, which pads or truncates them.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' Do nothing for now
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim mstrm As New MemoryStream
        Dim writer As New BinaryWriter(mstrm)

        WritePITCHUInt32(Me.TimeOffset, writer)
        WritePITCHUInt64(Me.OrderID, writer)
        WritePITCHString(Me.SideIndicator, 1, writer)
        WritePITCHUInt32(Me.Quantity, writer)
        WritePITCHString(Me.Symbol, 6, writer)
        WritePITCHInt64(Me.Price, writer)

        Return mstrm.ToArray
    End Function

    ''' <summary>
    ''' Strings come back trimmed, so a symbol "AB" written padded to six characters is read as
    ''' "AB"; a body shorter than the layout ends in an exception from the reader.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Using reader As New BinaryReader(New MemoryStream(pbData))
            Me.TimeOffset = MsgCFEPITCH.ReadPITCHUInt32(reader)
            Me.OrderID = MsgCFEPITCH.ReadPITCHUInt64(reader)
            Me.SideIndicator = MsgCFEPITCH.ReadPITCHString(reader, 1)
            Me.Quantity = MsgCFEPITCH.ReadPITCHUInt32(reader)
            Me.Symbol = MsgCFEPITCH.ReadPITCHString(reader, 6)
            Me.Price = MsgCFEPITCH.ReadPITCHInt64(reader)
        End Using
    End Sub

    ''' <summary>
    ''' Writes each field as an attribute named after its member, on one element named after the
    ''' message type.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument()
        Dim xmlMessage As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDoc.AppendChild(xmlMessage)

        'TimeOffset
        XMLUtil.SaveAttribute(xmlMessage, NameOf(Me.TimeOffset), Me.TimeOffset)

        'OrderID
        XMLUtil.SaveAttribute(xmlMessage, NameOf(Me.OrderID), Me.OrderID)

        'SideIndicator
        XMLUtil.SaveAttribute(xmlMessage, NameOf(Me.SideIndicator), Me.SideIndicator)

        'Quantity
        XMLUtil.SaveAttribute(xmlMessage, NameOf(Me.Quantity), Me.Quantity)

        'Symbol
        XMLUtil.SaveAttribute(xmlMessage, NameOf(Me.Symbol), Me.Symbol)

        'Price
        XMLUtil.SaveAttribute(xmlMessage, NameOf(Me.Price), Me.Price)

        Return xmlMessage.OuterXml
    End Function
End Class
