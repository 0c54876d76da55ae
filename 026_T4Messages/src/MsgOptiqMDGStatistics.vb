' Models a statistics depth message: a sequence number, a rebroadcast indicator, a symbol index
' and a repeating group of type/value updates. ParseTag builds the group one entry at a time as
' tags arrive. BuildMessageBytes writes a count tag followed by each entry's pair. BuildMessageXML
' nests one Update element per entry. The group list is created in InitMessageData, which must run
' before ParseTag or BuildMessageBytes touch it.
Option Explicit On
Option Strict On

Public Class MsgOptiqMDGStatistics
  Inherits MsgOptiqMDGApplicationBase

  ''' <summary>
  ''' One entry of the repeating group. A field that no tag sets keeps its initial "nul".
  ''' </summary>
  Public Class StatisticUpdate
    Public UpdateType As String = "nul"
    Public UpdateValue As String = "nul"
  End Class

  Public RebroadcastIndicator As String
  Public SymbolIndex As String
  Public StatisticsUpdates As List(Of StatisticUpdate)

  Public Sub New()
    MyBase.New(MessageType.OptiqMDGStatistics, MessageCategory.Depth)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OptiqMDGStatistics, MessageCategory.Depth, piMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    MarketDataSequenceNumber = sEmptyField
    RebroadcastIndicator = sEmptyField
    SymbolIndex = sEmptyField
    ' A fresh list, so every parse or build starts with no updates rather than appending to
    ' earlier ones.
    StatisticsUpdates = New List(Of StatisticUpdate)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim lsMessage As New System.Text.StringBuilder()
    lsMessage.Append(BaseBuildMessage)

    AddTag(lsMessage, "mDSeqNum", MarketDataSequenceNumber, False)
    AddTag(lsMessage, "rebroadcastIndicator", RebroadcastIndicator, False)
    AddTag(lsMessage, "symbolIndex", SymbolIndex, False)

    ' With no updates, the NewStats count tag is left out entirely. Otherwise the count equals the
    ' list length, for example 2 entries give NewStats=2 followed by two type/value pairs.
    If StatisticsUpdates.Count > 0 Then
      AddTag(lsMessage, "NewStats", CStr(StatisticsUpdates.Count), False)
      For Each it As StatisticUpdate In StatisticsUpdates
        AddTag(lsMessage, "statsUpdateType", it.UpdateType, False)
        AddTag(lsMessage, "statsUpdateValue", it.UpdateValue, False)
      Next
    End If

    Return System.Text.Encoding.ASCII.GetBytes(lsMessage.ToString())

  End Function

  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psTagName As String, ByVal psValue As String) As Boolean

    Select Case psTagName

      Case "mDSeqNum" : MarketDataSequenceNumber = psValue
      Case "rebroadcastIndicator" : RebroadcastIndicator = psValue
      Case "symbolIndex" : SymbolIndex = psValue
      ' The count value is ignored. The list length comes from how many statsUpdateType tags
      ' arrive.
      Case "NewStats"
      ' Each statsUpdateType opens a new entry, so types and values must arrive in the
      ' type-then-value order that BuildMessageBytes writes.
      Case "statsUpdateType" : StatisticsUpdates.Add(New StatisticUpdate()) : StatisticsUpdates(StatisticsUpdates.Count - 1).UpdateType = psValue
      ' Writes to the most recently opened entry, which requires a statsUpdateType to have arrived
      ' earlier in the same message.
      Case "statsUpdateValue" : StatisticsUpdates(StatisticsUpdates.Count - 1).UpdateValue = psValue

      Case Else
        If Not String.IsNullOrEmpty(psValue) Then
          Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGStatistics.ParseTag(), Tag={piTag}, TagName={psTagName}",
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
    XMLUtil.SaveAttribute(loNode, "RebroadcastIndicator", RebroadcastIndicator)
    XMLUtil.SaveAttribute(loNode, "SymbolIndex", SymbolIndex)

    ' Each update becomes an Update child element under the message element, in list order.
    For Each it As StatisticUpdate In StatisticsUpdates
      Dim lNode As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "Update", "")
      loNode.AppendChild(lNode)
      XMLUtil.SaveAttribute(lNode, "UpdateType", it.UpdateType)
      XMLUtil.SaveAttribute(lNode, "UpdateValue", it.UpdateValue)
    Next

    Return loNode.OuterXml

  End Function
End Class
