' Holds one short add-order record in six public fields and converts it to a byte payload, back
' from one, and to an XML element. BuildMessageBytes writes TimeOffset, OrderID, SideIndicator,
' Quantity, Symbol and Price through the inherited PITCH writers. ParseMessageBytes reads them
' back in that same order, so the two lists must change together or every field after the change
' is misread. BuildMessageXML reads the current field values and returns only the element's outer
' XML.
Imports System.IO

'Protocol Messages do NOT have a Version as they are version free.

''' <summary>
''' Add Order - Short
''' </summary>
''' <remarks></remarks>
<CLSCompliant(False)>
<CFEPITCH.PITCHMessageType(34, T4.Messages.MessageType.CFEPITCHAddOrderShort)>
Public Class MsgCFEPITCHAddOrderShort
    Inherits MsgCFEPITCH

    Public TimeOffset As UInt32
    Public OrderID As UInt64
    ''' <summary>
    ''' Passed to the PITCH string helpers with width 1 in both directions; Symbol uses width 6.
    ''' </summary>
    Public SideIndicator As String
    Public Quantity As UInt16
    Public Symbol As String
    ''' <summary>
    ''' Held as Int16, so Price spans -32768 to 32767, and this class applies no scaling to it.
    ''' </summary>
    Public Price As Int16

#Region " Constructors "

    Public Sub New()

        MyBase.New(T4.Messages.MessageType.CFEPITCHAddOrderShort, T4.Messages.MessageCategory.Misc)

    End Sub

    ''' <summary>
    ''' The version is passed on unchanged; none of this class's own methods read it.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(T4.Messages.MessageType.CFEPITCHAddOrderShort, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

#End Region

    ''' <summary>
    ''' Nothing is set here, so SideIndicator and Symbol stay Nothing until assigned or parsed.
    ''' </summary>
    Protected Overrides Sub InitMessageData()


    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMsgStream As New MemoryStream
        Dim loStreamWriter As New BinaryWriter(loMsgStream)

        WritePITCHUInt32(TimeOffset, loStreamWriter)
        WritePITCHUInt64(OrderID, loStreamWriter)
        WritePITCHString(SideIndicator, 1, loStreamWriter)
        WritePITCHUInt16(Quantity, loStreamWriter)
        WritePITCHString(Symbol, 6, loStreamWriter)
        WritePITCHInt16(Price, loStreamWriter)

        Return loMsgStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        ' Fields are read in exactly the order BuildMessageBytes writes them.
        Using loStreamReader As New BinaryReader(New MemoryStream(pbData))
            TimeOffset = ReadPITCHUInt32(loStreamReader)
            OrderID = ReadPITCHUInt64(loStreamReader)
            SideIndicator = ReadPITCHString(loStreamReader, 1)
            Quantity = ReadPITCHUInt16(loStreamReader)
            Symbol = ReadPITCHString(loStreamReader, 6)
            Price = ReadPITCHInt16(loStreamReader)
        End Using

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXml As New Xml.XmlDocument
        Dim oMessageNode As Xml.XmlNode

        ' The element is named after the MessageType value's text, so renaming that enum member
        ' changes the XML.
        oMessageNode = oXml.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXml.AppendChild(oMessageNode)

        XMLUtil.SaveAttribute(oMessageNode, "TimeOffset", TimeOffset)
        XMLUtil.SaveAttribute(oMessageNode, "OrderID", OrderID)
        XMLUtil.SaveAttribute(oMessageNode, "SideIndicator", SideIndicator)
        XMLUtil.SaveAttribute(oMessageNode, "Quantity", Quantity)
        XMLUtil.SaveAttribute(oMessageNode, "Symbol", Symbol)
        XMLUtil.SaveAttribute(oMessageNode, "Price", Price)

        Return oMessageNode.OuterXml

    End Function
End Class
