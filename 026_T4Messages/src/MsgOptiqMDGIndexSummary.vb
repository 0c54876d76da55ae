''' <summary>
''' Holds one index summary record as seventeen string fields plus the market data sequence number,
''' and moves it between tag/value form and XML. ParseTag receives one incoming tag per call and
''' stores its raw text. BuildMessageBytes appends the same tags after the base message and encodes
''' the result as ASCII. BuildMessageXML writes them as attributes on one element. Wire tag names
''' and XML attribute names differ, so renaming a field means updating all three methods together.
''' </summary>
Public Class MsgOptiqMDGIndexSummary
	Inherits MsgOptiqMDGApplicationBase


	''' <summary>
	''' Every field keeps the exact text received. No level, time or percentage is parsed into a
	''' number or date here, so callers must convert and validate the values themselves.
	''' </summary>
	Public RebroadcastIndicator As String
	Public EMM As String
	Public EventTime As String
	Public SymbolIndex As String
	Public OpeningLevel As String
	Public OpeningTime As String
	Public ConfirmedReferenceLevel As String
	Public ConfirmedReferenceTime As String
	Public ClosingReferenceLevel As String
	Public ClosingReferenceTime As String
	Public PercentageVarfromPrevClose As String
	Public HighLevel As String
	Public HighTime As String
	Public LowLevel As String
	Public LowTime As String
	Public LiquidationLevel As String
	Public LiquidationTime As String

	''' <summary>
	''' Create a MsgOptiqMDGIndexSummary instance
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.OptiqMDGIndexSummary, MessageCategory.Depth)
	End Sub

	''' <summary>
	''' Create a MsgOptiqMDGIndexSummary instance. This should be called from the message factory
	''' </summary>
	''' <param name="piMessageVersion">Message version from header</param>
	''' <param name="pbData">Bytes for the message</param>
	Public Sub New(piMessageVersion As Int16, pbData() As Byte)
		MyBase.New(MessageType.OptiqMDGIndexSummary, MessageCategory.Depth, piMessageVersion, pbData)
	End Sub

	''' <summary>
	''' Initialize the message structure. This can also be used to zero out all the fields
	''' </summary>
	Protected Overrides Sub InitMessageData()
		MyBase.InitMessageData()

		' Resetting every field to the shared empty marker means a field whose tag is absent from
		' a parsed message holds that marker instead of stale data from an earlier use.
		MarketDataSequenceNumber = sEmptyField
		RebroadcastIndicator = sEmptyField
		EMM = sEmptyField
		EventTime = sEmptyField
		SymbolIndex = sEmptyField
		OpeningLevel = sEmptyField
		OpeningTime = sEmptyField
		ConfirmedReferenceLevel = sEmptyField
		ConfirmedReferenceTime = sEmptyField
		ClosingReferenceLevel = sEmptyField
		ClosingReferenceTime = sEmptyField
		PercentageVarfromPrevClose = sEmptyField
		HighLevel = sEmptyField
		HighTime = sEmptyField
		LowLevel = sEmptyField
		LowTime = sEmptyField
		LiquidationLevel = sEmptyField
		LiquidationTime = sEmptyField

	End Sub

	''' <summary>
	''' Build a bytes string from the message structure data member (including the header)
	''' </summary>
	''' <returns>Bytes</returns>
	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim sb = New System.Text.StringBuilder
		' The base message text comes first. The tags below are appended after it in the fixed
		' order listed, so a rebuilt message always carries them in this order.
		sb.Append(BaseBuildMessage()) 'Add base message before this messages data

		' Wire names start lower-case and mostly mirror the field names; mDSeqNum and
		' prctVarfromPrevClose are the abbreviated ones. ParseTag compares against these same
		' strings, so any change must be made in both places.
		AddTag(sb, "mDSeqNum", MarketDataSequenceNumber)
		AddTag(sb, "rebroadcastIndicator", RebroadcastIndicator)
		AddTag(sb, "eMM", EMM)
		AddTag(sb, "eventTime", EventTime)
		AddTag(sb, "symbolIndex", SymbolIndex)
		AddTag(sb, "openingLevel", OpeningLevel)
		AddTag(sb, "openingTime", OpeningTime)
		' Only the confirmed-reference and liquidation pairs pass True to AddTag. Keep that
		' argument with its tag if the fields are reordered.
		AddTag(sb, "confirmedReferenceLevel", ConfirmedReferenceLevel, True)
		AddTag(sb, "confirmedReferenceTime", ConfirmedReferenceTime, True)
		AddTag(sb, "closingReferenceLevel", ClosingReferenceLevel)
		AddTag(sb, "closingReferenceTime", ClosingReferenceTime)
		AddTag(sb, "prctVarfromPrevClose", PercentageVarfromPrevClose)
		AddTag(sb, "highLevel", HighLevel)
		AddTag(sb, "highTime", HighTime)
		AddTag(sb, "lowLevel", LowLevel)
		AddTag(sb, "lowTime", LowTime)
		AddTag(sb, "liquidationLevel", LiquidationLevel, True)
		AddTag(sb, "liquidationTime", LiquidationTime, True)

		' Encoding.ASCII turns any non-ASCII character in a value into '?', so such values do not
		' survive a round trip through bytes.
		Return System.Text.Encoding.ASCII.GetBytes(sb.ToString)
	End Function

	''' <summary>
	''' Parse a single tag from the message and save it to the message structure
	''' </summary>
	''' <param name="piTag">Message tag number</param>
	''' <param name="psTagName">Message tag name (mnemonic)</param>
	''' <param name="psValue">Message value</param>
	Protected Overrides Function ParseTag(piTag As Integer, psTagName As String, psValue As String) As Boolean

		' Each call handles a single tag, so a repeated tag overwrites the value stored earlier.
		Select Case psTagName

			Case "mDSeqNum" : MarketDataSequenceNumber = psValue
			Case "rebroadcastIndicator" : RebroadcastIndicator = psValue
			Case "eMM" : EMM = psValue
			Case "eventTime" : EventTime = psValue
			Case "symbolIndex" : SymbolIndex = psValue
			Case "openingLevel" : OpeningLevel = psValue
			Case "openingTime" : OpeningTime = psValue
			Case "confirmedReferenceLevel" : ConfirmedReferenceLevel = psValue
			Case "confirmedReferenceTime" : ConfirmedReferenceTime = psValue
			Case "closingReferenceLevel" : ClosingReferenceLevel = psValue
			Case "closingReferenceTime" : ClosingReferenceTime = psValue
			' The abbreviated wire name is mapped to the longer field name here, and
			' BuildMessageBytes maps it back.
			Case "prctVarfromPrevClose" : PercentageVarfromPrevClose = psValue
			Case "highLevel" : HighLevel = psValue
			Case "highTime" : HighTime = psValue
			Case "lowLevel" : LowLevel = psValue
			Case "lowTime" : LowTime = psValue
			Case "liquidationLevel" : LiquidationLevel = psValue
			Case "liquidationTime" : LiquidationTime = psValue

			Case Else
				' An unknown tag with an empty or null value is dropped silently. A non-empty one
				' is reported through Tracing.EmailTraceOnce with Per.Day, keyed by a string
				' holding the tag number and name, and is otherwise ignored.
				If Not String.IsNullOrEmpty(psValue) Then
					Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGIndexSummary.ParseTag(), Tag={piTag}, TagName={psTagName}", "MsgOptiqMDGFullTradeInformation.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
				End If
		End Select

		' True is returned for known and unknown tags alike, so an unexpected tag never makes this
		' method report failure.
		Return True
	End Function

	''' <summary>
	''' Convert the message data to XML string without the base message attributes
	''' </summary>
	''' <returns>XML string</returns>
	Protected Overrides Function BuildMessageXML() As String

		Dim xmlDoc As New Xml.XmlDocument()
		' The element is attached to a fresh document only so that attributes can be added to it.
		' Only the element's OuterXml is returned, not the document.
		Dim xmlMessageNode As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		xmlDoc.AppendChild(xmlMessageNode)

		'Add base message before this messages data
		SaveBaseAttributes(xmlMessageNode)

		' Attributes use the full field names, unlike the wire tags, and are written after the
		' base attributes on the same element.
		XMLUtil.SaveAttribute(xmlMessageNode, "MarketDataSequenceNumber", MarketDataSequenceNumber)
		XMLUtil.SaveAttribute(xmlMessageNode, "RebroadcastIndicator", RebroadcastIndicator)
		XMLUtil.SaveAttribute(xmlMessageNode, "EMM", EMM)
		XMLUtil.SaveAttribute(xmlMessageNode, "EventTime", EventTime)
		XMLUtil.SaveAttribute(xmlMessageNode, "SymbolIndex", SymbolIndex)
		XMLUtil.SaveAttribute(xmlMessageNode, "OpeningLevel", OpeningLevel)
		XMLUtil.SaveAttribute(xmlMessageNode, "OpeningTime", OpeningTime)
		XMLUtil.SaveAttribute(xmlMessageNode, "ConfirmedReferenceLevel", ConfirmedReferenceLevel)
		XMLUtil.SaveAttribute(xmlMessageNode, "ConfirmedReferenceTime", ConfirmedReferenceTime)
		XMLUtil.SaveAttribute(xmlMessageNode, "ClosingReferenceLevel", ClosingReferenceLevel)
		XMLUtil.SaveAttribute(xmlMessageNode, "ClosingReferenceTime", ClosingReferenceTime)
		XMLUtil.SaveAttribute(xmlMessageNode, "PercentageVarfromPrevClose", PercentageVarfromPrevClose)
		XMLUtil.SaveAttribute(xmlMessageNode, "HighLevel", HighLevel)
		XMLUtil.SaveAttribute(xmlMessageNode, "HighTime", HighTime)
		XMLUtil.SaveAttribute(xmlMessageNode, "LowLevel", LowLevel)
		XMLUtil.SaveAttribute(xmlMessageNode, "LowTime", LowTime)
		XMLUtil.SaveAttribute(xmlMessageNode, "LiquidationLevel", LiquidationLevel)
		XMLUtil.SaveAttribute(xmlMessageNode, "LiquidationTime", LiquidationTime)

		Return xmlMessageNode.OuterXml
	End Function
End Class
