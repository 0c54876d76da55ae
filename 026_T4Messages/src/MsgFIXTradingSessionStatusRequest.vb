' Requests trading session status with a request ID and a subscription type. Only the NADEX layout
' adds these two tags to the base header. ParseTag reads both back by number, and BuildMessageXML
' writes them as attributes.
Imports System.Text
Imports System.Xml
Imports T4.FIXUtil

Public Class MsgFIXTradingSessionStatusRequest
   Inherits MsgFIXBase

   Public TradSesReqID As String
   Public SubscriptionRequestType As String

   Public Sub New()
      ' Unlike the login messages, session status requests use the Depth category.
      MyBase.New(MessageType.FIXTradingSessionStatusRequest, MessageCategory.Depth)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
      MyBase.New(MessageType.FIXTradingSessionStatusRequest, MessageCategory.Depth, piMessageVersion, pbData)
   End Sub

   Protected Overrides Sub InitMessageData()
      BaseInitMessageData()
      TradSesReqID = ""
      SubscriptionRequestType = ""
   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lsb As New StringBuilder()

      lsb.Append(BaseBuildMessage())
      ' Any version other than NADEX yields a message with only the base header.
      Select Case MessageVersion
         Case FixMessageVersion.NADEX
            ' The tag numbers are string literals here; ParseTag matches the same numbers as the
            ' integers 335 and 263.
            AddTag(lsb, "335", TradSesReqID, False)
            AddTag(lsb, "263", SubscriptionRequestType, False)
      End Select
      Return Encoding.ASCII.GetBytes(lsb.ToString())
   End Function

   Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
      If MyBase.ParseTag(piTag, psValue) Then
         Return True
      Else
         ' Both tags are accepted whatever MessageVersion is; other tags return False.
         Select Case piTag
            Case 263
               SubscriptionRequestType = psValue
            Case 335
               TradSesReqID = psValue
            Case Else
               Return False
         End Select
         Return True
      End If
   End Function

   Protected Overrides Function BuildMessageXML() As String
      Dim lxmldom As New XmlDocument()
      Dim lmessagenode As XmlNode = lxmldom.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")

      lxmldom.AppendChild(lmessagenode)

      SaveBaseAttributes(lmessagenode)

      ' Unlike the other messages, these SaveAttribute calls omit the False argument, so XMLUtil's
      ' default for that parameter applies.
      XMLUtil.SaveAttribute(lmessagenode, "TradSesReqID", TradSesReqID)
      XMLUtil.SaveAttribute(lmessagenode, "SubscriptionRequestType", SubscriptionRequestType)

      Return lmessagenode.OuterXml
   End Function

End Class
