' Models strategy standing data for a depth feed: identifying codes for a strategy instrument plus
' a repeating group of legs, each with a symbol index, price, ratio and buy/sell side.
' InitMessageData clears the scalar fields and creates an empty leg list. ParseTag fills the
' fields and grows the list as leg tags arrive. BuildMessageBytes and BuildMessageXML write the
' same data back as tags or as XML with one Leg child per leg. The leg tag order written by
' BuildMessageBytes is the order ParseTag depends on to group values into legs.
Option Strict On
Option Explicit On

Imports T4.Instruments

Public Class MsgOptiqMDGStrategyStandingData
  Inherits MsgOptiqMDGApplicationBase

  ''' <summary>
  ''' One leg of the strategy. Any field whose tag is absent from the message keeps its initial
  ''' "nul".
  ''' </summary>
  Public Class Leg
    Public LegSymbolIndex As String = "nul"
    Public LegPrice As String = "nul"

    Public LegRatio As String = "nul"
    Public LegBuyorSell As String = "nul"

  End Class

  Public RebroadcastIndicator As String
  Public EMM As String
  Public SymbolIndex As String
  Public InstrumentTradingCode As String

  Public DerivativesInstrumentTradingCode As String
  Public ExchangeCode As String

  Public MaturityDate As String
  Public StrategyCode As String
  Public ContractSymbolIndex As String
  Public CFICode As String

  Public Legs As List(Of Leg)

  Public Sub New()
    MyBase.New(MessageType.OptiqMDGStrategyStandingData, MessageCategory.Depth)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OptiqMDGStrategyStandingData, MessageCategory.Depth, piMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    MarketDataSequenceNumber = sEmptyField
    RebroadcastIndicator = sEmptyField
    EMM = sEmptyField
    SymbolIndex = sEmptyField
    InstrumentTradingCode = sEmptyField

    DerivativesInstrumentTradingCode = sEmptyField
    ExchangeCode = sEmptyField

    MaturityDate = sEmptyField
    StrategyCode = sEmptyField
    ContractSymbolIndex = sEmptyField
    CFICode = sEmptyField

    ' Recreated on every reset, so legs from an earlier parse never carry over.
    Legs = New List(Of Leg)

  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lsMessage As New System.Text.StringBuilder()
    lsMessage.Append(BaseBuildMessage())

    AddTag(lsMessage, "mDSeqNum", MarketDataSequenceNumber, False)
    AddTag(lsMessage, "rebroadcastIndicator", RebroadcastIndicator, False)
    AddTag(lsMessage, "eMM", EMM, False)
    AddTag(lsMessage, "symbolIndex", SymbolIndex, False)
    ' Unlike most tags here, instrumentTradingCode, derivativesInstrumentTradingCode and legPrice
    ' pass True as the last AddTag argument.
    AddTag(lsMessage, "instrumentTradingCode", InstrumentTradingCode, True)

    AddTag(lsMessage, "derivativesInstrumentTradingCode", DerivativesInstrumentTradingCode, True)
    AddTag(lsMessage, "exchangeCode", ExchangeCode, False)

    AddTag(lsMessage, "maturityDate", MaturityDate, False)
    AddTag(lsMessage, "strategyCode", StrategyCode, False)
    AddTag(lsMessage, "contractSymbolIndex", ContractSymbolIndex, False)
    AddTag(lsMessage, "cFI", CFICode, False)

    ' The leg count tag is written only when there is at least one leg. For three legs it is
    ' written as 3, followed by four tags per leg, with legSymbolIndex always first.
    If Legs.Count > 0 Then
      AddTag(lsMessage, "StrategyStandingDatarep1", CStr(Legs.Count), False)
      For Each it As Leg In Legs
        AddTag(lsMessage, "legSymbolIndex", it.LegSymbolIndex, False)
        AddTag(lsMessage, "legPrice", it.LegPrice, True)
        AddTag(lsMessage, "legRatio", it.LegRatio, False)
        AddTag(lsMessage, "legBuySell", it.LegBuyorSell, False)
      Next
    End If

    Return System.Text.Encoding.ASCII.GetBytes(lsMessage.ToString())

  End Function


  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psTagName As String, ByVal psValue As String) As Boolean

    ' Matching is by tag name alone; the numeric piTag is used only in the trace text for
    ' unexpected tags.
    Select Case psTagName

      Case "mDSeqNum" : MarketDataSequenceNumber = psValue
      Case "rebroadcastIndicator" : RebroadcastIndicator = psValue
      Case "eMM" : EMM = psValue
      Case "symbolIndex" : SymbolIndex = psValue
      Case "instrumentTradingCode" : InstrumentTradingCode = psValue

      Case "derivativesInstrumentTradingCode" : DerivativesInstrumentTradingCode = psValue
      Case "exchangeCode" : ExchangeCode = psValue

      Case "maturityDate" : MaturityDate = psValue
      Case "strategyCode" : StrategyCode = psValue
      Case "contractSymbolIndex" : ContractSymbolIndex = psValue
      Case "cFI" : CFICode = psValue

      ' The leg count is not stored. The number of legs is the number of legSymbolIndex tags
      ' received.
      Case "StrategyStandingDatarep1"
      ' legSymbolIndex opens a new leg, so it must precede that leg's other tags.
      Case "legSymbolIndex" : Legs.Add(New Leg) : Legs(Legs.Count - 1).LegSymbolIndex = psValue
      ' This tag and the two below it fill the most recently opened leg. They require a
      ' legSymbolIndex tag earlier in the message.
      Case "legPrice" : Legs(Legs.Count - 1).LegPrice = psValue
      Case "legRatio" : Legs(Legs.Count - 1).LegRatio = psValue
      Case "legBuySell" : Legs(Legs.Count - 1).LegBuyorSell = psValue

      ' An unknown tag with a non-empty value is reported through Tracing.EmailTraceOnce with
      ' Per.Day and a key naming the tag. An unknown tag with an empty value is ignored. Either
      ' way parsing continues.
      Case Else
        If Not String.IsNullOrEmpty(psValue) Then
          Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGStrategyStandingData.ParseTag(), Tag={piTag}, TagName={psTagName}",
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
    XMLUtil.SaveAttribute(loNode, "EMM", EMM)
    XMLUtil.SaveAttribute(loNode, "SymbolIndex", SymbolIndex)
    XMLUtil.SaveAttribute(loNode, "InstrumentTradingCode", InstrumentTradingCode)

    XMLUtil.SaveAttribute(loNode, "DerivativesInstrumentTradingCode", DerivativesInstrumentTradingCode)
    XMLUtil.SaveAttribute(loNode, "ExchangeCode", ExchangeCode)

    XMLUtil.SaveAttribute(loNode, "MaturityDate", MaturityDate)
    XMLUtil.SaveAttribute(loNode, "StrategyCode", StrategyCode)
    XMLUtil.SaveAttribute(loNode, "ContractSymbolIndex", ContractSymbolIndex)
    XMLUtil.SaveAttribute(loNode, "CFICode", CFICode)

    ' Each leg becomes a Leg child element under the message element, with the same four values as
    ' attributes.
    For Each it As Leg In Legs
      Dim lNode As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "Leg", "")
      loNode.AppendChild(lNode)
      XMLUtil.SaveAttribute(lNode, "LegSymbolIndex", it.LegSymbolIndex)
      XMLUtil.SaveAttribute(lNode, "LegPrice", it.LegPrice)
      XMLUtil.SaveAttribute(lNode, "LegRatio", it.LegRatio)
      XMLUtil.SaveAttribute(lNode, "LegBuyorSell", it.LegBuyorSell)
    Next

    Return loNode.OuterXml

  End Function
End Class
