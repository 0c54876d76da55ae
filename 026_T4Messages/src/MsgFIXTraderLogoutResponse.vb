' Carries the response to a trader logout: ClientId, Username and Text, converted between
' tag=value bytes, per-tag parsing and XML. ICE and T4 write the same tags in the same order,
' ParseTag falls through to this class only when the base declines a tag, and BuildMessageXML
' writes all three fields.
Imports System.Text
Imports System.Xml
Imports T4.FIXUtil

Public Class MsgFIXTraderLogoutResponse
   Inherits MsgFIXBase

   Public ClientId As String
   Public Username As String
   Public Text As String

   Public Sub New()
      ' Logout responses use the Misc category.
      MyBase.New(MessageType.FIXTraderLogoutResponse, MessageCategory.Misc)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
      MyBase.New(MessageType.FIXTraderLogoutResponse, MessageCategory.Misc, piMessageVersion, pbData)
   End Sub

   Protected Overrides Sub InitMessageData()
      BaseInitMessageData()
      ClientId = ""
      Username = ""
      Text = ""
   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lsb As New StringBuilder()

      lsb.Append(BaseBuildMessage())
      ' Only ICE and T4 produce a body, and both produce ClientId, Username and Text in that
      ' order.
      Select Case MessageVersion
         Case FixMessageVersion.ICE
            AddTag(lsb, FixTags.ClientId, ClientId)
            AddTag(lsb, FixTags.Username, Username, False)
            AddTag(lsb, FixTags.Text, Text, False)
         Case FixMessageVersion.T4
            AddTag(lsb, FixTags.ClientId, ClientId)
            AddTag(lsb, FixTags.Username, Username, False)
            ' As with Username, Text passes False, while ClientId omits the flag.
            AddTag(lsb, FixTags.Text, Text, False)
      End Select
      Return Encoding.ASCII.GetBytes(lsb.ToString())
   End Function

   ''' <summary>
   ''' An unrecognised tag returns False with no field changed; a recognised one is stored as a raw
   ''' string.
   ''' </summary>
   Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
      If MyBase.ParseTag(piTag, psValue) Then
         Return True
      Else
         Select Case piTag
            Case FixTags.ClientId
               ClientId = psValue
            Case FixTags.Username
               Username = psValue
            Case FixTags.Text
               Text = psValue
            Case Else
               Return False
         End Select
         Return True
      End If
   End Function

   ''' <summary>
   ''' All three fields are written as attributes whatever MessageVersion is, after the base
   ''' attributes.
   ''' </summary>
   Protected Overrides Function BuildMessageXML() As String
      Dim lxmldom As New XmlDocument()
      Dim lmessagenode As XmlNode = lxmldom.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

      lxmldom.AppendChild(lmessagenode)

      SaveBaseAttributes(lmessagenode)

      XMLUtil.SaveAttribute(lmessagenode, "ClientId", ClientId, False)
      XMLUtil.SaveAttribute(lmessagenode, "Username", Username, False)
      XMLUtil.SaveAttribute(lmessagenode, "Text", Text, False)

      Return lmessagenode.OuterXml
   End Function

End Class
