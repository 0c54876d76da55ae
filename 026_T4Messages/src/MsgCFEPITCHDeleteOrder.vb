' Carries the two fields of a delete-order record, TimeOffset then OrderID, and converts them to a
' payload, back from one, and to an XML element. BuildMessageBytes and ParseMessageBytes call
' matching PITCH helpers in the same order, which is all that keeps the two sides consistent.
' BuildMessageXML reports both fields as attributes of an element named after MessageType.
Imports System.IO

'Protocol Messages do NOT have a Version as they are version free.

''' <summary>
''' Delete Order
''' </summary>
''' <remarks></remarks>
<CLSCompliant(False)>
<CFEPITCH.PITCHMessageType(41, T4.Messages.MessageType.CFEPITCHDeleteOrder)>
Public Class MsgCFEPITCHDeleteOrder
    Inherits MsgCFEPITCH

    Public TimeOffset As UInt32
    Public OrderID As UInt64

#Region " Constructors "

    Public Sub New()

        MyBase.New(T4.Messages.MessageType.CFEPITCHDeleteOrder, T4.Messages.MessageCategory.Misc)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(T4.Messages.MessageType.CFEPITCHDeleteOrder, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

#End Region

    ''' <summary>
    ''' Both fields are numeric and start at zero, so nothing needs setting.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMsgStream As New MemoryStream
        Dim loStreamWriter As New BinaryWriter(loMsgStream)

        WritePITCHUInt32(TimeOffset, loStreamWriter)
        WritePITCHUInt64(OrderID, loStreamWriter)

        ' The payload holds just these two values, with nothing written after OrderID.
        Return loMsgStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        ' Any bytes after OrderID are left unread.
        Using loStreamReader As New BinaryReader(New MemoryStream(pbData))
            TimeOffset = ReadPITCHUInt32(loStreamReader)
            OrderID = ReadPITCHUInt64(loStreamReader)
        End Using

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXml As New Xml.XmlDocument
        Dim oMessageNode As Xml.XmlNode

        oMessageNode = oXml.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXml.AppendChild(oMessageNode)

        XMLUtil.SaveAttribute(oMessageNode, "TimeOffset", TimeOffset)
        XMLUtil.SaveAttribute(oMessageNode, "OrderID", OrderID)

        Return oMessageNode.OuterXml

    End Function

End Class
