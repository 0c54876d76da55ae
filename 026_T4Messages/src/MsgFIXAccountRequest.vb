' Carries an account request: an Account and a SubscriptionRequestType. The request is parsed from
' tags 1 and 263, sent as those tags only for the QST version, and shown as two XML attributes.
Imports System.Xml
Imports FIXUtil

Public Class MsgFIXAccountRequest
  Inherits MsgFIXBase

#Region "MESSAGE VARIABLES"

  Public Account As String
  Public SubscriptionRequestType As String

#End Region 'MESSAGE VARIABLES

#Region "NEW and INIT"

  Public Sub New()
    MyBase.New(MessageType.FIXAccountRequest, MessageCategory.Order)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.FIXAccountRequest, MessageCategory.Order, piMessageVersion, pbData)
  End Sub

#End Region 'NEW and INIT

#Region "SEND"

  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    Account = ""
    SubscriptionRequestType = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oBuf As New System.Text.StringBuilder
    oBuf.Append(BaseBuildMessage)

    Select Case CType(Me.MessageVersion, FixMessageVersion)
      Case FixMessageVersion.QST
      ' Unlike the account report, Account here is passed True as AddTag's last argument.
      AddTag(oBuf, "1", Me.Account, True)
      AddTag(oBuf, "263", Me.SubscriptionRequestType, True)
    End Select

    ' Any non-ASCII character in either field is encoded as "?".
    Return Text.Encoding.ASCII.GetBytes(oBuf.ToString)
  End Function

#End Region 'SEND

#Region "RECEIVE"

  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
    ' Base tags are handled first; only tags 1 and 263 are claimed here, and anything else returns
    ' False.
    If MyBase.ParseTag(piTag, psValue) Then Return True
    Select Case piTag
      Case 1 : Me.Account = psValue
      Case 263 : Me.SubscriptionRequestType = psValue
      Case Else : Return False
    End Select

    Return True
  End Function

#End Region 'RECEIVE

#Region "XML"

  Protected Overrides Function BuildMessageXML() As String
    ' Root element
    Dim oDoc As New XmlDocument
    Dim oRootNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    oDoc.AppendChild(oRootNode)
    SaveBaseAttributes(oRootNode)

    ' Message variables
    XMLUtil.SaveAttribute(oRootNode, "Account", Me.Account)
    XMLUtil.SaveAttribute(oRootNode, "SubscriptionRequestType", Me.SubscriptionRequestType)

    Return oRootNode.OuterXml
  End Function

#End Region 'XML

End Class
