''' <summary>
''' Carries a two-factor authentication exchange as a versioned binary payload, with an XML form for
''' display. BuildMessageBytes always writes the full current layout, with fields added in later
''' versions appended after the older ones. ParseMessageBytes reads the fixed leading fields, then
''' checks MessageVersion before each newer field and falls back to defaults for older senders. Both
''' methods must keep the same field order, because the reader has no field markers to resync on.
''' </summary>
Public Class Msg2FactorAuthentication
    Inherits Message

    ''' <summary>
    ''' Written by the parameterless constructor. ParseMessageBytes gates fields on versions 2 and
    ''' 3, so any new field appended to the layout needs a higher value here and a matching version
    ''' check there.
    ''' </summary>
    Private Const mciMessageVersion As Short = 3
    Public DeliveryMethod As TwoFactorAuthTokenDeliveryMethod
    Public Request As TwoFactorRequest
    Public RequestType As TwoFactorTokenRequestType
    Public AuthorizationToken As String
    Public AuthorizationType As TwoFactorAuthorizationType
    Public UserID As String

#Region " Public Methods"
    Sub New()
        MyBase.New(MessageType.TwoFactorAuthentication, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.TwoFactorAuthentication, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub
#End Region
#Region " Message Parsing"
    Protected Overrides Sub InitMessageData()
        AuthorizationToken = ""
        UserID = ""
    End Sub
    ''' <summary>
    ''' Enums are written as 4-byte Int32 values and the token as a length-prefixed UTF-8 string.
    ''' The order here is the wire order that ParseMessageBytes depends on.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New System.IO.MemoryStream
        Dim oBinaryWriter As New System.IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

        'Delivery Options
        oBinaryWriter.Write(CInt(DeliveryMethod))
        oBinaryWriter.Write(CInt(RequestType))
        oBinaryWriter.Write(IfNull(AuthorizationToken, ""))
        oBinaryWriter.Write(CInt(AuthorizationType))

        ' version 2 - include 'current user ID' if chilling 2FA needed for a user other than current user
        WriteShortString(oBinaryWriter, UserID)

        ' version 3 - Request 2fa check for various flows: login, set chilling, disable 2fa)
        oBinaryWriter.Write(CInt(Request))

        Return oMemoryStream.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New System.IO.MemoryStream(pbData)
        Dim oBinaryReader As New System.IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        'Delivery Options
        DeliveryMethod = oBinaryReader.ReadInt32
        RequestType = oBinaryReader.ReadInt32
        AuthorizationToken = oBinaryReader.ReadString
        AuthorizationType = oBinaryReader.ReadInt32

        ' A version 1 payload ends after AuthorizationType, so UserID is read only from version 2
        ' up. For example, a version 1 message leaves UserID empty and Request at
        ' TwoFARequestCheck.
        If MessageVersion > 1 Then
            UserID = ReadShortString(oBinaryReader)

        Else
            UserID = ""
        End If


        If MessageVersion > 2 Then
            Request = oBinaryReader.ReadInt32
        Else
            'back compat, request flag ensures transition from auto-enable to token request.
            Request = TwoFactorRequest.TwoFARequestCheck
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim oMsgNode As Xml.XmlNode

        oMsgNode = oXmlDoc.CreateNode(System.Xml.XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXmlDoc.AppendChild(oMsgNode)

        XMLUtil.SaveAttribute(oMsgNode, "DeliveryMethod", CInt(DeliveryMethod))
        XMLUtil.SaveAttribute(oMsgNode, "Request", CInt(Request))
        XMLUtil.SaveAttribute(oMsgNode, "RequestType", CInt(RequestType))
        ' The token is replaced with a fixed mask, so its value never appears in the XML output.
        XMLUtil.SaveAttribute(oMsgNode, "AuthorizationToken", "***")
        XMLUtil.SaveAttribute(oMsgNode, "AuthorizationType", CInt(AuthorizationType))
        XMLUtil.SaveAttribute(oMsgNode, "UserID", UserID)

        Return oMsgNode.OuterXml
    End Function
#End Region
End Class
