''' <summary>
''' Reports the result of a simple sign-in change: UserID and DeviceID strings, then Result and
''' SSIMethods as 4-byte Int32 values, read back in the same order. The XML shows both enums by
''' name.
''' </summary>
Public Class MsgChangeSSIResponse
    Inherits Message

    Private Const mciMessageVersion As Short = 1
    Public UserID As String
    Public DeviceID As String
    Public Result As LoginResult
    Public SSIMethods As SimpleSignInMethod

#Region " Public Methods"
    Sub New()
        MyBase.New(MessageType.ChangeSSIResponse, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ChangeSSIResponse, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region " Message Parsing"
    ''' <summary>
    ''' Result and SSIMethods are not set here and keep the zero value of their enums until
    ''' assigned.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        UserID = ""
        DeviceID = ""
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New System.IO.MemoryStream
        Dim oBinaryWriter As New System.IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

        oBinaryWriter.Write(IfNull(UserID, ""))
        oBinaryWriter.Write(IfNull(DeviceID, ""))
        ' Convert.ToInt32 writes each enum's numeric value, and ParseMessageBytes converts the
        ' Int32 back. Sender and receiver must therefore agree on the enum numbering.
        oBinaryWriter.Write(Convert.ToInt32(Result))
        oBinaryWriter.Write(Convert.ToInt32(SSIMethods))

        Return oMemoryStream.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New System.IO.MemoryStream(pbData)
        Dim oBinaryReader As New System.IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        UserID = oBinaryReader.ReadString
        DeviceID = oBinaryReader.ReadString
        Result = oBinaryReader.ReadInt32
        SSIMethods = oBinaryReader.ReadInt32
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim oMsgNode As Xml.XmlNode

        oMsgNode = oXmlDoc.CreateNode(System.Xml.XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXmlDoc.AppendChild(oMsgNode)

        XMLUtil.SaveAttribute(oMsgNode, "UserID", UserID)
        XMLUtil.SaveAttribute(oMsgNode, "DeviceID", DeviceID)
        XMLUtil.SaveAttribute(oMsgNode, "Result", Result.ToString)
        ' ToString renders the enums by name, while the binary form carries only their numbers.
        XMLUtil.SaveAttribute(oMsgNode, "SSIMethods", SSIMethods.ToString)

        Return oMsgNode.OuterXml
    End Function

#End Region
End Class
