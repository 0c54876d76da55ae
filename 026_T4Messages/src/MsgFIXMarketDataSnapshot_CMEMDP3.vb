' Holds one market data snapshot message: a set of header fields plus a repeating group of MDEntry
' records, and converts it to tag=value bytes and to XML. BuildMessageBytes writes the base
' message, then the header tags, then count tag 268 and each entry's tags in list order, and
' encodes the result as ASCII. The three ParseTag overloads take one tag at a time as a string,
' date or decimal. Each first offers the tag to the base class and returns False for tags it does
' not handle. Group member tags go to whichever entry MDEntries.GetActive returns. BuildMessageXML
' writes the same data as one element with an MDEntry child for each entry.
Imports System.Text


Public Class MsgFIXMarketDataSnapshot_CMEMDP3
	Inherits MsgFIXBase_CMEMDP3

#Region " Data Class "

	''' <summary>
	''' One record of the MDEntries group. BuildMessageBytes writes it as tags 269 through 37706,
	''' and AddMessageXML writes it as a child element. MDEntryType starts as an empty string rather
	''' than Nothing, so it always has a value to write; the other fields stay Nothing until they
	''' are parsed or set.
	''' </summary>
	Public Class MDEntry
		Public MDEntryType As String = ""	' Char
		Public MDEntryPx As Decimal? 	   	' Price
		Public MDEntrySize As Decimal? 	   	' Qty
		Public NumberOfOrders As Decimal? 	' int
		Public MDPriceLevel As Decimal? 	' int
		Public OpenCloseSettlFlag As Decimal?	' short int
		Public SettlPriceType As Decimal?  			' bitmask int
		Public TradingReferenceDate As Date? 	' YYYYMMDD
		Public OrderID As Decimal? 	   	' int
		Public MDOrderPriority As Decimal?  ' int
		Public MDDisplayQty As Decimal?  	' int

		''' <summary>
		''' Appends a new MDEntry element to poNode, created through poNode's owning document, and
		''' stores every field as an attribute. Calling it once per entry under the same parent
		''' keeps the XML children in list order.
		''' </summary>
		Public Sub AddMessageXML(ByVal poNode As Xml.XmlNode)
			Dim loMDEntryNode As Xml.XmlNode

			loMDEntryNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "MDEntry", "")
			poNode.AppendChild(loMDEntryNode)

			XMLUtil.SaveAttribute(loMDEntryNode, "MDEntryType", MDEntryType)
			XMLUtil.SaveAttribute(loMDEntryNode, "MDEntryPx", MDEntryPx)
			XMLUtil.SaveAttribute(loMDEntryNode, "MDEntrySize", MDEntrySize)
			XMLUtil.SaveAttribute(loMDEntryNode, "NumberOfOrders", NumberOfOrders)
			XMLUtil.SaveAttribute(loMDEntryNode, "MDPriceLevel", MDPriceLevel)
			XMLUtil.SaveAttribute(loMDEntryNode, "OpenCloseSettlFlag", OpenCloseSettlFlag)
			XMLUtil.SaveAttribute(loMDEntryNode, "SettlPriceType", SettlPriceType)
			XMLUtil.SaveAttribute(loMDEntryNode, "TradingReferenceDate", TradingReferenceDate)
			XMLUtil.SaveAttribute(loMDEntryNode, "OrderID", OrderID)
			XMLUtil.SaveAttribute(loMDEntryNode, "MDOrderPriority", MDOrderPriority)
			XMLUtil.SaveAttribute(loMDEntryNode, "MDDisplayQty", MDDisplayQty)
		End Sub
	End Class

#End Region

#Region " Member Variables "


	''' <summary>
	''' Header fields of the snapshot. They are nullable, so a tag that never appears in parsed data
	''' leaves its field as Nothing. TransactTime is also written and parsed here but is declared on
	''' the base class.
	''' </summary>
	Public LastMsgSeqNumProcessed As Decimal?
	Public TotNumReports As Decimal?
	Public SecurityID As Decimal?
	Public RptSeq As Decimal?
	Public MDSecurityTradingStatus As Decimal?
	Public TradeDate As DateTime?
	Public LastUpdateTime As DateTime?
	Public HighLimitPrice As Decimal?
	Public LowLimitPrice As Decimal?
	Public MaxPriceVariation As Decimal?
	Public NoChunks As Decimal?
	Public CurrentChunk As Decimal?

	''' <summary>
	''' Stays Nothing until InitMessageData creates it, so every GetActive call in the ParseTag
	''' overloads depends on that initialisation having run.
	''' </summary>
	Public MDEntries As GroupList(Of MDEntry)


#End Region

	''' <summary>
	''' Creates an empty message for building in code, with the type and category fixed for this
	''' class.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.FIXMarketDataSnapshot_CMEMDP3, MessageCategory.Order)
	End Sub

	''' <summary>
	''' Passes the message version and the raw bytes on to the base constructor together with this
	''' class's fixed type and category.
	''' </summary>
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
		MyBase.New(MessageType.FIXMarketDataSnapshot_CMEMDP3, MessageCategory.Order, piMessageVersion, pbData)
	End Sub

	''' <summary>
	''' Runs the base initialisation first, then replaces the group with an empty list so that no
	''' entries carry over from earlier data.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()
        MDEntries = New GroupList(Of MDEntry)
	End Sub

	''' <summary>
	''' The tag order here defines the wire layout: the base part first, then the header tags, then
	''' the group. Any new field has to be added here and in the matching ParseTag overload to
	''' survive a round trip.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lsMessage As StringBuilder = New StringBuilder()

		lsMessage.Append(BaseBuildMessage())

		AddTag(lsMessage, "369", DecimalToString(LastMsgSeqNumProcessed), False)
		AddTag(lsMessage, "911", DecimalToString(TotNumReports), False)
		AddTag(lsMessage, "48", DecimalToString(SecurityID), False)
		AddTag(lsMessage, "83", DecimalToString(RptSeq), False)
		AddTag(lsMessage, "60", DateTimeToString(TransactTime), False)
		AddTag(lsMessage, "1682", DecimalToString(MDSecurityTradingStatus), False)
		AddTag(lsMessage, "75", DateTimeToString(TradeDate), False)
		AddTag(lsMessage, "779", DateTimeToString(LastUpdateTime), False)
		AddTag(lsMessage, "1149", DecimalToString(HighLimitPrice), False)
		AddTag(lsMessage, "1148", DecimalToString(LowLimitPrice), False)
		AddTag(lsMessage, "1143", DecimalToString(MaxPriceVariation), False)
		AddTag(lsMessage, "37709", DecimalToString(NoChunks), False)
		AddTag(lsMessage, "37710", DecimalToString(CurrentChunk), False)
		' The count comes from the list itself, so it always matches the number of entry blocks
		' that follow. For example, with two entries this writes 268=2 and then two runs of tags
		' 269 to 37706.
		AddTag(lsMessage, "268", CStr(MDEntries.Count), False)

        ' Each entry writes its tags in the same fixed order, beginning with 269. A reader can
        ' therefore treat 269 as the first tag of each block.
        For Each loEntry As MDEntry In MDEntries
            AddTag(lsMessage, "269", loEntry.MDEntryType, False)
            AddTag(lsMessage, "270", DecimalToString(loEntry.MDEntryPx), False)
            AddTag(lsMessage, "271", DecimalToString(loEntry.MDEntrySize), False)
            AddTag(lsMessage, "346", DecimalToString(loEntry.NumberOfOrders), False)
            AddTag(lsMessage, "1023", DecimalToString(loEntry.MDPriceLevel), False)
            AddTag(lsMessage, "286", DecimalToString(loEntry.OpenCloseSettlFlag), False)
            AddTag(lsMessage, "731", DecimalToString(loEntry.SettlPriceType), False)
            AddTag(lsMessage, "5796", DateTimeToString(loEntry.TradingReferenceDate), False)
            AddTag(lsMessage, "37", DecimalToString(loEntry.OrderID), False)
            AddTag(lsMessage, "37707", DecimalToString(loEntry.MDOrderPriority), False)
            AddTag(lsMessage, "37706", DecimalToString(loEntry.MDDisplayQty), False)
        Next loEntry

		' ASCII encoding turns any character outside the ASCII range, for example in MDEntryType,
		' into a question mark.
		Return Encoding.ASCII.GetBytes(lsMessage.ToString)
	End Function

	''' <summary>
	''' Parses a tag whose value arrives as text, converting it with StringToDecimal or
	''' StringToDateTime as the field needs. Returning True marks the tag as consumed; returning
	''' False leaves it to the caller.
	''' </summary>
	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
		If MyBase.ParseTag(piTag, psValue) Then
			Return True
		Else
			Select Case piTag
				Case 369	' LastMsgSeqNumProcessed As int
					LastMsgSeqNumProcessed = StringToDecimal(psValue)
				Case 911	' TotNumReports As int
					TotNumReports = StringToDecimal(psValue)
				Case 48	' SecurityID As int
					SecurityID = StringToDecimal(psValue)
				Case 83	' RptSeq As int
					RptSeq = StringToDecimal(psValue)
				Case 60	' TransactTime As UTCTimestamp
					TransactTime = StringToDateTime(psValue)
				Case 1682	' MDSecurityTradingStatus As int
					MDSecurityTradingStatus = StringToDecimal(psValue)
				Case 75	' TradeDate As LocalMktDate
					TradeDate = StringToDateTime(psValue)
				Case 779	' LastUpdateTime As UTCTimestamp
					LastUpdateTime = StringToDateTime(psValue)
				Case 1149	' HighLimitPrice As Price
					HighLimitPrice = StringToDecimal(psValue)
				Case 1148	' LowLimitPrice As Price
					LowLimitPrice = StringToDecimal(psValue)
				Case 1143	' MaxPriceVariation As Price
					MaxPriceVariation = StringToDecimal(psValue)
				Case 37709	' NoChunks As int
					NoChunks = StringToDecimal(psValue)
				Case 37710	' CurrentChunk As int
					CurrentChunk = StringToDecimal(psValue)
				' The count value itself is not stored. Only LastGroupTag is set, and the entries
				' are built up as their member tags arrive through GetActive.
				Case 268	' Group field MDEntries
                    LastGroupTag = piTag
                ' MDEntryType is copied as the raw string, because the field is text, unlike the
                ' numeric fields below.
                Case 269	' MDEntryType As char
                    MDEntries.GetActive(piTag).MDEntryType = psValue
				Case 270	' MDEntryPx As Price
					MDEntries.GetActive(piTag).MDEntryPx = StringToDecimal(psValue)
				Case 271	' MDEntrySize As Qty
					MDEntries.GetActive(piTag).MDEntrySize = StringToDecimal(psValue)
				Case 346	' NumberOfOrders As int
					MDEntries.GetActive(piTag).NumberOfOrders = StringToDecimal(psValue)
				Case 1023	' MDPriceLevel As int
					MDEntries.GetActive(piTag).MDPriceLevel = StringToDecimal(psValue)
				Case 286	' OpenCloseSettlFlag As int
					MDEntries.GetActive(piTag).OpenCloseSettlFlag = StringToDecimal(psValue)
				Case 731	' SettlPriceType As int
					MDEntries.GetActive(piTag).SettlPriceType = StringToDecimal(psValue)
				Case 5796	' TradingReferenceDate As LocalMktDate
					MDEntries.GetActive(piTag).TradingReferenceDate = StringToDateTime(psValue)
				Case 37	' OrderID As int
					MDEntries.GetActive(piTag).OrderID = StringToDecimal(psValue)
				Case 37707	' MDOrderPriority As int
					MDEntries.GetActive(piTag).MDOrderPriority = StringToDecimal(psValue)
				Case 37706	' MDDisplayQty As int
					MDEntries.GetActive(piTag).MDDisplayQty = StringToDecimal(psValue)
				' Unknown tags return False without changing any field.
				Case Else
					Return False
			End Select
			Return True
		End If
	End Function

	''' <summary>
	''' Handles only the four date-valued tags; every other tag returns False unless the base class
	''' accepts it.
	''' </summary>
	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal pdValue As DateTime?) As Boolean
		If MyBase.ParseTag(piTag, pdValue) Then
			Return True
		Else
			Select Case piTag
				Case 60	' TransactTime As UTCTimestamp
					TransactTime = pdValue
				Case 75	' TradeDate As LocalMktDate
					TradeDate = pdValue
				Case 779	' LastUpdateTime As UTCTimestamp
					LastUpdateTime = pdValue
				' A date that belongs to the group goes to the active entry, just as tag 5796 does
				' in the string overload.
				Case 5796	' TradingReferenceDate As LocalMktDate
					MDEntries.GetActive(piTag).TradingReferenceDate = pdValue
				Case Else
					Return False
			End Select
			Return True
		End If
	End Function

	''' <summary>
	''' The decimal counterpart of the string overload. It covers the numeric header and group tags,
	''' but not the date tags or the text tag 269, which return False here unless the base class
	''' accepts them.
	''' </summary>
	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal pdecValue As Decimal?) As Boolean
		If MyBase.ParseTag(piTag, pdecValue) Then
			Return True
		Else
			Select Case piTag
				Case 369	' LastMsgSeqNumProcessed As int
					LastMsgSeqNumProcessed = pdecValue
				Case 911	' TotNumReports As int
					TotNumReports = pdecValue
				Case 48	' SecurityID As int
					SecurityID = pdecValue
				Case 83	' RptSeq As int
					RptSeq = pdecValue
				Case 1682	' MDSecurityTradingStatus As int
					MDSecurityTradingStatus = pdecValue
				Case 1149	' HighLimitPrice As Price
					HighLimitPrice = pdecValue
				Case 1148	' LowLimitPrice As Price
					LowLimitPrice = pdecValue
				Case 1143	' MaxPriceVariation As Price
					MaxPriceVariation = pdecValue
				Case 37709	' NoChunks As int
					NoChunks = pdecValue
				Case 37710	' CurrentChunk As int
					CurrentChunk = pdecValue
				' Mirrors the string overload: the group count only records LastGroupTag.
				Case 268	' Group field MDEntries
                    LastGroupTag = piTag
				Case 270	' MDEntryPx As Price
					MDEntries.GetActive(piTag).MDEntryPx = pdecValue
				Case 271	' MDEntrySize As Qty
					MDEntries.GetActive(piTag).MDEntrySize = pdecValue
				Case 346	' NumberOfOrders As int
					MDEntries.GetActive(piTag).NumberOfOrders = pdecValue
				Case 1023	' MDPriceLevel As int
					MDEntries.GetActive(piTag).MDPriceLevel = pdecValue
				Case 286	' OpenCloseSettlFlag As int
					MDEntries.GetActive(piTag).OpenCloseSettlFlag = pdecValue
				Case 731	' SettlPriceType As int
					MDEntries.GetActive(piTag).SettlPriceType = pdecValue
				Case 37	' OrderID As int
					MDEntries.GetActive(piTag).OrderID = pdecValue
				Case 37707	' MDOrderPriority As int
					MDEntries.GetActive(piTag).MDOrderPriority = pdecValue
				Case 37706	' MDDisplayQty As int
					MDEntries.GetActive(piTag).MDDisplayQty = pdecValue
				Case Else
					Return False
			End Select
			Return True
		End If
	End Function

	''' <summary>
	''' Builds a throwaway XmlDocument so it can create nodes, then returns only the root element's
	''' markup.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim loOut As Xml.XmlDocument
		Dim loNode As Xml.XmlNode

		loOut = New Xml.XmlDocument

		' The root element is named after MessageType, so it matches the type passed in by the
		' constructors.
		loNode = loOut.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		loOut.AppendChild(loNode)

		' Set the base attributes
		SaveBaseAttributes(loNode)

		' Save out the object values
		XMLUtil.SaveAttribute(loNode, "LastMsgSeqNumProcessed", LastMsgSeqNumProcessed)
		XMLUtil.SaveAttribute(loNode, "TotNumReports", TotNumReports)
		XMLUtil.SaveAttribute(loNode, "SecurityID", SecurityID)
		XMLUtil.SaveAttribute(loNode, "RptSeq", RptSeq)
		XMLUtil.SaveAttribute(loNode, "TransactTime", TransactTime)
		XMLUtil.SaveAttribute(loNode, "MDSecurityTradingStatus", MDSecurityTradingStatus)
		XMLUtil.SaveAttribute(loNode, "TradeDate", TradeDate)
		XMLUtil.SaveAttribute(loNode, "LastUpdateTime", LastUpdateTime)
		XMLUtil.SaveAttribute(loNode, "HighLimitPrice", HighLimitPrice)
		XMLUtil.SaveAttribute(loNode, "LowLimitPrice", LowLimitPrice)
		XMLUtil.SaveAttribute(loNode, "MaxPriceVariation", MaxPriceVariation)
		XMLUtil.SaveAttribute(loNode, "NoChunks", NoChunks)
		XMLUtil.SaveAttribute(loNode, "CurrentChunk", CurrentChunk)

		' Entries become child elements in list order, after the header attributes have been set
		' on the root.
		For Each loMDEntry As MDEntry In MDEntries
            loMDEntry.AddMessageXML(loNode)
		Next loMDEntry

		Return loNode.OuterXml
	End Function
End Class
