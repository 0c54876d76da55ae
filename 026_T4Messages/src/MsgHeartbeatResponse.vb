' Heartbeat response message that carries a timestamp and a CPU usage figure. BuildMessageBytes
' and ParseMessageBytes define the binary layout together and must keep the same field order.
' BuildMessageXML renders the same two values as attributes of one element.
Imports System.IO

Public Class MsgHeartbeatResponse
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public TimeStamp As Long
    Public CPUUsage As Integer

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.HeartbeatResponse, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Passes both the received version and this class's current version to the base, together with
    ''' the raw payload.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.HeartbeatResponse, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub

#End Region

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As MemoryStream = New MemoryStream
        Dim oBW As BinaryWriter = New BinaryWriter(oMS, System.Text.Encoding.UTF8)

        ' Layout is an 8-byte Int64 followed by a 4-byte Int32, so 12 bytes in total.
        oBW.Write(TimeStamp)
        oBW.Write(CPUUsage)

        Return oMS.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMS As New MemoryStream(pbData)
        Dim oBR As New BinaryReader(oMS, System.Text.Encoding.UTF8)

        ' Reads in write order, so a payload shorter than 12 bytes raises EndOfStreamException.
        TimeStamp = oBR.ReadInt64()
        CPUUsage = oBR.ReadInt32()
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim xmlNode As System.Xml.XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDoc.AppendChild(xmlNode)

        XMLUtil.SaveAttribute(xmlNode, "TimeStamp", TimeStamp.ToString())
        XMLUtil.SaveAttribute(xmlNode, "CPUUsage", CPUUsage.ToString())

        Return xmlNode.OuterXml
    End Function

End Class
