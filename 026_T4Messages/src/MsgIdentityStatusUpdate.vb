''' <summary>
''' Carries a change in a user's identity status: UserID, status and result enums, a Level string
''' and a reject reason. Enum values go through the Write7BitInt and Read7BitInt helpers, and
''' strings are length-prefixed UTF-8, all written and read in one fixed order. ParseMessageBytes
''' reads every field regardless of MessageVersion, so both versions share one layout as far as this
''' code is concerned.
''' </summary>
Public Class MsgIdentityStatusUpdate
    Inherits Message

    Private Const mciMessageVersion As Short = 2
    Public UserID As String
    Public IdentityStatus As IdentityStatus
    Public IdentityResult As IdentityResult
    Public Level As String
    Public RejectReason As LiveAccountRejectReason

#Region " Public Methods"
    Sub New()
        MyBase.New(MessageType.IdentityStatusUpdate, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.IdentityStatusUpdate, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub
#End Region

#Region " Message Parsing"
    ''' <summary>
    ''' Gives each field a writable default. BuildMessageBytes writes UserID and Level without
    ''' substituting anything for null, and BinaryWriter.Write(String) throws on Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        UserID = ""
        IdentityStatus = 0
        IdentityResult = 0
        Level = ""
        RejectReason = 0
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oBinaryWriter As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

        oBinaryWriter.Write(UserID)
        ' Each enum is cast to Integer before Write7BitInt and assigned back from Read7BitInt in
        ' ParseMessageBytes. The numbering of these enums is therefore part of the wire format.
        Write7BitInt(oBinaryWriter, CInt(IdentityStatus))
        Write7BitInt(oBinaryWriter, CInt(IdentityResult))
        oBinaryWriter.Write(Level)
        Write7BitInt(oBinaryWriter, CInt(RejectReason))

        Return oMemoryStream.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New IO.MemoryStream(pbData)
        Dim oBinaryReader As New IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        UserID = oBinaryReader.ReadString
        IdentityStatus = Read7BitInt(oBinaryReader)
        IdentityResult = Read7BitInt(oBinaryReader)
        Level = oBinaryReader.ReadString
        RejectReason = Read7BitInt(oBinaryReader)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim oMsgNode As Xml.XmlNode

        oMsgNode = oXmlDoc.CreateNode(System.Xml.XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXmlDoc.AppendChild(oMsgNode)

        XMLUtil.SaveAttribute(oMsgNode, "UserID", UserID)
        XMLUtil.SaveAttribute(oMsgNode, "IdentityStatus", CInt(IdentityStatus))
        XMLUtil.SaveAttribute(oMsgNode, "IdentityResult", CInt(IdentityResult))
        ' The XML names this attribute CurrentLevel, not Level.
        XMLUtil.SaveAttribute(oMsgNode, "CurrentLevel", Level)
        XMLUtil.SaveAttribute(oMsgNode, "RejectReason", CInt(RejectReason))

        Return oMsgNode.OuterXml
    End Function

#End Region
End Class
