' Represents a trader logout naming a ClientId and Username, converted between tag=value bytes and
' XML like the other FIX messages. ICE and T4 share one two-tag body, ParseTag stores either tag
' after the base declines it, and BuildMessageXML writes both fields as attributes.
Imports System.Text
Imports System.Xml
Imports T4.FIXUtil

Public Class MsgFIXTraderLogout
   Inherits MsgFIXBase

   Public ClientId As String
   Public Username As String

   Public Sub New()
      MyBase.New(MessageType.FIXTraderLogout, MessageCategory.Misc)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
      MyBase.New(MessageType.FIXTraderLogout, MessageCategory.Misc, piMessageVersion, pbData)
   End Sub

   Protected Overrides Sub InitMessageData()
      BaseInitMessageData()
      ClientId = ""
      Username = ""
   End Sub

   ''' <summary>
   ''' The header comes from BaseBuildMessage, then ClientId and Username are appended for ICE or T4
   ''' and the text is ASCII-encoded.
   ''' </summary>
   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lsb As New StringBuilder()

      lsb.Append(BaseBuildMessage())
      ' The two branches are identical; any other version sends only the header.
      Select Case MessageVersion
         Case FixMessageVersion.ICE
            AddTag(lsb, FixTags.ClientId, ClientId)
            AddTag(lsb, FixTags.Username, Username, False)
         Case FixMessageVersion.T4
            AddTag(lsb, FixTags.ClientId, ClientId)
            AddTag(lsb, FixTags.Username, Username, False)
      End Select
      Return Encoding.ASCII.GetBytes(lsb.ToString())
   End Function

   ''' <summary>
   ''' Returns True for base tags and for the two tags below; any other tag returns False and leaves
   ''' both fields untouched.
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
            Case Else
               Return False
         End Select
         Return True
      End If
   End Function

   ''' <summary>
   ''' Produces one element named after MessageType holding the base attributes and both fields,
   ''' with no XML declaration.
   ''' </summary>
   Protected Overrides Function BuildMessageXML() As String
      Dim lxmldom As New XmlDocument()
      Dim lmessagenode As XmlNode = lxmldom.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

      lxmldom.AppendChild(lmessagenode)

      SaveBaseAttributes(lmessagenode)

      XMLUtil.SaveAttribute(lmessagenode, "ClientId", ClientId, False)
      XMLUtil.SaveAttribute(lmessagenode, "Username", Username, False)

      Return lmessagenode.OuterXml
   End Function

End Class
