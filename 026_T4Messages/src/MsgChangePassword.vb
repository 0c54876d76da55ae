''' <summary>
''' Carries a change of password and PIN as a sequence of length-prefixed UTF-8 strings, along with
''' an XML form and a byte form with the secrets masked. The four strings are written in a fixed
''' order. NewPIN was appended in version 2, so ParseMessageBytes reads it only when MessageVersion
''' is above 1. GetScrubbedBytes goes through the same parse and build path to produce bytes whose
''' secrets read as "***".
''' </summary>
Public Class MsgChangePassword
    Inherits Message

    Private Const mciMessageVersion As Short = 2
    Public UserID As String
    Public Password As String
    Public NewPassword As String
    Public NewPIN As String

#Region " Public Methods"
    Sub New()
        MyBase.New(MessageType.ChangePassword, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ChangePassword, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region " Message Parsing"
    Protected Overrides Sub InitMessageData()
        UserID = ""
        Password = ""
        NewPassword = ""
        NewPIN = ""
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New System.IO.MemoryStream
        Dim oBinaryWriter As New System.IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

        oBinaryWriter.Write(IfNull(UserID, ""))
        oBinaryWriter.Write(IfNull(Password, ""))
        oBinaryWriter.Write(IfNull(NewPassword, ""))
        oBinaryWriter.Write(IfNull(NewPIN, ""))

        Return oMemoryStream.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New System.IO.MemoryStream(pbData)
        Dim oBinaryReader As New System.IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        UserID = oBinaryReader.ReadString
        Password = oBinaryReader.ReadString
        NewPassword = oBinaryReader.ReadString
        ' A version 1 payload holds only three strings. For such a payload NewPIN is not read and
        ' keeps whatever value it already had.
        If MessageVersion > 1 Then
            NewPIN = oBinaryReader.ReadString
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim oMsgNode As Xml.XmlNode

        oMsgNode = oXmlDoc.CreateNode(System.Xml.XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXmlDoc.AppendChild(oMsgNode)

        XMLUtil.SaveAttribute(oMsgNode, "UserID", UserID)
        ' Password is always masked, even when empty. The new password and PIN show "" when unset
        ' and "***" otherwise, so the XML tells whether they were supplied without revealing them.
        XMLUtil.SaveAttribute(oMsgNode, "Password", "***")
        XMLUtil.SaveAttribute(oMsgNode, "NewPassword", IIf(String.IsNullOrEmpty(NewPassword), "", "***"))
        XMLUtil.SaveAttribute(oMsgNode, "NewPIN", IIf(String.IsNullOrEmpty(NewPIN), "", "***"))

        Return oMsgNode.OuterXml
    End Function

#End Region
    ''' <summary>
    ''' Parses pbData into a message of this type and version, masks each secret that is not blank,
    ''' and returns that message's bytes. Blank or whitespace-only secrets keep their value, so an
    ''' empty PIN stays empty rather than becoming "***".
    ''' </summary>
    Public Overrides Function GetScrubbedBytes(pbData() As Byte) As Byte()
        Dim cp As MsgChangePassword = GetMessageFromMessageType(MessageType, MessageVersion, pbData)

        If Not String.IsNullOrWhiteSpace(cp.Password) Then
            cp.Password = "***"
        End If

        If Not String.IsNullOrWhiteSpace(cp.NewPassword) Then
            cp.NewPassword = "***"
        End If

        If Not String.IsNullOrWhiteSpace(cp.NewPIN) Then
            cp.NewPIN = "***"
        End If

        cp.Unprepared()
        Return cp.Bytes
    End Function

End Class
