' Requests that an account be imported, identified by a request ID, an account ID and, from
' version 2, a firm ID. All three are written with the Message short-string helper in a fixed
' order. The parser uppercases each value as it reads it.
Option Strict On
Option Explicit On

''' <summary>
''' client & API.
''' This message is used to import a new account. It immediately becomes managed.
''' Transmitted by a client to the server 
''' Value will be returned in a MsgAdminAccountResult
''' </summary>
Public Class MsgAccountImport
    Inherits Message

    ' 1 initial version, RequestID,AccountID
    ' 2 Added FirmID
    Private Const mciMessageVersion As Short = 2

    Public RequestID As String
    Public AccountID As String
    Public FirmID As String

    Public Sub New()
        MyBase.New(MessageType.AccountImport, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.AccountImport, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' Each new instance gets a fresh GUID string as its default request ID.
        RequestID = Guid.NewGuid.ToString
        AccountID = ""
        FirmID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oBuffer As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oBuffer, System.Text.Encoding.UTF8)

        WriteShortString(oWriter, RequestID)
        WriteShortString(oWriter, AccountID)
        WriteShortString(oWriter, FirmID)

        Return oBuffer.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oBuffer As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oBuffer, System.Text.Encoding.UTF8)

        ' RequestID is uppercased too. A default GUID is sent in the lowercase form Guid.ToString
        ' produces and comes back with its hex letters uppercased, so request IDs must be compared
        ' without regard to case.
        RequestID = ReadShortString(oReader).ToUpper
        AccountID = ReadShortString(oReader).ToUpper
        ' Version-1 payloads end after AccountID, so FirmID becomes empty.
        If MessageVersion > 1 Then
            FirmID = ReadShortString(oReader).ToUpper
        Else
            FirmID = ""
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oStartDoc As New Xml.XmlDocument
        Dim oNode As Xml.XmlNode

        oNode = oStartDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oStartDoc.AppendChild(oNode)
        XMLUtil.SaveAttribute(oNode, "RequestID", RequestID)
        XMLUtil.SaveAttribute(oNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(oNode, "FirmID", FirmID)

        Return oNode.OuterXml
    End Function

End Class
