' Quote acknowledgement and quote cancel messages are held as string fields that convert three
' ways: to FIX tag=value bytes, from inbound tags one at a time, and to an XML element. Each class
' resets its fields in InitMessageData. BuildMessageBytes writes the base header and then a tag
' layout chosen by message version, and ParseTag offers each tag to the base class before its own
' Select. Repeating groups live in GroupList collections, and parsing reaches the current set or
' entry through GetActive, passing the tag number. The acknowledgement has CME, ICE and Euronext
' Optiq layouts; the cancel has only an ICE layout.
Imports System.Text
Imports System.Xml

''' <summary>
''' Quote acknowledgement whose fields are a superset of the tags used by the three exchange
''' layouts, so any one message leaves many of them empty.
''' </summary>
Public Class MsgFIXQuoteAcknowledgment
	Inherits MsgFIXBase

#Region "MsgData"
	Public QuoteReqID As String
	Public QuoteAckStatus As String
	Public ExchangeQuoteReqID As String
	Public QuoteID As String
	Public QuoteRejectReason As String
	Public MMAccount As String
	''' <summary>
	''' Kept as the raw tag 9772 text, not a number, like every other scalar field here.
	''' </summary>
	Public NoProcessedEntries As String
	Public MMProtectionReset As String
	Public Text As String
	Public RefTagID As String
	Public QuoteResponseID As String
	Public MarketSegmentID As String
	Public ManualOrderIndicator As String
	Public Memo As String
	Public AvgPXIndicator As String
	Public AvgPxGroupID As String
	Public ClearingTradePriceType As String

	Public RFQReqID As String
	Public OriginatorUserID As String
	Public RiskProtectionReset As String
	Public PreTradeAnonymity As String
	Public RFQSide As String
	Public RFQMarketID As String
	Public RFQQuantity As String
	''' <summary>
	''' Each quote set owns its own QuoteEntries list, and the byte builders write entries only
	''' through these nested lists.
	''' </summary>
	Public QuoteSets As GroupList(Of FIXQuoteSet)
	''' <summary>
	''' Message-level entry list, filled only by ParseTag (tags 28547 to 21009) and emitted only by
	''' BuildMessageXML, never by BuildMessageBytes.
	''' </summary>
	Public QuoteEntries As GroupList(Of FIXQuoteEntry)
	Public RFQTransactTime As String
	Public ClientMessageSendingTime As String
	Public OEGINFromMember As String
	Public BookINTime As String
	Public BookOUTTime As String
	Public OEGINFromME As String
	Public OEGOUTToME As String
	Public AccountCode As String
	Public LPRole As String
	Public ClearingInstruction As String
	Public Account As String
	Public TechnicalOrdType As String
	Public PostingAction As String
	Public AckQualifiers As String

	Public ClearingFirm As String
	Public ClearingAccount As String
	Public CustomerAccountRefID As String
	Public CTICode As String
	Public TransactTime As String
	''' <summary>
	''' Carried by tag 9060 in the ICE layout; the field name is used as spelled in the XML
	''' attribute too.
	''' </summary>
	Public AccetanceTime As String

#End Region

	Public Sub New()
		MyBase.New(MessageType.FIXQuoteAcknowledgment, MessageCategory.Order)
	End Sub

	''' <summary>
	''' Builds a message from received bytes, passing the version and raw data to the base
	''' constructor.
	''' </summary>
	Public Sub New(piMessageVersion As Short, pbData As Byte())
		MyBase.New(MessageType.FIXQuoteAcknowledgment, MessageCategory.Order, piMessageVersion, pbData)
	End Sub

	''' <summary>
	''' The base fields are reset first, then both group lists are replaced with new empty ones so a
	''' reused instance does not keep earlier sets or entries.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()

		QuoteSets = New GroupList(Of FIXQuoteSet)
		QuoteReqID = ""
		QuoteAckStatus = ""
		ExchangeQuoteReqID = ""
		QuoteID = ""
		QuoteRejectReason = ""
		MMAccount = ""
		NoProcessedEntries = ""
		MMProtectionReset = ""
		Text = ""
		RefTagID = ""
		QuoteResponseID = ""
		MarketSegmentID = ""
		QuoteEntries = New GroupList(Of FIXQuoteEntry)
		ManualOrderIndicator = ""
		Memo = ""
		RFQReqID = ""
		OriginatorUserID = ""
		RiskProtectionReset = ""
		PreTradeAnonymity = ""
		RFQSide = ""
		RFQMarketID = ""
		RFQQuantity = ""
		AvgPXIndicator = ""
		AvgPxGroupID = ""
		ClearingTradePriceType = ""

		ClearingFirm = ""
		ClearingAccount = ""
		CustomerAccountRefID = ""
		CTICode = ""
		TransactTime = ""
		AccetanceTime = ""
	End Sub


	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lsb As New StringBuilder
		lsb.Append(BaseBuildMessage())
		Dim lFIXVer As FIXUtil.FixMessageVersion = MessageVersion

		Select Case lFIXVer

			Case FIXUtil.FixMessageVersion.CME
				AddTag(lsb, "131", QuoteReqID)
				AddTag(lsb, "1028", ManualOrderIndicator)
				AddTag(lsb, "297", QuoteAckStatus)
				AddTag(lsb, "9770", ExchangeQuoteReqID)
				AddTag(lsb, "117", QuoteID)
				AddTag(lsb, "300", QuoteRejectReason)
				AddTag(lsb, "9771", MMAccount)
				AddTag(lsb, "9772", NoProcessedEntries)
				AddTag(lsb, "9773", MMProtectionReset)
				AddTag(lsb, "58", Text)
				AddTag(lsb, "371", RefTagID)
				' The set count is written even when it is zero, unlike the Euronext branch, which
				' omits the whole group when there are no sets.
				AddTag(lsb, "296", QuoteSets.Count)

				For Each lbs As FIXQuoteSet In QuoteSets
					AddTag(lsb, "302", lbs.QuoteSetID)
					' Tags 304 and 295 both carry the live entry count, so a set with 3 entries
					' writes 304=3 and then 295=3; the parsed TotQuoteEntries value is not used
					' here.
					AddTag(lsb, "304", lbs.QuoteEntries.Count)

					AddTag(lsb, "295", lbs.QuoteEntries.Count)
					For Each lbu In lbs.QuoteEntries
						AddTag(lsb, "299", lbu.QuoteEntryID)
						AddTag(lsb, "55", lbu.Symbol)
						AddTag(lsb, "107", lbu.SecurityDesc)
						AddTag(lsb, "167", lbu.SecurityType)
						AddTag(lsb, "48", lbu.SecurityID)
						AddTag(lsb, "22", lbu.SecurityIDSource)
						AddTag(lsb, "368", lbu.QuoteEntryRejectReason)
					Next
				Next
				' These trailing tags pass True as the extra AddTag argument, which the group tags
				' above do not.
				AddTag(lsb, "1091", PreTradeAnonymity, True)
				AddTag(lsb, "5149", Memo, True)
				AddTag(lsb, "819", AvgPXIndicator, True)
				AddTag(lsb, "1731", AvgPxGroupID, True)
				AddTag(lsb, "1598", ClearingTradePriceType, True)


			' ICE orders the request and RFQ identifiers first and adds clearing and account tags
			' before the groups.
			Case FIXUtil.FixMessageVersion.ICE
				AddTag(lsb, "117", QuoteID)
				AddTag(lsb, "131", QuoteReqID)
				AddTag(lsb, "644", RFQReqID)
				AddTag(lsb, "9212", RFQSide)
				AddTag(lsb, "9213", RFQTransactTime)
				AddTag(lsb, "9210", RFQMarketID)
				AddTag(lsb, "9211", RFQQuantity)
				AddTag(lsb, "9139", OriginatorUserID)
				AddTag(lsb, "9050", RiskProtectionReset)
				AddTag(lsb, "297", QuoteAckStatus)
				AddTag(lsb, "300", QuoteRejectReason)
				AddTag(lsb, "58", Text)
				AddTag(lsb, "439", ClearingFirm)
				AddTag(lsb, "440", ClearingAccount)
				AddTag(lsb, "9195", AccountCode)
				AddTag(lsb, "9207", CustomerAccountRefID)
				AddTag(lsb, "9208", CTICode)
				AddTag(lsb, "60", TransactTime)
				AddTag(lsb, "9060", AccetanceTime)
				AddTag(lsb, "296", QuoteSets.Count)
				For Each lbs As FIXQuoteSet In QuoteSets
					AddTag(lsb, "302", lbs.QuoteSetID)
					' Unlike CME, each ICE set also carries its underlying symbol and security ID.
					AddTag(lsb, "311", lbs.UnderlyingSymbol)
					AddTag(lsb, "309", lbs.UnderlyingSecurityID)
					AddTag(lsb, "304", lbs.QuoteEntries.Count)
					AddTag(lsb, "295", lbs.QuoteEntries.Count)
					For Each lbu In lbs.QuoteEntries
						AddTag(lsb, "299", lbu.QuoteEntryID)
						AddTag(lsb, "55", lbu.Symbol)
						AddTag(lsb, "368", lbu.QuoteEntryRejectReason)
						' The reject reason text follows the reject code for each entry.
						AddTag(lsb, "9051", lbu.QuoteEntryRejectReasonText)
					Next
				Next

			' Timestamps come first in this layout, each passed with True.
			Case FIXUtil.FixMessageVersion.EuronextOptiq
				AddTag(lsb, "21005", ClientMessageSendingTime, True)
				AddTag(lsb, "5979", OEGINFromMember, True)
				AddTag(lsb, "21002", BookINTime, True)
				AddTag(lsb, "21003", BookOUTTime, True)
				AddTag(lsb, "7765", OEGINFromME, True)
				AddTag(lsb, "7764", OEGOUTToME, True)
				AddTag(lsb, "117", QuoteID)
				AddTag(lsb, "297", QuoteAckStatus)
				AddTag(lsb, "6399", AccountCode)
				AddTag(lsb, "20021", LPRole)
				AddTag(lsb, "577", ClearingInstruction, True)
				AddTag(lsb, "1", Account, True)
				AddTag(lsb, "9941", TechnicalOrdType, True)
				AddTag(lsb, "7443", PostingAction, True)
				AddTag(lsb, "21014", AckQualifiers, True)
				' With no quote sets, neither the count nor any set tag is written.
				If QuoteSets.Count > 0 Then
					AddTag(lsb, "296", QuoteSets.Count, True)
					For Each lQuoteSet In QuoteSets

						AddTag(lsb, "302", lQuoteSet.QuoteSetID, True)
						' 304 is still written for an empty set, as 304=0, while 295 and the entry
						' tags below are skipped.
						AddTag(lsb, "304", lQuoteSet.QuoteEntries.Count, True)
						If lQuoteSet.QuoteEntries.Count > 0 Then
							AddTag(lsb, "295", lQuoteSet.QuoteEntries.Count)
							For Each lQuote As FIXQuoteEntry In lQuoteSet.QuoteEntries

								AddTag(lsb, "299", lQuote.QuoteEntryID, True)
								AddTag(lsb, "1747", lQuote.BidQuoteID, True)
								AddTag(lsb, "1748", lQuote.OfferQuoteID, True)
								AddTag(lsb, "48", lQuote.SecurityID)
								AddTag(lsb, "22", lQuote.SecurityIDSource)
								AddTag(lsb, "20020", lQuote.EMM)
								AddTag(lsb, "9934", lQuote.BidErrorCode)
								AddTag(lsb, "9935", lQuote.OfferErrorCode)
								AddTag(lsb, "21008", lQuote.BuyRevisionIndicator)
								AddTag(lsb, "21009", lQuote.SellRevisionIndicator)
							Next

						End If
					Next
				End If


		End Select

		' ASCII encoding turns any non-ASCII character in a field into a question mark.
		Return Encoding.ASCII.GetBytes(lsb.ToString)
	End Function


	''' <summary>
	''' Returns True when the base class or this Select recognises the tag, storing its value, and
	''' False for any other tag.
	''' </summary>
	Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
		Dim lbRet As Boolean
		If MyBase.ParseTag(piTag, psValue) Then
			lbRet = True
		Else
			' Assumes success, and the Case Else below clears it.
			lbRet = True
			Select Case piTag
				Case 131
					QuoteReqID = psValue
				Case 1028
					ManualOrderIndicator = psValue
				Case 5149
					Memo = psValue
				Case 297
					QuoteAckStatus = psValue
				Case 9770
					ExchangeQuoteReqID = psValue
				Case 117
					QuoteID = psValue
				Case 300
					QuoteRejectReason = psValue
				' The set count is accepted but not stored; QuoteSets is filled only through the
				' member tags that follow.
				Case 296
				Case 9771
					MMAccount = psValue
				Case 9772
					NoProcessedEntries = psValue
				Case 9773
					MMProtectionReset = psValue
				Case 58
					Text = psValue
				Case 371
					RefTagID = psValue
				Case 693
					QuoteResponseID = psValue
				Case 1300
					MarketSegmentID = psValue
				Case 644
					RFQReqID = psValue
				Case 9139
					OriginatorUserID = psValue
				Case 9050
					RiskProtectionReset = psValue
				Case 1091
					PreTradeAnonymity = psValue
				Case 9210
					RFQMarketID = psValue
				Case 9211
					RFQQuantity = psValue
				Case 9212
					RFQSide = psValue
				Case 9213
					RFQTransactTime = psValue
				Case 819
					AvgPXIndicator = psValue
				Case 1731
					AvgPxGroupID = psValue
				Case 1598
					ClearingTradePriceType = psValue
				Case 21005
					ClientMessageSendingTime = psValue
				Case 5979
					OEGINFromMember = psValue
				Case 21002
					BookINTime = psValue
				Case 21003
					BookOUTTime = psValue
				Case 7765
					OEGINFromME = psValue
				Case 7764
					OEGOUTToME = psValue
				Case 6399
					AccountCode = psValue
				Case 20021
					LPRole = psValue
				Case 577
					ClearingInstruction = psValue
				Case 1
					Account = psValue
				Case 9941
					TechnicalOrdType = psValue
				Case 7443
					PostingAction = psValue
				Case 21014
					AckQualifiers = psValue
				' Set-level tags write into whichever set GetActive returns for the tag.
				Case 302
					QuoteSets.GetActive(piTag).QuoteSetID = psValue
				Case 304
					QuoteSets.GetActive(piTag).TotQuoteEntries = psValue
				Case 311
					QuoteSets.GetActive(piTag).UnderlyingSymbol = psValue
				Case 309
					QuoteSets.GetActive(piTag).UnderlyingSecurityID = psValue
				Case 295
					' The entry count is not stored; GetActive is called and its result discarded.
					QuoteSets.GetActive(piTag)
				Case 299
					' Entry tags go two levels deep: the active set, then the active entry within
					' that set.
					QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).QuoteEntryID = psValue
				Case 55
					QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).Symbol = psValue
				Case 60
					TransactTime = psValue
				Case 107
					QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).SecurityDesc = psValue
				Case 167
					QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).SecurityType = psValue
				Case 48
					QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).SecurityID = psValue
				Case 22
					QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).SecurityIDSource = psValue
				Case 368
					QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).QuoteEntryRejectReason = psValue
				Case 9051
					QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).QuoteEntryRejectReasonText = psValue

				' These tags, including the Euronext bid and offer IDs and error codes, are stored
				' in the message-level QuoteEntries list, not in the entries under the active
				' quote set.
				Case 28547
					QuoteEntries.GetActive(piTag).BidCxlSize = psValue
				Case 28548
					QuoteEntries.GetActive(piTag).OfferCxlSize = psValue
				Case 1167
					QuoteEntries.GetActive(piTag).QuoteEntryStatus = psValue
				Case 1747
					QuoteEntries.GetActive(piTag).BidQuoteID = psValue
				Case 1748
					QuoteEntries.GetActive(piTag).OfferQuoteID = psValue
				Case 20020
					QuoteEntries.GetActive(piTag).EMM = psValue
				Case 9934
					QuoteEntries.GetActive(piTag).BidErrorCode = psValue
				Case 9935
					QuoteEntries.GetActive(piTag).OfferErrorCode = psValue
				Case 21008
					QuoteEntries.GetActive(piTag).BuyRevisionIndicator = psValue
				Case 21009
					QuoteEntries.GetActive(piTag).SellRevisionIndicator = psValue

				Case 439
					ClearingFirm = psValue
				Case 440
					ClearingAccount = psValue
				Case 9060
					AccetanceTime = psValue
				' Tags 9195 and 6399 both write AccountCode, so when both appear the later one
				' wins.
				Case 9195
					AccountCode = psValue
				Case 9207
					CustomerAccountRefID = psValue
				Case 9208
					CTICode = psValue
				Case Else
					lbRet = False
			End Select
		End If
		Return lbRet
	End Function

	''' <summary>
	''' The root element is named after the message type, carries the base attributes and then one
	''' attribute per field, followed by child nodes for the groups.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim lDoc As New XmlDocument()
		Dim lmsgRoot = lDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		lDoc.AppendChild(lmsgRoot)

		SaveBaseAttributes(lmsgRoot)


		XMLUtil.SaveAttribute(lmsgRoot, "QuoteReqID", QuoteReqID, False)
		XMLUtil.SaveAttribute(lmsgRoot, "ManualOrderIndicator", ManualOrderIndicator, False)
		XMLUtil.SaveAttribute(lmsgRoot, "Memo", Memo, False)
		XMLUtil.SaveAttribute(lmsgRoot, "QuoteAckStatus", QuoteAckStatus, False)
		XMLUtil.SaveAttribute(lmsgRoot, "ExchangeQuoteReqID", ExchangeQuoteReqID, False)
		XMLUtil.SaveAttribute(lmsgRoot, "QuoteID", QuoteID, False)
		XMLUtil.SaveAttribute(lmsgRoot, "QuoteRejectReason", QuoteRejectReason, False)
		XMLUtil.SaveAttribute(lmsgRoot, "MMAccount", MMAccount, False)
		XMLUtil.SaveAttribute(lmsgRoot, "NoProcessedEntries", NoProcessedEntries, False)
		XMLUtil.SaveAttribute(lmsgRoot, "MMProtectionReset", MMProtectionReset, False)
		' The attribute for Text is written in lower case as "text".
		XMLUtil.SaveAttribute(lmsgRoot, "text", Text, False)
		XMLUtil.SaveAttribute(lmsgRoot, "RefTagID", RefTagID, False)
		XMLUtil.SaveAttribute(lmsgRoot, "QuoteResponseID", QuoteResponseID, False)
		XMLUtil.SaveAttribute(lmsgRoot, "MarketSegmentID", MarketSegmentID, False)
		XMLUtil.SaveAttribute(lmsgRoot, "RFQReqID", RFQReqID, False)
		XMLUtil.SaveAttribute(lmsgRoot, "OriginatorUserID", OriginatorUserID, False)
		XMLUtil.SaveAttribute(lmsgRoot, "RiskProtectionReset", RiskProtectionReset, False)
		XMLUtil.SaveAttribute(lmsgRoot, "PreTradeAnonymity", PreTradeAnonymity, False)
		XMLUtil.SaveAttribute(lmsgRoot, "RFQSide", RFQSide, False)
		XMLUtil.SaveAttribute(lmsgRoot, "RFQTransactTime", RFQTransactTime, False)
		XMLUtil.SaveAttribute(lmsgRoot, "RFQMarketID", RFQMarketID, False)
		XMLUtil.SaveAttribute(lmsgRoot, "RFQQuantity", RFQQuantity, False)
		XMLUtil.SaveAttribute(lmsgRoot, "AvgPXIndicator", AvgPXIndicator, False)
		XMLUtil.SaveAttribute(lmsgRoot, "AvgPxGroupID", AvgPxGroupID, False)
		XMLUtil.SaveAttribute(lmsgRoot, "ClearingTradePriceType", ClearingTradePriceType, False)

		XMLUtil.SaveAttribute(lmsgRoot, "ClientMessageSendingTime", ClientMessageSendingTime, False)
		XMLUtil.SaveAttribute(lmsgRoot, "OEGINFromMember", OEGINFromMember, False)
		XMLUtil.SaveAttribute(lmsgRoot, "BookINTime", BookINTime, False)
		XMLUtil.SaveAttribute(lmsgRoot, "BookOUTTime", BookOUTTime, False)
		XMLUtil.SaveAttribute(lmsgRoot, "OEGINFromME", OEGINFromME, False)
		XMLUtil.SaveAttribute(lmsgRoot, "OEGOUTToME", OEGOUTToME, False)
		XMLUtil.SaveAttribute(lmsgRoot, "AccountCode", AccountCode, False)
		XMLUtil.SaveAttribute(lmsgRoot, "LPRole", LPRole, False)

		XMLUtil.SaveAttribute(lmsgRoot, "ClearingInstruction", ClearingInstruction, False)
		XMLUtil.SaveAttribute(lmsgRoot, "Account", Account, False)
		XMLUtil.SaveAttribute(lmsgRoot, "TechnicalOrdType", TechnicalOrdType, False)
		XMLUtil.SaveAttribute(lmsgRoot, "PostingAction", PostingAction, False)
		XMLUtil.SaveAttribute(lmsgRoot, "AckQualifiers", AckQualifiers, False)

		' These four calls omit the final False argument that the surrounding calls pass.
		XMLUtil.SaveAttribute(lmsgRoot, "ClearingFirm", ClearingFirm)
		XMLUtil.SaveAttribute(lmsgRoot, "ClearingAccount", ClearingAccount)
		XMLUtil.SaveAttribute(lmsgRoot, "CustomerAccountRefID", CustomerAccountRefID)
		XMLUtil.SaveAttribute(lmsgRoot, "CTICode", CTICode)
		XMLUtil.SaveAttribute(lmsgRoot, "TransactTime", TransactTime, False)
		XMLUtil.SaveAttribute(lmsgRoot, "AccetanceTime", AccetanceTime, False)

		' Quote sets serialise themselves under the root, and then the message-level entries do
		' the same.
		For Each lbs In QuoteSets
			lbs.AddMessageXML(lmsgRoot)
		Next
		For Each lbs In QuoteEntries
			lbs.AddMessageXML(lmsgRoot)
		Next

		' The root element's OuterXml is returned, so no XML declaration is included.
		Return lmsgRoot.OuterXml
	End Function


End Class

''' <summary>
''' Quote cancel message whose byte form is defined only for ICE; any other version yields just the
''' base message.
''' </summary>
Public Class MsgFixQuoteCancel
	Inherits MsgFIXBase

#Region "MsgData"
	Public QuoteID As String
	Public QuoteCancelType As String
	Public OriginatorUserID As String
	''' <summary>
	''' Uses the nested QuoteEntry class below rather than FIXQuoteEntry.
	''' </summary>
	Public QuoteEntries As GroupList(Of QuoteEntry)
#End Region

	Public Sub New()
		MyBase.New(MessageType.FixQuoteCancel, MessageCategory.Order)
	End Sub

	Public Sub New(piMessageVersion As Short, pbData As Byte())
		MyBase.New(MessageType.FixQuoteCancel, MessageCategory.Order, piMessageVersion, pbData)
	End Sub
	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()
		QuoteID = ""
		QuoteCancelType = ""
		OriginatorUserID = ""
		QuoteEntries = New GroupList(Of QuoteEntry)
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lsb As New StringBuilder
		lsb.Append(BaseBuildMessage())
		Dim lFIXVer As FIXUtil.FixMessageVersion = MessageVersion

		Select Case lFIXVer
			Case FIXUtil.FixMessageVersion.ICE
				AddTag(lsb, "117", QuoteID)
				AddTag(lsb, "298", QuoteCancelType)
				AddTag(lsb, "9139", OriginatorUserID)
				' The entry count goes before the entries; each entry writes its symbol, then
				' three underlying tags passed with True.
				AddTag(lsb, "295", QuoteEntries.Count)
				For Each lbs In QuoteEntries
					AddTag(lsb, "55", lbs.Symbol)
					AddTag(lsb, "311", lbs.UnderlyingSymbol, True)
					AddTag(lsb, "309", lbs.UnderlyingSecurityID, True)
					AddTag(lsb, "462", lbs.UnderlyingProduct, True)
				Next
		End Select
		Return Encoding.ASCII.GetBytes(lsb.ToString)
	End Function

	''' <summary>
	''' Top-level tags set scalar fields, the four entry tags fill the entry GetActive returns, and
	''' the 295 count is accepted without being stored.
	''' </summary>
	Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean

		Dim lbRet As Boolean

		If MyBase.ParseTag(piTag, psValue) Then
			lbRet = True
		Else
			lbRet = True
			Select Case piTag
				Case 117
					QuoteID = psValue
				Case 298
					QuoteCancelType = psValue
				Case 9139
					OriginatorUserID = psValue
				Case 55
					QuoteEntries.GetActive(piTag).Symbol = psValue
				Case 311
					QuoteEntries.GetActive(piTag).UnderlyingSymbol = psValue
				Case 309
					QuoteEntries.GetActive(piTag).UnderlyingSecurityID = psValue
				Case 462
					QuoteEntries.GetActive(piTag).UnderlyingProduct = psValue
				Case 295
				Case Else
					lbRet = False
			End Select
		End If
		Return lbRet
	End Function

	''' <summary>
	''' Unlike the acknowledgement, each entry is written here as a QuoteEntry child element with
	''' four attributes, instead of serialising itself.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim lxDoc As New XmlDocument()
		Dim lmsgRoot = lxDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		lxDoc.AppendChild(lmsgRoot)
		SaveBaseAttributes(lmsgRoot)
		XMLUtil.SaveAttribute(lmsgRoot, "QuoteID", QuoteID, False)
		XMLUtil.SaveAttribute(lmsgRoot, "QuoteCancelType", QuoteCancelType, False)
		XMLUtil.SaveAttribute(lmsgRoot, "OriginatorUserID", OriginatorUserID, False)
		For Each lbs In QuoteEntries
			Dim node As XmlNode
			node = lxDoc.CreateNode(XmlNodeType.Element, "QuoteEntry", "")
			lmsgRoot.AppendChild(node)
			XMLUtil.SaveAttribute(node, "Symbol", lbs.Symbol, False)
			XMLUtil.SaveAttribute(node, "UnderlyingSymbol", lbs.UnderlyingSymbol, False)
			XMLUtil.SaveAttribute(node, "UnderlyingSecurityID", lbs.UnderlyingSecurityID, False)
			XMLUtil.SaveAttribute(node, "UnderlyingProduct", lbs.UnderlyingProduct, False)

		Next
		Return lmsgRoot.OuterXml
	End Function

	''' <summary>
	''' Plain holder for one cancel entry; parsing and output are handled by the enclosing class.
	''' </summary>
	Public Class QuoteEntry
		Public Symbol As String
		Public UnderlyingSymbol As String
		Public UnderlyingSecurityID As String
		Public UnderlyingProduct As String
	End Class
End Class
