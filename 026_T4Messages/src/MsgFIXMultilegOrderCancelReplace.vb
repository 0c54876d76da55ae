''' <summary>
''' Builds and reads a multileg order cancel/replace message, turning public string fields and three
''' repeating groups into FIX tag=value bytes, an XML node, and back again. InitMessageData sets
''' every field to an empty string and every group to an empty list, so the Count checks in
''' BuildMessageBytes never meet Nothing once it has run. BuildMessageBytes writes the base message
''' first and then this message's tags, but only when the version is Fidessa. ParseTag is called
''' with one tag at a time. It lets the base class claim a tag first and sends each group member tag
''' to the entry that GetActive returns. BuildMessageXML writes the same data as attributes and
''' child nodes.
''' </summary>
Public Class MsgFIXMultilegOrderCancelReplace
    Inherits MsgFIXBase

#Region "Message specific variables"
	''' <summary>
	''' Every scalar field holds its tag's raw text as received or as it will be sent; nothing here
	''' converts, validates or range-checks quantities, prices or times.
	''' </summary>
	Public OrderID As String
	Public OrigClOrdID As String
	Public ClOrdID As String
	Public Account As String
	Public SettlmntTyp As String
	Public FutSettDate As String
	Public HandlInst As String
	Public ExecInst As String
	Public MinQty As String
	Public MaxFloor As String
	Public ExDestination As String
	Public ProcessCode As String
	Public Side As String
	Public Symbol As String
	Public SymbolSfx As String
	Public SecurityID As String
	Public SecurityIDSource As String
	Public CFICode As String
	Public SecurityType As String
	Public MaturityMonthYear As String
	Public MaturityDate As String
	Public CountryOfIssue As String
	Public StrikePrice As String
	Public SecurityExchange As String
	Public SecurityDesc As String
	Public LocateReqd As String
	Public TransactTime As String
	Public OrderQty As String
	Public CashOrderQty As String
	Public OrdType As String
	Public PriceType As String
	Public Price As String
	Public StopPx As String
	Public Currency As String
	Public ComplianceID As String
	Public TimeInForce As String
	Public EffectiveTime As String
	Public ExpireDate As String
	Public ExpireTime As String
	Public OrderCapacity As String
	Public ForexReq As String
	Public SettlCurrency As String
	Public Text As String
	Public PositionEffect As String
	Public CoveredOrUncovered As String
	Public PegDifference As String
	Public DiscretionInst As String
	Public DiscretionOffset As String
	Public AccruedInterestAmt As String
	Public CustDirectedOrder As String
	Public SettlMethod As String
	Public ManualOrderIndicator As String
	''' <summary>
	''' Party entries written under count tag 453, each made of tags 448, 447 and 452; when parsed,
	''' they are filled through GetActive rather than appended directly.
	''' </summary>
	Public Parties As MsgFIXRoot.GroupList(Of FIXParty)
	''' <summary>
	''' Plain session strings, one per 336 tag; parsing appends each 336 value, so the order of the
	''' list follows the order of the tags.
	''' </summary>
	Public TradingSessions As List(Of String)
	''' <summary>
	''' Leg entries; each leg carries its own NestedParties group, whose tags 524, 525 and 538 are
	''' kept apart from the top-level party tags.
	''' </summary>
	Public Legs As MsgFIXRoot.GroupList(Of FIXLeg)
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Builds an empty outgoing message whose type and Order category are fixed, so callers only
    ''' fill the public fields.
    ''' </summary>
    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXMultilegOrderCancelReplace, T4.Messages.MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Passes the version and raw bytes to the base constructor along with the same fixed type and
    ''' category; what happens to the bytes there is up to the base class.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(T4.Messages.MessageType.FIXMultilegOrderCancelReplace, T4.Messages.MessageCategory.Order, piMessageVersion, pbData)
    End Sub
#End Region

    ''' <summary>
    ''' Base fields are reset first, then each local field. Fresh group lists here also drop any
    ''' parties, sessions or legs left from earlier use of the object.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
		OrderID = ""
		OrigClOrdID = ""
		ClOrdID = ""
		Account = ""
		SettlmntTyp = ""
		FutSettDate = ""
		HandlInst = ""
		ExecInst = ""
		MinQty = ""
		MaxFloor = ""
		ExDestination = ""
		ProcessCode = ""
		Side = ""
		Symbol = ""
		SymbolSfx = ""
		SecurityID = ""
		SecurityIDSource = ""
		CFICode = ""
		SecurityType = ""
		MaturityMonthYear = ""
		MaturityDate = ""
		CountryOfIssue = ""
		StrikePrice = ""
		SecurityExchange = ""
		SecurityDesc = ""
		LocateReqd = ""
		TransactTime = ""
		OrderQty = ""
		CashOrderQty = ""
		OrdType = ""
		PriceType = ""
		Price = ""
		StopPx = ""
		Currency = ""
		ComplianceID = ""
		TimeInForce = ""
		EffectiveTime = ""
		ExpireDate = ""
		ExpireTime = ""
		OrderCapacity = ""
		ForexReq = ""
		SettlCurrency = ""
		Text = ""
		PositionEffect = ""
		CoveredOrUncovered = ""
		PegDifference = ""
		DiscretionInst = ""
		DiscretionOffset = ""
		AccruedInterestAmt = ""
		CustDirectedOrder = ""
		SettlMethod = ""
		ManualOrderIndicator = ""
		Parties = new GroupList(Of FIXParty)
		TradingSessions = new List(Of String)
		Legs = new GroupList(Of FIXLeg)
    End Sub


#Region "Build Message"
    ''' <summary>
    ''' Example: with two parties and no trading sessions, the output holds 453=2, then 448, 447 and
    ''' 452 once per party, and no 386 tag at all.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objRet As New System.Text.StringBuilder
        objRet.Append(BaseBuildMessage())
        ' Only the Fidessa layout appends message fields; for any other version, the Select
        ' matches no case and the result holds only the base message text.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.Fidessa
				AddTag(objRet, "37", OrderID)
				' Several calls, this one included, pass False as a third argument while most do
				' not; which tags get it is part of the layout, so keep it the same when adding or
				' moving tags.
				AddTag(objRet, "41", OrigClOrdID, False)
				AddTag(objRet, "11", ClOrdID, False)
				' The party count and members are written only when parties exist, so an empty
				' list leaves out tag 453 completely.
				If Parties.Count > 0 Then
					AddTag(objRet, "453", Parties.Count, False)
					For Each objGroup As FIXParty In Parties
						AddTag(objRet, "448", objGroup.PartyID, False)
						AddTag(objRet, "447", objGroup.PartyIDSource, False)
						AddTag(objRet, "452", objGroup.PartyRole, False)
					Next
				End If
				AddTag(objRet, "1", Account)
				AddTag(objRet, "63", SettlmntTyp)
				AddTag(objRet, "64", FutSettDate)
				AddTag(objRet, "21", HandlInst)
				AddTag(objRet, "18", ExecInst)
				AddTag(objRet, "110", MinQty)
				AddTag(objRet, "111", MaxFloor)
				AddTag(objRet, "100", ExDestination)
				' Sessions follow the same rule: count tag 386 appears only when at least one
				' session is present, followed by one 336 tag per entry in list order.
				If TradingSessions.Count > 0 Then
					AddTag(objRet, "386", TradingSessions.Count, False)
					For Each strGroup As String In TradingSessions
						AddTag(objRet, "336", strGroup, False)
					Next
				End If
				AddTag(objRet, "81", ProcessCode)
				AddTag(objRet, "54", Side, False)
				AddTag(objRet, "55", Symbol)
				AddTag(objRet, "65", SymbolSfx)
				AddTag(objRet, "48", SecurityID)
				AddTag(objRet, "22", SecurityIDSource)
				AddTag(objRet, "461", CFICode)
				AddTag(objRet, "167", SecurityType)
				AddTag(objRet, "200", MaturityMonthYear)
				AddTag(objRet, "541", MaturityDate)
				AddTag(objRet, "470", CountryOfIssue)
				AddTag(objRet, "202", StrikePrice)
				AddTag(objRet, "207", SecurityExchange)
				AddTag(objRet, "107", SecurityDesc)
				' Unlike the other groups, the leg count is always written, so a message with no
				' legs still carries 555=0 with no leg tags after it.
				AddTag(objRet, "555", Legs.Count, False)
				For Each objGroup As FIXLeg In Legs
					AddTag(objRet, "600", objGroup.LegSymbol, False)
					AddTag(objRet, "602", objGroup.LegSecurityID)
					AddTag(objRet, "603", objGroup.LegSecurityIDSource)
					AddTag(objRet, "608", objGroup.LegCFICode)
					AddTag(objRet, "609", objGroup.LegSecurityType)
					AddTag(objRet, "610", objGroup.LegMaturityMonthYear)
					AddTag(objRet, "611", objGroup.LegMaturityDate)
					AddTag(objRet, "612", objGroup.LegStrikePrice)
					AddTag(objRet, "613", objGroup.LegOptAttribute)
					AddTag(objRet, "620", objGroup.LegSecurityDesc)
					AddTag(objRet, "623", objGroup.LegRatioQty)
					AddTag(objRet, "624", objGroup.LegSide)
					AddTag(objRet, "564", objGroup.LegPositionEffect)
					AddTag(objRet, "565", objGroup.LegCoveredOrUncovered)
					' Each leg's nested parties go inside that leg's tags, after 565 and before
					' 654, so they stay tied to that leg when the text is read in order.
					If objGroup.NestedParties.Count > 0 Then
						AddTag(objRet, "539", objGroup.NestedParties.Count, False)
						For Each objNestedGroup As FIXParty In objGroup.NestedParties
							AddTag(objRet, "524", objNestedGroup.PartyID, False)
							AddTag(objRet, "525", objNestedGroup.PartyIDSource, False)
							AddTag(objRet, "538", objNestedGroup.PartyRole, False)
						Next
					End If
					AddTag(objRet, "654", objGroup.LegRefID)
					AddTag(objRet, "566", objGroup.LegPrice)
					AddTag(objRet, "587", objGroup.LegSettlmntType)
					AddTag(objRet, "588", objGroup.LegFutSettDate)
				Next
				AddTag(objRet, "114", LocateReqd)
				AddTag(objRet, "60", TransactTime, False)
				AddTag(objRet, "38", OrderQty)
				AddTag(objRet, "152", CashOrderQty)
				AddTag(objRet, "40", OrdType, False)
				AddTag(objRet, "423", PriceType)
				AddTag(objRet, "44", Price)
				AddTag(objRet, "99", StopPx)
				AddTag(objRet, "15", Currency)
				AddTag(objRet, "376", ComplianceID)
				AddTag(objRet, "59", TimeInForce)
				AddTag(objRet, "168", EffectiveTime)
				AddTag(objRet, "432", ExpireDate)
				AddTag(objRet, "126", ExpireTime)
				AddTag(objRet, "528", OrderCapacity)
				AddTag(objRet, "121", ForexReq)
				AddTag(objRet, "120", SettlCurrency)
				AddTag(objRet, "58", Text)
				AddTag(objRet, "77", PositionEffect)
				AddTag(objRet, "203", CoveredOrUncovered)
				AddTag(objRet, "211", PegDifference)
				AddTag(objRet, "388", DiscretionInst)
				AddTag(objRet, "389", DiscretionOffset)
				AddTag(objRet, "159", AccruedInterestAmt)
				AddTag(objRet, "1029", CustDirectedOrder)
				AddTag(objRet, "1193", SettlMethod)
				AddTag(objRet, "1028", ManualOrderIndicator)
        End Select
        ' ASCII encoding replaces any character outside 7-bit ASCII in a field with a question
        ' mark, so such text does not survive the trip through the bytes.
        Return System.Text.Encoding.ASCII.GetBytes(objRet.ToString)
    End Function
#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' Returns True when the tag is recognised, either by the base class or here, and False
    ''' otherwise. Tags for scalar fields overwrite the field, so a repeated tag keeps its last
    ''' value.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        ' The base class gets first chance at every tag; any tag it claims never reaches the cases
        ' below, even if a local case lists it.
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        Else
            Select Case piTag
				Case 37
				OrderID = psValue
				Case 41
				OrigClOrdID = psValue
				Case 11
				ClOrdID = psValue
				Case 1
				Account = psValue
				Case 63
				SettlmntTyp = psValue
				Case 64
				FutSettDate = psValue
				Case 21
				HandlInst = psValue
				Case 18
				ExecInst = psValue
				Case 110
				MinQty = psValue
				Case 111
				MaxFloor = psValue
				Case 100
				ExDestination = psValue
				Case 81
				ProcessCode = psValue
				Case 54
				Side = psValue
				Case 55
				Symbol = psValue
				Case 65
				SymbolSfx = psValue
				Case 48
				SecurityID = psValue
				Case 22
				SecurityIDSource = psValue
				Case 461
				CFICode = psValue
				Case 167
				SecurityType = psValue
				Case 200
				MaturityMonthYear = psValue
				Case 541
				MaturityDate = psValue
				Case 470
				CountryOfIssue = psValue
				Case 202
				StrikePrice = psValue
				Case 207
				SecurityExchange = psValue
				Case 107
				SecurityDesc = psValue
				Case 114
				LocateReqd = psValue
				Case 60
				TransactTime = psValue
				Case 38
				OrderQty = psValue
				Case 152
				CashOrderQty = psValue
				Case 40
				OrdType = psValue
				Case 423
				PriceType = psValue
				Case 44
				Price = psValue
				Case 99
				StopPx = psValue
				Case 15
				Currency = psValue
				Case 376
				ComplianceID = psValue
				Case 59
				TimeInForce = psValue
				Case 168
				EffectiveTime = psValue
				Case 432
				ExpireDate = psValue
				Case 126
				ExpireTime = psValue
				Case 528
				OrderCapacity = psValue
				Case 121
				ForexReq = psValue
				Case 120
				SettlCurrency = psValue
				Case 58
				Text = psValue
				Case 77
				PositionEffect = psValue
				Case 203
				CoveredOrUncovered = psValue
				Case 211
				PegDifference = psValue
				Case 388
				DiscretionInst = psValue
				Case 389
				DiscretionOffset = psValue
				Case 159
				AccruedInterestAmt = psValue
				Case 1029
				CustDirectedOrder = psValue
				Case 1193
				SettlMethod = psValue
				Case 1028
				ManualOrderIndicator = psValue
				' Count tags 453, 386, 555 and 539 are accepted but their values are dropped;
				' group sizes come from the member tags actually parsed, not from the stated
				' count.
				Case 453
				Case 448
				' Which party entry takes the value depends on GetActive, which receives the tag
				' number, so member tags must arrive in the order the group was written for each
				' entry to be filled correctly.
				Parties.GetActive(piTag).PartyID = psValue
				Case 447
				Parties.GetActive(piTag).PartyIDSource = psValue
				Case 452
				Parties.GetActive(piTag).PartyRole = psValue
				Case 386
				Case 336
				' Sessions skip GetActive and are appended directly; parsing into an object that
				' already holds sessions adds to them rather than replacing them.
				TradingSessions.Add(psValue)
				Case 555
				Case 600
				Legs.GetActive(piTag).LegSymbol = psValue
				Case 602
				Legs.GetActive(piTag).LegSecurityID = psValue
				Case 603
				Legs.GetActive(piTag).LegSecurityIDSource = psValue
				Case 608
				Legs.GetActive(piTag).LegCFICode = psValue
				Case 609
				Legs.GetActive(piTag).LegSecurityType = psValue
				Case 610
				Legs.GetActive(piTag).LegMaturityMonthYear = psValue
				Case 611
				Legs.GetActive(piTag).LegMaturityDate = psValue
				Case 612
				Legs.GetActive(piTag).LegStrikePrice = psValue
				Case 613
				Legs.GetActive(piTag).LegOptAttribute = psValue
				Case 620
				Legs.GetActive(piTag).LegSecurityDesc = psValue
				Case 623
				Legs.GetActive(piTag).LegRatioQty = psValue
				Case 624
				Legs.GetActive(piTag).LegSide = psValue
				Case 564
				Legs.GetActive(piTag).LegPositionEffect = psValue
				Case 565
				Legs.GetActive(piTag).LegCoveredOrUncovered = psValue
				Case 539
				Case 524
				' A nested party tag goes first to the active leg and then to that leg's active
				' nested party, so it must come after the tags that set up its leg.
				Legs.GetActive(piTag).NestedParties.GetActive(piTag).PartyID = psValue
				Case 525
				Legs.GetActive(piTag).NestedParties.GetActive(piTag).PartyIDSource = psValue
				Case 538
				Legs.GetActive(piTag).NestedParties.GetActive(piTag).PartyRole = psValue
				Case 654
				Legs.GetActive(piTag).LegRefID = psValue
				Case 566
				Legs.GetActive(piTag).LegPrice = psValue
				Case 587
				Legs.GetActive(piTag).LegSettlmntType = psValue
				Case 588
				Legs.GetActive(piTag).LegFutSettDate = psValue
            ' Unknown tags return False and change nothing, so the caller can decide how to handle
            ' them.
            Case Else
                Return False
            End Select
            ' Reached by every matched case, including the empty count-tag cases, so those tags
            ' count as handled.
            Return True
        End If
    End Function
#End Region

#Region "Build XML Message"
    ''' <summary>
    ''' The root element is named after the message type's text, with base attributes written before
    ''' the message's own attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim objDoc As New System.Xml.XmlDocument
        Dim objMsgNode As System.Xml.XmlNode
        objMsgNode = objDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        objDoc.AppendChild(objMsgNode)
        SaveBaseAttributes(objMsgNode)
		' All these calls pass False as the last argument; only the session calls below leave it
		' out.
		XMLUtil.SaveAttribute(objMsgNode, "OrderID", OrderID, False)
		XMLUtil.SaveAttribute(objMsgNode, "OrigClOrdID", OrigClOrdID, False)
		XMLUtil.SaveAttribute(objMsgNode, "ClOrdID", ClOrdID, False)
		XMLUtil.SaveAttribute(objMsgNode, "Account", Account, False)
		XMLUtil.SaveAttribute(objMsgNode, "SettlmntTyp", SettlmntTyp, False)
		XMLUtil.SaveAttribute(objMsgNode, "FutSettDate", FutSettDate, False)
		XMLUtil.SaveAttribute(objMsgNode, "HandlInst", HandlInst, False)
		XMLUtil.SaveAttribute(objMsgNode, "ExecInst", ExecInst, False)
		XMLUtil.SaveAttribute(objMsgNode, "MinQty", MinQty, False)
		XMLUtil.SaveAttribute(objMsgNode, "MaxFloor", MaxFloor, False)
		XMLUtil.SaveAttribute(objMsgNode, "ExDestination", ExDestination, False)
		XMLUtil.SaveAttribute(objMsgNode, "ProcessCode", ProcessCode, False)
		XMLUtil.SaveAttribute(objMsgNode, "Side", Side, False)
		XMLUtil.SaveAttribute(objMsgNode, "Symbol", Symbol, False)
		XMLUtil.SaveAttribute(objMsgNode, "SymbolSfx", SymbolSfx, False)
		XMLUtil.SaveAttribute(objMsgNode, "SecurityID", SecurityID, False)
		XMLUtil.SaveAttribute(objMsgNode, "SecurityIDSource", SecurityIDSource, False)
		XMLUtil.SaveAttribute(objMsgNode, "CFICode", CFICode, False)
		XMLUtil.SaveAttribute(objMsgNode, "SecurityType", SecurityType, False)
		XMLUtil.SaveAttribute(objMsgNode, "MaturityMonthYear", MaturityMonthYear, False)
		XMLUtil.SaveAttribute(objMsgNode, "MaturityDate", MaturityDate, False)
		XMLUtil.SaveAttribute(objMsgNode, "CountryOfIssue", CountryOfIssue, False)
		XMLUtil.SaveAttribute(objMsgNode, "StrikePrice", StrikePrice, False)
		XMLUtil.SaveAttribute(objMsgNode, "SecurityExchange", SecurityExchange, False)
		XMLUtil.SaveAttribute(objMsgNode, "SecurityDesc", SecurityDesc, False)
		XMLUtil.SaveAttribute(objMsgNode, "LocateReqd", LocateReqd, False)
		XMLUtil.SaveAttribute(objMsgNode, "TransactTime", TransactTime, False)
		XMLUtil.SaveAttribute(objMsgNode, "OrderQty", OrderQty, False)
		XMLUtil.SaveAttribute(objMsgNode, "CashOrderQty", CashOrderQty, False)
		XMLUtil.SaveAttribute(objMsgNode, "OrdType", OrdType, False)
		XMLUtil.SaveAttribute(objMsgNode, "PriceType", PriceType, False)
		XMLUtil.SaveAttribute(objMsgNode, "Price", Price, False)
		XMLUtil.SaveAttribute(objMsgNode, "StopPx", StopPx, False)
		XMLUtil.SaveAttribute(objMsgNode, "Currency", Currency, False)
		XMLUtil.SaveAttribute(objMsgNode, "ComplianceID", ComplianceID, False)
		XMLUtil.SaveAttribute(objMsgNode, "TimeInForce", TimeInForce, False)
		XMLUtil.SaveAttribute(objMsgNode, "EffectiveTime", EffectiveTime, False)
		XMLUtil.SaveAttribute(objMsgNode, "ExpireDate", ExpireDate, False)
		XMLUtil.SaveAttribute(objMsgNode, "ExpireTime", ExpireTime, False)
		XMLUtil.SaveAttribute(objMsgNode, "OrderCapacity", OrderCapacity, False)
		XMLUtil.SaveAttribute(objMsgNode, "ForexReq", ForexReq, False)
		XMLUtil.SaveAttribute(objMsgNode, "SettlCurrency", SettlCurrency, False)
		XMLUtil.SaveAttribute(objMsgNode, "Text", Text, False)
		XMLUtil.SaveAttribute(objMsgNode, "PositionEffect", PositionEffect, False)
		XMLUtil.SaveAttribute(objMsgNode, "CoveredOrUncovered", CoveredOrUncovered, False)
		XMLUtil.SaveAttribute(objMsgNode, "PegDifference", PegDifference, False)
		XMLUtil.SaveAttribute(objMsgNode, "DiscretionInst", DiscretionInst, False)
		XMLUtil.SaveAttribute(objMsgNode, "DiscretionOffset", DiscretionOffset, False)
		XMLUtil.SaveAttribute(objMsgNode, "AccruedInterestAmt", AccruedInterestAmt, False)
		XMLUtil.SaveAttribute(objMsgNode, "CustDirectedOrder", CustDirectedOrder, False)
		XMLUtil.SaveAttribute(objMsgNode, "SettlMethod", SettlMethod, False)
		XMLUtil.SaveAttribute(objMsgNode, "ManualOrderIndicator", ManualOrderIndicator, False)
		' The party and leg XML is written by each entry's own AddMessageXML, which adds to the
		' message node in list order.
		For Each objGroup As FIXParty In Parties
			objGroup.AddMessageXML(objMsgNode)
		Next
		' Each session becomes its own child element named TradingSessions, holding one
		' TradingSession attribute, so two sessions produce two sibling elements.
		For Each strGroup as String In TradingSessions
			Dim objNode As System.Xml.XmlNode = objDoc.CreateNode(Xml.XmlNodeType.Element, "TradingSessions", "")
			objMsgNode.AppendChild(objNode)
			XMLUtil.SaveAttribute(objNode, "TradingSession", strGroup)
		Next
		For Each objGroup As FIXLeg In Legs
			objGroup.AddMessageXML(objMsgNode)
		Next
        ' Only the message node's markup is returned, not the whole document, so no XML
        ' declaration is included.
        Return objMsgNode.OuterXml
    End Function
#End Region


End Class
