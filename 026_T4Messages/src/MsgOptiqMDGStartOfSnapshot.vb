' Models a start-of-snapshot depth message with a market data sequence number and a snapshot time.
' It follows the same reset, parse, byte-building and XML-building path as the other message
' classes. On the wire, the sequence number travels under its own tag name.
Option Explicit On
Option Strict On

Public Class MsgOptiqMDGStartOfSnapshot
  Inherits MsgOptiqMDGApplicationBase

  Public SnapshotTime As String

  Public Sub New()
    MyBase.New(MessageType.OptiqMDGStartOfSnapshot, MessageCategory.Depth)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OptiqMDGStartOfSnapshot, MessageCategory.Depth, piMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    ' Resets both the inherited sequence number and the snapshot time, so fields missing from a
    ' parsed message stay sEmptyField.
    MarketDataSequenceNumber = sEmptyField
    SnapshotTime = sEmptyField
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim lsMessage As New System.Text.StringBuilder()
    lsMessage.Append(BaseBuildMessage)

    ' This message writes the sequence number as lastMDSeqNum rather than mDSeqNum, and ParseTag
    ' reads it under that same name.
    AddTag(lsMessage, "lastMDSeqNum", MarketDataSequenceNumber, False)
    AddTag(lsMessage, "snapshotTime", SnapshotTime, False)

    Return System.Text.Encoding.ASCII.GetBytes(lsMessage.ToString())

  End Function

  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psTagName As String, ByVal psValue As String) As Boolean

    Select Case psTagName

      Case "lastMDSeqNum" : MarketDataSequenceNumber = psValue
      Case "snapshotTime" : SnapshotTime = psValue
      ' Tags not listed above are reported only when they carry a non-empty value, and parsing
      ' still succeeds.
      Case Else
        If Not String.IsNullOrEmpty(psValue) Then
          Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGStartOfSnapshot.ParseTag(), Tag={piTag}, TagName={psTagName}",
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
    XMLUtil.SaveAttribute(loNode, "SnapshotTime", SnapshotTime)

    Return loNode.OuterXml

  End Function
End Class
