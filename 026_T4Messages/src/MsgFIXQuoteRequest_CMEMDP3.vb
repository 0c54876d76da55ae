' Holds a quote request message: a request ID and a repeating group of Symbol records, converted
' to tag=value bytes and to XML. BuildMessageBytes writes the base message, then the header tags,
' then count tag 146 followed by each symbol's tags. The ParseTag overloads take one tag at a
' time, offering it to the base class first and sending group tags to the entry that
' Symbols.GetActive returns. BuildMessageXML writes one element with a Symbol child for each
' entry.
Imports System.Text


Public Class MsgFIXQuoteRequest_CMEMDP3
	Inherits MsgFIXBase_CMEMDP3

#Region " Data Class "

	''' <summary>
	''' One record of the Symbols group. It is written as tags 55, 48, 537, 38 and 54 in that order
	''' and as a Symbol child element in XML. Symbol starts as an empty string, while the numeric
	''' fields stay Nothing until they are set.
	''' </summary>
	Public Class Symbol
		Public Symbol As String = ""	' string
		Public SecurityID As Decimal? 	   	' int
		Public QuoteType As Decimal? 	   	' int
		Public OrderQty As Decimal? 	   	' int
		Public Side As Decimal? 	   	' int

		Public Sub AddMessageXML(ByVal poNode As Xml.XmlNode)
			Dim loSymbolNode As Xml.XmlNode

			loSymbolNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Symbol", "")
			poNode.AppendChild(loSymbolNode)

			XMLUtil.SaveAttribute(loSymbolNode, "Symbol", Symbol)
			XMLUtil.SaveAttribute(loSymbolNode, "SecurityID", SecurityID)
			XMLUtil.SaveAttribute(loSymbolNode, "QuoteType", QuoteType)
			XMLUtil.SaveAttribute(loSymbolNode, "OrderQty", OrderQty)
			XMLUtil.SaveAttribute(loSymbolNode, "Side", Side)
		End Sub
	End Class

#End Region

#Region " Member Variables "


	''' <summary>
	''' Initialised to an empty string here and reset to one in InitMessageData, so it is never
	''' Nothing when written.
	''' </summary>
	Public QuoteReqID As String = ""	' String
	Public Symbols As GroupList(Of Symbol)


#End Region

	Public Sub New()
		MyBase.New(MessageType.FIXQuoteRequest_CMEMDP3, MessageCategory.Order)
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
		MyBase.New(MessageType.FIXQuoteRequest_CMEMDP3, MessageCategory.Order, piMessageVersion, pbData)
	End Sub

	''' <summary>
	''' Resets both members declared here after the base initialisation. Symbols stays Nothing until
	''' this runs, and every GetActive call depends on it.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()
        Symbols = New GroupList(Of Symbol)
        QuoteReqID = ""
	End Sub

	''' <summary>
	''' Writes the base part first, then the header tags, then the group. TransactTime and
	''' MatchEventIndicator are declared on the base class.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lsMessage As StringBuilder = New StringBuilder()

		lsMessage.Append(BaseBuildMessage())

		AddTag(lsMessage, "60", DateTimeToString(TransactTime), False)
		AddTag(lsMessage, "5799", DecimalToString(MatchEventIndicator), False)
		AddTag(lsMessage, "131", QuoteReqID, False)
		' The count is taken from the list, so three symbols give 146=3 followed by three blocks
		' that each start with tag 55.
		AddTag(lsMessage, "146", CStr(Symbols.Count), False)

        For Each loEntry As Symbol In Symbols
            AddTag(lsMessage, "55", loEntry.Symbol, False)
            AddTag(lsMessage, "48", DecimalToString(loEntry.SecurityID), False)
            AddTag(lsMessage, "537", DecimalToString(loEntry.QuoteType), False)
            AddTag(lsMessage, "38", DecimalToString(loEntry.OrderQty), False)
            AddTag(lsMessage, "54", DecimalToString(loEntry.Side), False)
        Next loEntry

		Return Encoding.ASCII.GetBytes(lsMessage.ToString)
	End Function

	''' <summary>
	''' Returns True when this class or the base consumes the tag, and False otherwise. Symbol and
	''' QuoteReqID are copied as raw text, while the numeric tags go through StringToDecimal.
	''' </summary>
	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
		If MyBase.ParseTag(piTag, psValue) Then
			Return True
		Else
			Select Case piTag
				Case 60	' TransactTime As UTCTimestamp
					TransactTime = StringToDateTime(psValue)
				Case 5799	' MatchEventIndicator As MultipleCharValue
					MatchEventIndicator = StringToDecimal(psValue)
				Case 131	' QuoteReqID As String
					QuoteReqID = psValue
				' The count value is not stored; only LastGroupTag is set before the member tags
				' arrive.
				Case 146	' Group field Symbols
                    LastGroupTag = piTag
                Case 55	' Symbol As string
                    Symbols.GetActive(piTag).Symbol = psValue
				Case 48	' SecurityID As int
					Symbols.GetActive(piTag).SecurityID = StringToDecimal(psValue)
				Case 537	' QuoteType As int
					Symbols.GetActive(piTag).QuoteType = StringToDecimal(psValue)
				Case 38	' OrderQty As int
					Symbols.GetActive(piTag).OrderQty = StringToDecimal(psValue)
				Case 54	' Side As int
					Symbols.GetActive(piTag).Side = StringToDecimal(psValue)
				Case Else
					Return False
			End Select
			Return True
		End If
	End Function

	''' <summary>
	''' Only TransactTime arrives as a date here; every other tag returns False unless the base
	''' class accepts it.
	''' </summary>
	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal pdValue As DateTime?) As Boolean
		If MyBase.ParseTag(piTag, pdValue) Then
			Return True
		Else
			Select Case piTag
				Case 60	' TransactTime As UTCTimestamp
					TransactTime = pdValue
				Case Else
					Return False
			End Select
			Return True
		End If
	End Function

	''' <summary>
	''' Covers the numeric tags only. The text tags 55 and 131 return False here unless the base
	''' class accepts them.
	''' </summary>
	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal pdecValue As Decimal?) As Boolean
		If MyBase.ParseTag(piTag, pdecValue) Then
			Return True
		Else
			Select Case piTag
				Case 5799	' MatchEventIndicator As MultipleCharValue
					MatchEventIndicator = pdecValue
				Case 146	' Group field Symbols
                    LastGroupTag = piTag
				Case 48	' SecurityID As int
					Symbols.GetActive(piTag).SecurityID = pdecValue
				Case 537	' QuoteType As int
					Symbols.GetActive(piTag).QuoteType = pdecValue
				Case 38	' OrderQty As int
					Symbols.GetActive(piTag).OrderQty = pdecValue
				Case 54	' Side As int
					Symbols.GetActive(piTag).Side = pdecValue
				Case Else
					Return False
			End Select
			Return True
		End If
	End Function

	''' <summary>
	''' The root element is named after MessageType and receives the base attributes first, then the
	''' header fields. Each Symbol is added as a child element in list order.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim loOut As Xml.XmlDocument
		Dim loNode As Xml.XmlNode

		loOut = New Xml.XmlDocument

		loNode = loOut.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		loOut.AppendChild(loNode)

		' Set the base attributes
		SaveBaseAttributes(loNode)

		' Save out the object values
		XMLUtil.SaveAttribute(loNode, "TransactTime", TransactTime)
		XMLUtil.SaveAttribute(loNode, "MatchEventIndicator", MatchEventIndicator)
		XMLUtil.SaveAttribute(loNode, "QuoteReqID", QuoteReqID)

		For Each loSymbol As Symbol In Symbols
            loSymbol.AddMessageXML(loNode)
		Next loSymbol

		Return loNode.OuterXml
	End Function
End Class
