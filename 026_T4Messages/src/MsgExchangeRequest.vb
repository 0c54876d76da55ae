' Carries a client request for exchange information on behalf of a user, under the Depth category.
' At version 2 the body is a single short string holding UserID. Version-1 payloads have no body
' and parse to an empty UserID. The XML form shows the same single attribute.
Option Explicit On
Option Strict On

''' <summary>
''' Client (Application) to API - Request for exchange information
''' </summary>
Public Class MsgExchangeRequest
    Inherits Message

#Region "constants"
    Private Const mciMessageVersion As Short = 2
#End Region

#Region " Declarations "

    Public UserID As String

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.ExchangeRequest, T4.Messages.MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.ExchangeRequest, T4.Messages.MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
    End Sub

#End Region

#Region " Property Data Storage "

    Protected Overrides Sub InitMessageData()

        ' Starts empty, the same value a version-1 payload parses to.
        UserID = ""

    End Sub

#End Region

#Region " Message Data Handling "

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMS As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)

        ' The current layout is written whatever MessageVersion holds, so the body is never empty.
        WriteShortString(oWriter, UserID)

        Return oMS.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        ' This function should be called from the message constructor

        Dim oMS As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMS, System.Text.Encoding.UTF8)

        ' The version-1 branch never reads the stream, so any bytes such a payload carries are
        ' ignored.
        If MessageVersion > 1 Then UserID = ReadShortString(oReader) Else UserID = ""

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New System.Xml.XmlDocument
        Dim oNode As System.Xml.XmlNode

        oNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "UserID", UserID)

        Return oNode.OuterXml

    End Function

#End Region

End Class
