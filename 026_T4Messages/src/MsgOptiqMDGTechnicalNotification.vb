' Models a technical notification depth message: a notification type, a rebroadcast indicator, a
' retransmission start and end time, and a symbol index, alongside the inherited sequence number.
' InitMessageData resets every field to sEmptyField. ParseTag assigns fields by tag name.
' BuildMessageBytes and BuildMessageXML write them out in a fixed order as tags or as attributes
' of a single element named after the message type.
Option Explicit On
Option Strict On

Public Class MsgOptiqMDGTechnicalNotification
  Inherits MsgOptiqMDGApplicationBase

  Public TechnicalNotificationType As String
  Public RebroadcastIndicator As String
  Public RetransmissionStartTime As String
  Public RetransmissionEndTime As String
  Public SymbolIndex As String

  Public Sub New()
    MyBase.New(MessageType.OptiqMDGTechnicalNotification, MessageCategory.Depth)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OptiqMDGTechnicalNotification, MessageCategory.Depth, piMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    ' The inherited sequence number is reset along with this class's fields, so a tag absent from
    ' the message leaves its field at sEmptyField.
    MarketDataSequenceNumber = sEmptyField
    TechnicalNotificationType = sEmptyField
    RebroadcastIndicator = sEmptyField
    RetransmissionStartTime = sEmptyField
    RetransmissionEndTime = sEmptyField
    SymbolIndex = sEmptyField

  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lsMessage As New System.Text.StringBuilder()
    lsMessage.Append(BaseBuildMessage)

    AddTag(lsMessage, "mDSeqNum", MarketDataSequenceNumber, False)
    AddTag(lsMessage, "technicalNotificationType", TechnicalNotificationType, False)
    AddTag(lsMessage, "rebroadcastIndicator", RebroadcastIndicator, False)
    AddTag(lsMessage, "retransmissionStartTime", RetransmissionStartTime, False)
    AddTag(lsMessage, "retransmissionEndTime", RetransmissionEndTime, False)
    AddTag(lsMessage, "symbolIndex", SymbolIndex, False)

    ' The returned bytes are the base content followed by these six tags in the order written
    ' above.
    Return System.Text.Encoding.ASCII.GetBytes(lsMessage.ToString())
  End Function

  ''' <summary>
  ''' Tags may arrive in any order, since each case sets one independent field; the case order below
  ''' need not match the write order.
  ''' </summary>
  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psTagName As String, ByVal psValue As String) As Boolean

    Select Case psTagName

      Case "mDSeqNum" : MarketDataSequenceNumber = psValue
      Case "rebroadcastIndicator" : RebroadcastIndicator = psValue
      Case "technicalNotificationType" : TechnicalNotificationType = psValue
      Case "retransmissionStartTime" : RetransmissionStartTime = psValue
      Case "retransmissionEndTime" : RetransmissionEndTime = psValue
      Case "symbolIndex" : SymbolIndex = psValue

      ' An unknown tag is only reported when its value is non-empty. The method returns True in
      ' every case, so no tag stops the parse.
      Case Else
        If Not String.IsNullOrEmpty(psValue) Then
          Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGTechnicalNotification.ParseTag(), Tag={piTag}, TagName={psTagName}",
                          "MsgOptiqMDGFullTradeInformation.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
        End If

    End Select
    Return True

  End Function

  ''' <summary>
  ''' The result is the OuterXml of the single root element: base attributes first, then the six
  ''' fields as attributes, with no child elements.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim loDoc As New Xml.XmlDocument()
    Dim loNode As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
    loDoc.AppendChild(loNode)

    SaveBaseAttributes(loNode)

    XMLUtil.SaveAttribute(loNode, "MarketDataSequenceNumber", MarketDataSequenceNumber)
    XMLUtil.SaveAttribute(loNode, "TechnicalNotificationType", TechnicalNotificationType)
    XMLUtil.SaveAttribute(loNode, "RebroadcastIndicator", RebroadcastIndicator)
    XMLUtil.SaveAttribute(loNode, "RetransmissionStartTime", RetransmissionStartTime)
    XMLUtil.SaveAttribute(loNode, "RetransmissionEndTime", RetransmissionEndTime)
    XMLUtil.SaveAttribute(loNode, "SymbolIndex", SymbolIndex)

    Return loNode.OuterXml
  End Function
End Class
