' Models a start-of-day depth message that carries a market data sequence number and a session
' trading day, and converts it between tag text, bytes and XML. InitMessageData resets both fields
' to sEmptyField. ParseTag fills them from tag name/value pairs. BuildMessageBytes writes them as
' tags after the base content. BuildMessageXML renders them as attributes. For a round trip, the
' tag names written in BuildMessageBytes must match the cases in ParseTag.
Option Explicit On
Option Strict On

Public Class MsgOptiqMDGStartOfDay
  Inherits MsgOptiqMDGApplicationBase

  Public SessionTradingDate As String

  Public Sub New()
    MyBase.New(MessageType.OptiqMDGStartOfDay, MessageCategory.Depth)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OptiqMDGStartOfDay, MessageCategory.Depth, piMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    ' MarketDataSequenceNumber is a base-class field, reset here so that a parse starts from
    ' sEmptyField instead of an earlier value.
    MarketDataSequenceNumber = sEmptyField
    SessionTradingDate = sEmptyField
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lsMessage As New System.Text.StringBuilder()
    lsMessage.Append(BaseBuildMessage)

    AddTag(lsMessage, "mDSeqNum", MarketDataSequenceNumber, False)
    AddTag(lsMessage, "sessionTradingDay", SessionTradingDate, False)

    ' ASCII encoding replaces any non-ASCII character in a field value with a question mark.
    Return System.Text.Encoding.ASCII.GetBytes(lsMessage.ToString())

  End Function

  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psTagName As String, ByVal psValue As String) As Boolean

    Select Case psTagName

      Case "mDSeqNum" : MarketDataSequenceNumber = psValue
      Case "sessionTradingDay" : SessionTradingDate = psValue
      ' An unrecognised tag never fails the parse: it is reported only when its value is
      ' non-empty, and the method returns True either way.
      Case Else
        If Not String.IsNullOrEmpty(psValue) Then
          Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGStartOfDay.ParseTag(), Tag={piTag}, TagName={psTagName}",
                          "MsgOptiqMDGFullTradeInformation.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
        End If

    End Select
    Return True

  End Function

  Protected Overrides Function BuildMessageXML() As String

    Dim loDoc As New Xml.XmlDocument()
    Dim loNode As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
    loDoc.AppendChild(loNode)

    SaveBaseAttributes(loNode)

    XMLUtil.SaveAttribute(loNode, "MarketDataSequenceNumber", MarketDataSequenceNumber)
    XMLUtil.SaveAttribute(loNode, "SessionTradingDate", SessionTradingDate)

    Return loNode.OuterXml

  End Function
End Class
