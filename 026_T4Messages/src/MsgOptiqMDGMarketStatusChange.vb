''' <summary>
''' Carries a market status change: three message-level string fields plus a list of state records,
''' each a MarketState of fifteen strings. ParseTag rebuilds the list from a flat tag stream,
''' opening a new record at each changeType tag and filling the newest record with the tags that
''' follow. BuildMessageBytes writes a count tag and then each record starting with changeType,
''' which is exactly the grouping ParseTag expects. BuildMessageXML nests one State element per
''' record. InitMessageData must run before any of these, since it is what creates the list.
''' </summary>
Public Class MsgOptiqMDGMarketStatusChange
	Inherits MsgOptiqMDGApplicationBase


	Public RebroadcastIndicator As String
	Public EMM As String
	Public Class MarketState
		''' <summary>
		''' Every field starts as the literal text "nul", not the empty marker used for the
		''' message-level fields. A tag missing from one record therefore leaves "nul" in place, and
		''' both builders pass that text on.
		''' </summary>
		Public MarketDataChangeType As String = "nul"
		Public SymbolIndex As String = "nul"
		Public EventTime As String = "nul"
		Public BookState As String = "nul"
		Public StatusReason As String = "nul"
		Public PhaseQualifier As String = "nul"
		Public TradingPeriod As String = "nul"
		Public TradingSide As String = "nul"
		Public PriceLimits As String = "nul"
		Public QuoteSpreadMultiplier As String = "nul"
		Public OrderEntryQualifier As String = "nul"
		Public Session As String = "nul"
		Public ScheduledEvent As String = "nul"
		Public ScheduledEventTime As String = "nul"
		Public InstrumentState As String = "nul"
	End Class
	''' <summary>
	''' Holds the records in arrival order. It is Nothing until InitMessageData assigns a new list,
	''' and ParseTag and both builders dereference it.
	''' </summary>
	Public States As List(Of MarketState)

	''' <summary>
	''' Create a MsgOptiqMDGMarketStatusChange instance
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.OptiqMDGMarketStatusChange, MessageCategory.Depth)
	End Sub

	''' <summary>
	''' Create a MsgOptiqMDGMarketStatusChange instance. This should be called from the message factory
	''' </summary>
	''' <param name="piMessageVersion">Message version from header</param>
	''' <param name="pbData">Bytes for the message</param>
	Public Sub New(piMessageVersion As Int16, pbData() As Byte)
		MyBase.New(MessageType.OptiqMDGMarketStatusChange, MessageCategory.Depth, piMessageVersion, pbData)
	End Sub

	''' <summary>
	''' Initialize the message structure. This can also be used to zero out all the fields
	''' </summary>
	Protected Overrides Sub InitMessageData()
		MyBase.InitMessageData()

		MarketDataSequenceNumber = sEmptyField
		RebroadcastIndicator = sEmptyField
		EMM = sEmptyField
		' A fresh list replaces the old one rather than clearing it, so a list reference taken
		' earlier keeps its records after a reset.
		States = New List(Of MarketState)

	End Sub

	''' <summary>
	''' Build a bytes string from the message structure data member (including the header)
	''' </summary>
	''' <returns>Bytes</returns>
	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim sb = New System.Text.StringBuilder
		sb.Append(BaseBuildMessage()) 'Add base message before this messages data

		AddTag(sb, "mDSeqNum", MarketDataSequenceNumber)
		AddTag(sb, "rebroadcastIndicator", RebroadcastIndicator)
		AddTag(sb, "eMM", EMM)

		' With no records, neither the MarketStates count nor any per-record tag is written, so
		' the output carries only the three top-level tags after the base message.
		If States.Count > 0 Then
			' The count is written into the bytes, but ParseTag ignores it and derives the number
			' of records from the changeType tags instead.
			AddTag(sb, "MarketStates", CStr(States.Count))
			For Each state As MarketState In States
				' changeType must be the first tag of each record, because on parsing it is what
				' opens a new record. For example, if record B's symbolIndex were written before
				' B's changeType, it would overwrite record A's SymbolIndex.
				AddTag(sb, "changeType", state.MarketDataChangeType)
				AddTag(sb, "symbolIndex", state.SymbolIndex)
				AddTag(sb, "eventTime", state.EventTime)
				AddTag(sb, "bookState", state.BookState, True)
				AddTag(sb, "statusReason", state.StatusReason, True)
				AddTag(sb, "phaseQualifier", state.PhaseQualifier)
				AddTag(sb, "tradingPeriod", state.TradingPeriod, True)
				AddTag(sb, "tradingSide", state.TradingSide, True)
				AddTag(sb, "priceLimits", state.PriceLimits, True)
				AddTag(sb, "quoteSpreadMultiplier", state.QuoteSpreadMultiplier, True)
				AddTag(sb, "orderEntryQualifier", state.OrderEntryQualifier, True)
				AddTag(sb, "session", state.Session)
				AddTag(sb, "scheduledEvent", state.ScheduledEvent, True)
				AddTag(sb, "scheduledEventTime", state.ScheduledEventTime, True)
				AddTag(sb, "instrumentState", state.InstrumentState, True)
			Next
		End If

		Return System.Text.Encoding.ASCII.GetBytes(sb.ToString)
	End Function

	''' <summary>
	''' Parse a single tag from the message and save it to the message structure
	''' </summary>
	''' <param name="piTag">Message tag number</param>
	''' <param name="psTagName">Message tag name (mnemonic)</param>
	''' <param name="psValue">Message value</param>
	Protected Overrides Function ParseTag(piTag As Integer, psTagName As String, psValue As String) As Boolean

		Select Case psTagName

			Case "mDSeqNum" : MarketDataSequenceNumber = psValue
			Case "rebroadcastIndicator" : RebroadcastIndicator = psValue
			Case "eMM" : EMM = psValue
			' The count value is accepted and discarded. A message saying MarketStates=3 but
			' carrying two changeType tags yields two records.
			Case "MarketStates"
			Case "changeType"
				States.Add(New MarketState)
				States(States.Count - 1).MarketDataChangeType = psValue
			' Every per-record tag writes to the last record, States(Count - 1). If one arrives
			' before any changeType, Count is 0, the index is -1, and List raises
			' ArgumentOutOfRangeException. For example, changeType X, symbolIndex 5, changeType Y,
			' symbolIndex 7 gives the records (X,5) and (Y,7).
			Case "symbolIndex" : States(States.Count - 1).SymbolIndex = psValue
			Case "eventTime" : States(States.Count - 1).EventTime = psValue
			Case "bookState" : States(States.Count - 1).BookState = psValue
			Case "statusReason" : States(States.Count - 1).StatusReason = psValue
			Case "phaseQualifier" : States(States.Count - 1).PhaseQualifier = psValue
			Case "tradingPeriod" : States(States.Count - 1).TradingPeriod = psValue
			Case "tradingSide" : States(States.Count - 1).TradingSide = psValue
			Case "priceLimits" : States(States.Count - 1).PriceLimits = psValue
			Case "quoteSpreadMultiplier" : States(States.Count - 1).QuoteSpreadMultiplier = psValue
			Case "orderEntryQualifier" : States(States.Count - 1).OrderEntryQualifier = psValue
			Case "session" : States(States.Count - 1).Session = psValue
			Case "scheduledEvent" : States(States.Count - 1).ScheduledEvent = psValue
			Case "scheduledEventTime" : States(States.Count - 1).ScheduledEventTime = psValue
			Case "instrumentState" : States(States.Count - 1).InstrumentState = psValue

			Case Else
				' Unknown tags are ignored; only those with a non-empty value are reported, and
				' True is still returned below.
				If Not String.IsNullOrEmpty(psValue) Then
					Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGMarketStatusChange.ParseTag(), Tag={piTag}, TagName={psTagName}", "MsgOptiqMDGFullTradeInformation.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
				End If
		End Select

		Return True
	End Function

	''' <summary>
	''' Convert the message data to XML string without the base message attributes
	''' </summary>
	''' <returns>XML string</returns>
	Protected Overrides Function BuildMessageXML() As String

		Dim xmlDoc As New Xml.XmlDocument()
		Dim xmlMessageNode As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		xmlDoc.AppendChild(xmlMessageNode)

		'Add base message before this messages data
		SaveBaseAttributes(xmlMessageNode)

		XMLUtil.SaveAttribute(xmlMessageNode, "MarketDataSequenceNumber", MarketDataSequenceNumber)
		XMLUtil.SaveAttribute(xmlMessageNode, "RebroadcastIndicator", RebroadcastIndicator)
		XMLUtil.SaveAttribute(xmlMessageNode, "EMM", EMM)

		' Each record becomes its own State child element, in list order, receiving all fifteen
		' values including any still holding "nul".
		For Each state As MarketState In States
			Dim stateNode As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "State", "")
			xmlMessageNode.AppendChild(stateNode)
			XMLUtil.SaveAttribute(stateNode, "MarketDataChangeType", state.MarketDataChangeType)
			XMLUtil.SaveAttribute(stateNode, "SymbolIndex", state.SymbolIndex)
			XMLUtil.SaveAttribute(stateNode, "EventTime", state.EventTime)
			XMLUtil.SaveAttribute(stateNode, "BookState", state.BookState)
			XMLUtil.SaveAttribute(stateNode, "StatusReason", state.StatusReason)
			XMLUtil.SaveAttribute(stateNode, "PhaseQualifier", state.PhaseQualifier)
			XMLUtil.SaveAttribute(stateNode, "TradingPeriod", state.TradingPeriod)
			XMLUtil.SaveAttribute(stateNode, "TradingSide", state.TradingSide)
			XMLUtil.SaveAttribute(stateNode, "PriceLimits", state.PriceLimits)
			XMLUtil.SaveAttribute(stateNode, "QuoteSpreadMultiplier", state.QuoteSpreadMultiplier)
			XMLUtil.SaveAttribute(stateNode, "OrderEntryQualifier", state.OrderEntryQualifier)
			XMLUtil.SaveAttribute(stateNode, "Session", state.Session)
			XMLUtil.SaveAttribute(stateNode, "ScheduledEvent", state.ScheduledEvent)
			XMLUtil.SaveAttribute(stateNode, "ScheduledEventTime", state.ScheduledEventTime)
			XMLUtil.SaveAttribute(stateNode, "InstrumentState", state.InstrumentState)
		Next

		Return xmlMessageNode.OuterXml
	End Function
End Class
