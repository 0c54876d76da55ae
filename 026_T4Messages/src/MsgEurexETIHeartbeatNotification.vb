' Handles a heartbeat notification whose only content is the notification header. Building,
' parsing and XML tracing each call the base class header routines. All the listed message
' versions share this one-step layout.
Imports T4.GenUtil
Imports System.Xml
Imports System.IO
Imports Newtonsoft.Json

<CLSCompliant(False)> _
Public Class MsgEurexETIHeartbeatNotification
    Inherits MsgEurexETIBase

#Region " Message Data Enums "

#End Region

#Region " Member Variables "

#End Region

    Public Sub New()
        MyBase.New(MessageType.EurexETIHeartbeatNotification, MessageCategory.Misc)
    End Sub

    Public Sub New( _
        ByVal piMessageVersion As Int16, _
        ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIHeartbeatNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMs As New System.IO.MemoryStream()
        Dim oBw As New System.IO.BinaryWriter(oMs, System.Text.Encoding.UTF8)

        ' Version 1 and the listed later versions write the same header. Any other version writes
        ' nothing and yields an empty array.
        Select Case Me.MessageVersion
            Case 1
                WriteNotifHeader(oBw)
                Exit Select
            Case 2, 25, 30, 40, 50, 60 To 61, 70 To 71, 80 To 81, 90 To 91, 100 To 101, 110 To 111, 120 To 121, 130 To 131, 140 To 140
                WriteNotifHeader(oBw)
                Exit Select
        End Select

        Return oMs.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMs As New System.IO.MemoryStream(pbData)
        Dim oBr As New System.IO.BinaryReader(oMs, System.Text.Encoding.UTF8)

        ' For a version outside both cases, the header is not read from pbData at all.
        Select Case Me.MessageVersion
            Case 1
                ReadNotifHeader(oBr)
                Exit Select
            Case 2, 25, 30, 40, 50, 60 To 61, 70 To 71, 80 To 81, 90 To 91, 100 To 101, 110 To 111, 120 To 121, 130 To 131, 140 To 140
                ReadNotifHeader(oBr)
                Exit Select
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument
        Dim oRoot As XmlNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oRoot)

        ' Only the header goes into the trace, because this message has no fields of its own.
        TraceNotifHeader(oRoot)

        Return oRoot.OuterXml()
    End Function

End Class
