''' <summary>
''' Holds the outcome of a password change: a UserID string followed by the LoginResult enum as a
''' 4-byte Int32, in the same order for both build and parse.
''' </summary>
Public Class MsgChangePasswordResponse
    Inherits Message

    Private Const mciMessageVersion As Short = 1
    Public UserID As String
    Public Details As String
    Public Result As LoginResult

#Region " Public Methods"
    Sub New()
        MyBase.New(MessageType.ChangePasswordResponse, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ChangePasswordResponse, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region " Message Parsing"
    ''' <summary>
    ''' Result is not set here and keeps its enum's zero value until assigned.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        UserID = ""
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New System.IO.MemoryStream
        Dim oBinaryWriter As New System.IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

        oBinaryWriter.Write(IfNull(UserID, ""))
        ' Result goes out as its numeric value and is read back by ReadInt32 and converted to
        ' LoginResult. New enum members therefore travel as numbers without a layout change.
        oBinaryWriter.Write(Convert.ToInt32(Result))

        Return oMemoryStream.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New System.IO.MemoryStream(pbData)
        Dim oBinaryReader As New System.IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        UserID = oBinaryReader.ReadString
        Result = oBinaryReader.ReadInt32
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim oMsgNode As Xml.XmlNode

        oMsgNode = oXmlDoc.CreateNode(System.Xml.XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXmlDoc.AppendChild(oMsgNode)

        XMLUtil.SaveAttribute(oMsgNode, "UserID", UserID)
        ' Unlike the binary form, the XML shows Result by its enum name rather than its number.
        XMLUtil.SaveAttribute(oMsgNode, "Result", Result.ToString)

        Return oMsgNode.OuterXml
    End Function

#End Region
End Class
