''' <summary>
''' Carries a change to a user's simple sign-in methods on a device. The layout is two strings, then
''' two enum values as Int32, then BiometricPKey as a byte array with an Int32 length prefix. Build
''' and parse use the same order, and the XML shows the key in Base64.
''' </summary>
Public Class MsgChangeSSI
    Inherits Message

    Private Const mciMessageVersion As Short = 1
    Public UserID As String
    Public DeviceID As String
    Public RegisterSSIMethod As SimpleSignInMethod
    Public RemoveSSIMethod As SimpleSignInMethod
    Public BiometricPKey As Byte()

#Region " Public Methods"
    Sub New()
        MyBase.New(MessageType.ChangeSSI, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ChangeSSI, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region " Message Parsing"
    Protected Overrides Sub InitMessageData()
        UserID = ""
        DeviceID = ""
        RegisterSSIMethod = SimpleSignInMethod.None
        RemoveSSIMethod = SimpleSignInMethod.None
        ' Set to an empty array, not Nothing, because BuildMessageBytes reads BiometricPKey.Length
        ' and would fail on Nothing.
        BiometricPKey = {}
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New System.IO.MemoryStream
        Dim oBinaryWriter As New System.IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

        oBinaryWriter.Write(IfNull(UserID, ""))
        oBinaryWriter.Write(IfNull(DeviceID, ""))
        oBinaryWriter.Write(CInt(RegisterSSIMethod))
        oBinaryWriter.Write(CInt(RemoveSSIMethod))
        ' The length prefix tells the reader how many raw bytes follow. For example, a 65-byte key
        ' takes 4 + 65 = 69 bytes here, while the empty default takes only the 4-byte zero.
        oBinaryWriter.Write(BiometricPKey.Length)
        oBinaryWriter.Write(BiometricPKey, 0, BiometricPKey.Length)

        Return oMemoryStream.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New System.IO.MemoryStream(pbData)
        Dim oBinaryReader As New System.IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        UserID = oBinaryReader.ReadString
        DeviceID = oBinaryReader.ReadString
        RegisterSSIMethod = oBinaryReader.ReadInt32
        RemoveSSIMethod = oBinaryReader.ReadInt32

        Dim length As Integer = oBinaryReader.ReadInt32
        ' ReadBytes returns fewer bytes than length if the payload ends early, so a truncated
        ' message yields a shorter key instead of an error. A negative length makes it throw.
        BiometricPKey = oBinaryReader.ReadBytes(length)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim oMsgNode As Xml.XmlNode

        oMsgNode = oXmlDoc.CreateNode(System.Xml.XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXmlDoc.AppendChild(oMsgNode)

        XMLUtil.SaveAttribute(oMsgNode, "UserID", UserID)
        XMLUtil.SaveAttribute(oMsgNode, "DeviceID", DeviceID)
        XMLUtil.SaveAttribute(oMsgNode, "RegisterSSIMethod", CInt(RegisterSSIMethod))
        XMLUtil.SaveAttribute(oMsgNode, "RemoveSSIMethod", CInt(RemoveSSIMethod))
        XMLUtil.SaveAttribute(oMsgNode, "BiometricPKey", Convert.ToBase64String(BiometricPKey))

        Return oMsgNode.OuterXml
    End Function

#End Region
End Class
