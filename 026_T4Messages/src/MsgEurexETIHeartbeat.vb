' Represents a heartbeat message that carries no fields, so its binary form and its XML trace are
' both empty for every message version.
Imports T4.GenUtil
Imports System.Xml
Imports System.IO
Imports Newtonsoft.Json

<CLSCompliant(False)> _
Public Class MsgEurexETIHeartbeat
    Inherits MsgEurexETIBase

#Region " Message Data Enums "

#End Region

#Region " Member Variables "

#End Region

    Public Sub New()
        MyBase.New(MessageType.EurexETIHeartbeat, MessageCategory.Misc)
    End Sub

    Public Sub New( _
        ByVal piMessageVersion As Int16, _
        ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIHeartbeat, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMs As New System.IO.MemoryStream()
        ' Nothing is written, so the method always returns a zero-length array.
        Dim oBw As New System.IO.BinaryWriter(oMs, System.Text.Encoding.UTF8)

        Return oMs.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMs As New System.IO.MemoryStream(pbData)
        ' No data is read and no field is set, so any bytes passed in are ignored.
        Dim oBr As New System.IO.BinaryReader(oMs, System.Text.Encoding.UTF8)

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument
        Dim oRoot As XmlNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oRoot)

        ' Unlike the heartbeat notification, no header is traced, so the result is a bare element
        ' named after the message type.
        Return oRoot.OuterXml()
    End Function

End Class
