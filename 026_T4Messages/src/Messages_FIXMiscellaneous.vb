' Four FIX message types built on MsgFIXBase share one life cycle. InitMessageData resets every
' field to an empty string or a fresh group object. ParseTag takes one tag number and value at a
' time, BuildMessageBytes renders tag text as ASCII, and BuildMessageXML renders an element whose
' values are attributes. Each ParseTag offers the tag to the base class first and returns False
' only for tags that neither level recognises. Repeating groups are filled through GetActive on a
' group list and written back as a count tag followed by each entry's tags in a fixed order.
Option Strict Off
Option Explicit On


''' <summary>
''' User defined strategy
''' Part of T4
''' </summary>
Public Class MsgFIXUserDefinedStrategy
	Inherits MsgFIXBase
	
	' Fields
	Public SecurityResponseID As String
	Public SecurityResponseType As String
	Public SecurityReqID As String
	''' <summary>
	''' Instrument details for the strategy, including its legs, block details and alternate IDs;
	''' most tag handling below reads or writes through this object rather than through fields of
	''' this class.
	''' </summary>
	Public Symbol As FIXSymbol
	Public TransactTime As String
	
	' Constructor
	Public Sub New()
		' Fixes the message type to FIXUserDefinedStrategy and the category to Misc.
		MyBase.New(T4.Messages.MessageType.FIXUserDefinedStrategy, T4.Messages.MessageCategory.Misc)
	End Sub
	
	''' <summary>
	''' Lets a derived class reuse this field layout and tag handling under a different message type
	''' while keeping the Misc category.
	''' </summary>
	Protected Sub New(penMsgType As MessageType)
		MyBase.New(penMsgType, T4.Messages.MessageCategory.Misc)
	End Sub

	''' <summary>
	''' Passes the received version and raw bytes to the base constructor together with this class's
	''' own message type.
	''' </summary>
	Public Sub New(piMessageVersion As Int16, pbData As Byte())
		MyBase.New(T4.Messages.MessageType.FIXUserDefinedStrategy, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
	End Sub
	
	''' <summary>
	''' Byte-based counterpart of the protected constructor, for derived classes that supply their
	''' own message type.
	''' </summary>
	Protected Sub New(penMsgType As MessageType, piMessageVersion As Int16, pbData As Byte())
		MyBase.New(penMsgType, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		' The base reset runs before this class's fields are cleared, so base state is reset no
		' matter what happens to the fields below.
		BaseInitMessageData()
		
		SecurityResponseID = ""
		SecurityResponseType = ""
		SecurityReqID = ""
		' Symbol is replaced with a new FIXSymbol rather than cleared, so no instrument data from
		' earlier content survives on this instance.
		Symbol = New FIXSymbol()
		TransactTime = ""
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim sFIX As System.Text.StringBuilder
		
		sFIX = New System.Text.StringBuilder()
		
		' The base header text comes first and the body tags are appended after it; only the ICE
		' version adds body tags, so any other version produces just the base text.
		sFIX.Append(BaseBuildMessage())

		'version
		Select Case CType(Me.MessageVersion, FIXUtil.FixMessageVersion)
			Case FIXUtil.FixMessageVersion.ICE
				
				' The first three tags use AddTag's default for the trailing argument. Most later
				' tags pass True, while the group counts 457 and 555 and the leg tags 600 and 624
				' pass False.
				AddTag(sFIX, "322", SecurityResponseID)
				AddTag(sFIX, "323", SecurityResponseType)
				AddTag(sFIX, "320", SecurityReqID)
				AddTag(sFIX, "9052", Symbol.MarketTypeID, True)
				AddTag(sFIX, "55", Symbol.Symbol, True)
				AddTag(sFIX, "48", Symbol.SecurityID, True)
				AddTag(sFIX, "22", Symbol.SecurityIDSource, True)
				AddTag(sFIX, "207", Symbol.SecurityExchange, True)
				AddTag(sFIX, "9048", Symbol.StrategySecurityID, True)
				AddTag(sFIX, "9055", Symbol.UnderlyingStrategySymbol, True)
				AddTag(sFIX, "167", Symbol.SecurityType, True)
				AddTag(sFIX, "541", Symbol.MaturityDate, True)
				AddTag(sFIX, "107", Symbol.SecurityDesc, True)
				AddTag(sFIX, "326", Symbol.SecurityTradingStatus, True)
				AddTag(sFIX, "762", Symbol.SecuritySubType, True)
				AddTag(sFIX, "996", Symbol.UnitofMeasure, True)
				AddTag(sFIX, "9064", Symbol.ExchangeSilo, True)
				AddTag(sFIX, "60", TransactTime, True)
				AddTag(sFIX, "9011", Symbol.LegDealsSuppressed, True)
				AddTag(sFIX, "9013", Symbol.IncrementPrice, True)
				AddTag(sFIX, "9014", Symbol.IncrementQty, True)
				AddTag(sFIX, "9015", Symbol.MinPrice, True)
				AddTag(sFIX, "9016", Symbol.MaxPrice, True)
				AddTag(sFIX, "9083", Symbol.NumOfDecimalPrice, True)
				AddTag(sFIX, "9084", Symbol.NumOfDecimalQty, True)
				AddTag(sFIX, "9061", Symbol.ProductID, True)
				AddTag(sFIX, "9030", Symbol.BaseNumLots, True)
				AddTag(sFIX, "9091", Symbol.ClearedAlias, True)
				AddTag(sFIX, "9092", Symbol.Denominator, True)
				AddTag(sFIX, "9002", Symbol.ImpliedType, True)
				AddTag(sFIX, "9040", Symbol.OffExchangeIncremenetPrice, True)
				AddTag(sFIX, "9041", Symbol.OffExchangeIncremenetQty, True)
				AddTag(sFIX, "9100", Symbol.PriceDenomination, True)
				AddTag(sFIX, "9101", Symbol.PriceUnit, True)
				AddTag(sFIX, "9185", Symbol.NumOfDecimalStrikePrice, True)
				AddTag(sFIX, "9022", Symbol.NumOfCycles, True)
				AddTag(sFIX, "9024", Symbol.LotSizeMultiplier, True)
				AddTag(sFIX, "9203", Symbol.BlockOnly, True)
				AddTag(sFIX, "9204", Symbol.FlexAllowed, True)
				AddTag(sFIX, "9205", Symbol.GTAllowed, True)
				AddTag(sFIX, "9215", Symbol.MiFIDRegulatedMarket, True)
				AddTag(sFIX, "9062", Symbol.ProductName, True)
				AddTag(sFIX, "9200", Symbol.StripType, True)
				AddTag(sFIX, "9202", Symbol.StripName, True)
				AddTag(sFIX, "9300", Symbol.HubID, True)
				AddTag(sFIX, "9301", Symbol.HubName, True)
				AddTag(sFIX, "9302", Symbol.HubAlias, True)
				AddTag(sFIX, "9303", Symbol.PhysicalCode, True)
				AddTag(sFIX, "9034", Symbol.OverrideBlockMin, True)
				' The block-details count is written before its entries, and each entry writes
				' 9071, 9072 and 9073 in that order. For example, two entries produce 9070
				' followed by 9071, 9072, 9073, 9071, 9072, 9073. Changing this order would change
				' where each entry starts in the group.
				AddTag(sFIX, "9070", Symbol.BlockDetails.Count, True)
				For Each oBlk As FIXBlockDetails In Symbol.BlockDetails
					AddTag(sFIX, "9071", oBlk.BlockDetailsBlockType, True)
					AddTag(sFIX, "9072", oBlk.BlockDetailsTradeType, True)
					AddTag(sFIX, "9073", oBlk.BlockDetailsMinQty, True)
				Next

				AddTag(sFIX, "9217", Symbol.TestMarketIndicator, True)
				AddTag(sFIX, "9133", Symbol.ScreenTickValue, True)
				AddTag(sFIX, "9134", Symbol.BlockTickValue, True)
				' Same count-then-entries layout as above: each alternate ID writes 458 and then
				' 459.
				AddTag(sFIX, "457", Symbol.UnderlyingSecurityAltIDs.Count, False) 'Securities where the same security may be known or trading under multiple identifiers
				For Each oSecurityAltID As FIXSecurityAltID In Symbol.UnderlyingSecurityAltIDs
					AddTag(sFIX, "458", oSecurityAltID.SecurityAltID, True)
					AddTag(sFIX, "459", oSecurityAltID.SecurityAltIDSource, True)
				Next

				AddTag(sFIX, "58", Symbol.Text, True)
				' Each leg begins with 600, so that tag marks where each leg starts. The remaining
				' leg tags, including the ratio numerator and denominator tags 9623 to 9567,
				' follow in the same order for every leg.
				AddTag(sFIX, "555", Symbol.Legs.Count, False)
				For Each oLeg As FIXLeg In Symbol.Legs
					AddTag(sFIX, "600", oLeg.LegSymbol, False)
					AddTag(sFIX, "609", oLeg.LegSecurityType, True)
					AddTag(sFIX, "624", oLeg.LegSide, False)
					AddTag(sFIX, "623", oLeg.LegRatioQty, True)
					AddTag(sFIX, "566", oLeg.LegPrice, True)
					AddTag(sFIX, "764", oLeg.LegSecuritySubType, True)
					AddTag(sFIX, "1017", oLeg.LegOptionDelta, True)

					AddTag(sFIX, "9623", oLeg.LegRatioQtyDenominator, True)
					AddTag(sFIX, "9624", oLeg.LegRatioQtyNumerator, True)
					AddTag(sFIX, "9566", oLeg.LegRatioPriceDenominator, True)
					AddTag(sFIX, "9567", oLeg.LegRatioPriceNumerator, True)
				Next
		End Select

		'close message
		Return System.Text.Encoding.ASCII.GetBytes(sFIX.ToString())
		
	End Function

	Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
		' The base class sees every tag first; a tag it accepts never reaches the cases below,
		' even if a case here names it.
		If (MyBase.ParseTag(piTag, psValue) = True) Then
			Return True
		Else
			'get message details based on version
			Select Case piTag
				Case FIXUtil.Fields.SecurityIDSource
					Symbol.SecurityIDSource = psValue
				Case FIXUtil.Fields.MarketTypeID
					Symbol.MarketTypeID = psValue
				Case FIXUtil.Fields.SecurityID
					Symbol.SecurityID = psValue
				Case FIXUtil.Fields.Symbol
					Symbol.Symbol = psValue
				Case FIXUtil.Fields.Text
					Symbol.Text = psValue
				Case FIXUtil.Fields.TransactTime
					TransactTime = psValue
				Case FIXUtil.Fields.SecurityDesc
					Symbol.SecurityDesc = psValue
				Case FIXUtil.Fields.SecurityType
					Symbol.SecurityType = psValue
				Case FIXUtil.Fields.SecurityExchange
					Symbol.SecurityExchange = psValue
				Case FIXUtil.Fields.SecurityReqID
					' CType from String to String leaves the value unchanged, so this case assigns
					' just as the others do.
					SecurityReqID = CType(psValue, String)
				Case FIXUtil.Fields.SecurityResponseID
					SecurityResponseID = CType(psValue, String)
				Case FIXUtil.Fields.SecurityResponseType
					SecurityResponseType = CType(psValue, String)
				Case FIXUtil.Fields.SecurityTradingStatus
					Symbol.SecurityTradingStatus = CType(psValue, String)
				Case FIXUtil.Fields.MaturityDate
					Symbol.MaturityDate = psValue
				Case FIXUtil.Fields.LegPrice
					' Leg values are not tracked by an index here. The tag number is handed to the
					' Legs group list, and the value goes into whichever entry GetActive returns.
					Symbol.Legs.GetActive(piTag).LegPrice = psValue
				Case FIXUtil.Fields.LegSymbol
					Symbol.Legs.GetActive(piTag).LegSymbol = psValue
				Case FIXUtil.Fields.LegSecurityType
					Symbol.Legs.GetActive(piTag).LegSecurityType = psValue
				Case FIXUtil.Fields.LegQty
					Symbol.Legs.GetActive(piTag).LegRatioQty = psValue
				Case FIXUtil.Fields.LegSide
					Symbol.Legs.GetActive(piTag).LegSide = psValue
				Case FIXUtil.Fields.LegSecuritySubType
					Symbol.Legs.GetActive(piTag).LegSecuritySubType = psValue
				Case FIXUtil.Fields.SecuritySubType
					Symbol.SecuritySubType = psValue
				Case FIXUtil.Fields.UnitOfMeasure
					Symbol.UnitofMeasure = psValue
				Case FIXUtil.Fields.LegOptionDelta
					Symbol.Legs.GetActive(piTag).LegOptionDelta = psValue
				Case FIXUtil.Fields.ImpliedType
					Symbol.ImpliedType = psValue
				Case FIXUtil.Fields.LegDealsSuppressed
					Symbol.LegDealsSuppressed = psValue
				Case FIXUtil.Fields.IncrementPrice
					Symbol.IncrementPrice = psValue
				Case FIXUtil.Fields.IncrementQty
					Symbol.IncrementQty = psValue
				Case FIXUtil.Fields.MinPrice
					Symbol.MinPrice = psValue
				Case FIXUtil.Fields.MaxPrice
					Symbol.MaxPrice = psValue
				Case FIXUtil.Fields.NumOfCycles
					Symbol.NumOfCycles = psValue
				Case FIXUtil.Fields.LotSizeMultiplier
					Symbol.LotSizeMultiplier = psValue
				Case FIXUtil.Fields.BaseNumLots
					Symbol.BaseNumLots = psValue
				Case FIXUtil.Fields.OverrideBlockMin
					Symbol.OverrideBlockMin = psValue
				' The OffExchangeStep tags are stored in the Symbol members named
				' OffExchangeIncremenet, which BuildMessageBytes writes back as 9040 and 9041.
				Case FIXUtil.Fields.OffExchangeStepPrice
					Symbol.OffExchangeIncremenetPrice = psValue
				Case FIXUtil.Fields.OffExchangeStepQty
					Symbol.OffExchangeIncremenetQty = psValue
				Case FIXUtil.Fields.StrategySecurityID
					Symbol.StrategySecurityID = psValue
				Case FIXUtil.Fields.UnderlyingStrategySymbol
					Symbol.UnderlyingStrategySymbol = psValue
				Case FIXUtil.Fields.ProductID
					Symbol.ProductID = psValue
				Case FIXUtil.Fields.ProductName
					Symbol.ProductName = psValue
				Case FIXUtil.Fields.ExchangeSilo
					Symbol.ExchangeSilo = psValue
				Case FIXUtil.Fields.BlockDetailsBlockType
					' Block-detail values are routed through GetActive on the BlockDetails list in
					' the same way as leg values.
					Symbol.BlockDetails.GetActive(piTag).BlockDetailsBlockType = psValue
				Case FIXUtil.Fields.BlockDetailsTradeType
					Symbol.BlockDetails.GetActive(piTag).BlockDetailsTradeType = psValue
				Case FIXUtil.Fields.BlockDetailsMinQty
					Symbol.BlockDetails.GetActive(piTag).BlockDetailsMinQty = psValue
				Case FIXUtil.Fields.NumOfDecimalPrice
					Symbol.NumOfDecimalPrice = psValue
				Case FIXUtil.Fields.NumOfDecimalQty
					Symbol.NumOfDecimalQty = psValue
				Case FIXUtil.Fields.ClearedAlias
					Symbol.ClearedAlias = psValue
				Case FIXUtil.Fields.Denominator
					Symbol.Denominator = psValue

				Case FIXUtil.Fields.PriceDenomination
					Symbol.PriceDenomination = psValue
				Case FIXUtil.Fields.PriceUnit
					Symbol.PriceUnit = psValue
				Case FIXUtil.Fields.NumOfDecimalStrikePrice
					Symbol.NumOfDecimalStrikePrice = psValue
				Case FIXUtil.Fields.StripType
					Symbol.StripType = psValue

				Case FIXUtil.Fields.StripName
					Symbol.StripName = psValue

				Case FIXUtil.Fields.BlockOnly
					Symbol.BlockOnly = psValue
				Case FIXUtil.Fields.FlexAllowed
					Symbol.FlexAllowed = psValue
				Case FIXUtil.Fields.GTAllowed
					Symbol.GTAllowed = psValue
				Case FIXUtil.Fields.MiFIDRegulatedMarket
					Symbol.MiFIDRegulatedMarket = psValue
				Case FIXUtil.Fields.TestMarketIndicator
					Symbol.TestMarketIndicator = psValue
				Case FIXUtil.Fields.ScreenTickValue
					Symbol.ScreenTickValue = psValue
				Case FIXUtil.Fields.BlockTickValue
					Symbol.BlockTickValue = psValue
				Case FIXUtil.Fields.HubID
					Symbol.HubID = psValue
				Case FIXUtil.Fields.HubName
					Symbol.HubName = psValue
				Case FIXUtil.Fields.HubAlias
					Symbol.HubAlias = psValue
				Case FIXUtil.Fields.PhysicalCode
					Symbol.PhysicalCode = psValue

				Case FIXUtil.Fields.LegRatioQtyDenominator
					Symbol.Legs.GetActive(piTag).LegRatioQtyDenominator = psValue
				Case FIXUtil.Fields.LegRatioQtyNumerator
					Symbol.Legs.GetActive(piTag).LegRatioQtyNumerator = psValue
				Case FIXUtil.Fields.LegRatioPriceDenominator
					Symbol.Legs.GetActive(piTag).LegRatioPriceDenominator = psValue
				Case FIXUtil.Fields.LegRatioPriceNumerator
					Symbol.Legs.GetActive(piTag).LegRatioPriceNumerator = psValue

				Case FIXUtil.Fields.UnderlyingSecurityAltIDs
					' This tag only calls GetActive and discards the result; any effect comes from
					' the group list itself.
					Symbol.Underlyings.GetActive(piTag)
				Case FIXUtil.Fields.UnderlyingSecurityAltID
					' Nested groups work in two steps. GetActive first picks the underlying entry,
					' then picks the alternate-ID entry inside it, and both steps receive the same
					' tag.
					Symbol.Underlyings.GetActive(piTag).UnderlyingSecurityAltID.GetActive(piTag).SecurityAltID = psValue
				Case FIXUtil.Fields.UnderlyingSecurityAltIDSource
					Symbol.Underlyings.GetActive(piTag).UnderlyingSecurityAltID.GetActive(piTag).SecurityAltIDSource = psValue

				' The group-count tags are accepted but their values are ignored. Group entries
				' are reached through GetActive rather than sized from the count, and because
				' these tags match a case, the method returns True instead of reporting them as
				' unknown.
				Case FIXUtil.Fields.LegCount, FIXUtil.Fields.BlockDetails    'Noop

				Case Else
					Return False
			End Select

			' Every matched case falls through to this line, including the no-op cases, so True
			' means the tag was recognised at this level.
			Return True
		End If
	End Function

	''' <summary>
	''' Builds a single root element named after the message type. Base attributes are written
	''' first, then this class's fields, and finally Symbol appends its own XML beneath the same
	''' node.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		'create the xml document
		Dim oDOM As System.Xml.XmlDocument
		Dim oNode As System.Xml.XmlNode

		oDOM = New System.Xml.XmlDocument()

		'assign the message values to the xdm
		oNode = oDOM.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
		oDOM.AppendChild(oNode)
		SaveBaseAttributes(oNode)
		XMLUtil.SaveAttribute(oNode, "SecurityResponseID", SecurityResponseID)
		XMLUtil.SaveAttribute(oNode, "SecurityResponseType", SecurityResponseType)
		XMLUtil.SaveAttribute(oNode, "SecurityReqID", SecurityReqID)
		' TransactTime alone passes False to SaveAttribute; the three ID attributes above use its
		' default.
		XMLUtil.SaveAttribute(oNode, "TransactTime", TransactTime, False)
		Symbol.AddMessageXML(oNode)

		'build and return the message xml
		Return oNode.OuterXml
	End Function
End Class

''' <summary>
''' User notification
''' Part of T4
''' </summary>
Public Class MsgFIXUserNotification
	Inherits MsgFIXBase

	' Fields
	Public UserStatus As String
	Public ReturnCode As String
	Public Text As String
	Public SecurityIDSource As String
	Public SecurityID As String
       ''' <summary>
       ''' The throttle, matching-engine and trade-manager fields are parsed and saved to XML, but
       ''' neither version in BuildMessageBytes writes them.
       ''' </summary>
       Public RiskID As String
       Public ThrottleTimeInterval As String
       Public ThrottleNoMsgs As String
       Public ThrottleDisconnectLimit As String
       Public MatchingEngineStatus As String
       Public TradeManagerStatus As String
	Public ClientIDCode As String
	Public ExecutionDecision As String
	Public DirectElectronicAccess As String
	Public LogicalAccessID As String
	Public RiskFamily As String
	''' <summary>
	''' Party entries are filled one tag at a time through GetActive, and each entry renders its own
	''' XML.
	''' </summary>
	Public Parties As MsgFIXRoot.GroupList(Of FIXParty)
	Public InstrumentScopes As GroupList(Of FIXInstrumentScope)


	' Constructors
	Public Sub New()
		' Unlike the other classes in this file, this message is placed in the Order category.
		MyBase.New(T4.Messages.MessageType.FixUserNotification, T4.Messages.MessageCategory.Order)
	End Sub


	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(T4.Messages.MessageType.FixUserNotification, T4.Messages.MessageCategory.Order, piMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()

		UserStatus = ""
		ReturnCode = ""
		Text = ""
		SecurityIDSource = ""
		SecurityID = ""
           RiskID = ""
           ThrottleTimeInterval = ""
           ThrottleNoMsgs = ""
           ThrottleDisconnectLimit = ""
           MatchingEngineStatus = ""
           TradeManagerStatus = ""

           ClientIDCode = ""
           ExecutionDecision = ""
           DirectElectronicAccess = ""
           LogicalAccessID = ""
           RiskFamily = ""

           ' Both group lists are recreated on every reset, so earlier parties and scopes are
           ' dropped rather than appended to.
           Parties = New GroupList(Of FIXParty)()
		InstrumentScopes = New GroupList(Of FIXInstrumentScope)()
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim sFIX As System.Text.StringBuilder

		sFIX = New System.Text.StringBuilder()

		sFIX.Append(BaseBuildMessage())

		'version
		Select Case CType(Me.MessageVersion, FIXUtil.FixMessageVersion)
			' The LiffeUTP layout is flat, with no repeating groups. It writes ReturnCode, the
			' security IDs, RiskID and the 2001x/2002x/2101x client fields.
			Case FIXUtil.FixMessageVersion.LiffeUTP
				AddTag(sFIX, "926", UserStatus) 'UserStatus 1=Logged in 2=Logged out 3=Password changes 897=New user 36=Channels and throttle updated 37=Password update
				AddTag(sFIX, "5555", ReturnCode, True)
				AddTag(sFIX, "58", Text, True)
				AddTag(sFIX, "22", SecurityIDSource, True)
				AddTag(sFIX, "48", SecurityID, True)
				AddTag(sFIX, "5837", RiskID, True)
				AddTag(sFIX, "20051", ClientIDCode, True)
				AddTag(sFIX, "20128", ExecutionDecision, True)
				AddTag(sFIX, "21017", DirectElectronicAccess, True)

			' The Euronext Optiq layout writes the party group and the optional instrument-scope
			' group. Of the single fields it writes only UserStatus, LogicalAccessID, Text and
			' RiskFamily.
			Case FIXUtil.FixMessageVersion.EuronextOptiq

				AddTag(sFIX, "926", UserStatus) 'UserStatus 1=Logged in 2=Logged out 3=Password changes 897=New user 36=Channels and throttle updated 37=Password update
				' No Count check guards the party group, unlike the instrument-scope group below.
				' Each party writes 448, 447, 452 and 2376 in that order.
				AddTag(sFIX, "453", Parties.Count, False) 'NoPartyID
				For Each oParty As FIXParty In Parties
					AddTag(sFIX, "448", oParty.PartyID, False)
					AddTag(sFIX, "447", oParty.PartyIDSource, False)
					AddTag(sFIX, "452", oParty.PartyRole, False)
					AddTag(sFIX, "2376", oParty.PartyRoleQualifier, False)
				Next

				AddTag(sFIX, "21021", LogicalAccessID, True)
				AddTag(sFIX, "58", Text, True)
				AddTag(sFIX, "20165", RiskFamily, True)
			
				' Scopes are written only when at least one exists. For example, with two scopes
				' the output is 1656, then 1538, 1539 and 21102 twice; with none, no scope tags
				' appear at all.
				If (InstrumentScopes.Count > 0) Then
					AddTag(sFIX, "1656", InstrumentScopes.Count, False)

					For Each oInstrumentScope As FIXInstrumentScope In InstrumentScopes
						AddTag(sFIX, "1538", oInstrumentScope.InstrumentScopeSecurityID, False)
						AddTag(sFIX, "1539", oInstrumentScope.InstrumentScopeSecurityIDSource, False)
						AddTag(sFIX, "21102", oInstrumentScope.OrderSizeLimit, False)
					Next
				End If

           End Select

           'close message
           Return System.Text.Encoding.ASCII.GetBytes(sFIX.ToString())

	End Function

	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
		' Same base-first dispatch as the strategy message: the base class sees every tag first,
		' and False is returned only for tags unknown at both levels.
		If MyBase.ParseTag(piTag, psValue) = True Then
			Return True

		Else
			'get message details based on version
			Select Case piTag
				Case FIXUtil.Fields.UserStatus
					UserStatus = psValue
				Case FIXUtil.Fields.ReturnCode
					ReturnCode = psValue
				Case FIXUtil.Fields.Text
					Text = psValue
				Case FIXUtil.Fields.SecurityIDSource
					SecurityIDSource = psValue
				Case FIXUtil.Fields.SecurityID
					SecurityID = psValue
				Case FIXUtil.Fields.RiskID
					RiskID = psValue
				Case FIXUtil.Fields.ThrottleTimeInterval
					ThrottleTimeInterval = psValue
                   Case FIXUtil.Fields.ThrottleNoMsgs
                       ThrottleNoMsgs = psValue
                   Case FIXUtil.Fields.ThrottleDisconnectLimit
                       ThrottleDisconnectLimit = psValue
                   Case FIXUtil.Fields.MatchingEngineStatus
                       MatchingEngineStatus = psValue
                   Case FIXUtil.Fields.TradeManagerStatus
                       TradeManagerStatus = psValue
                   Case FIXUtil.Fields.ClientIDCode
					ClientIDCode = psValue
				Case FIXUtil.Fields.ExecutionDecision
					ExecutionDecision = psValue
				Case FIXUtil.Fields.DirectElectronicAccess
					DirectElectronicAccess = psValue
				Case FIXUtil.Fields.LogicalAccessID
					LogicalAccessID = psValue
				Case FIXUtil.Fields.RiskFamily
					RiskFamily = psValue

				Case FIXUtil.Fields.PartyID
					' Party values go into whichever entry GetActive on Parties returns for this
					' tag.
					Parties.GetActive(piTag).PartyID = psValue
				Case FIXUtil.Fields.PartyIDSource
					Parties.GetActive(piTag).PartyIDSource = psValue
				Case FIXUtil.Fields.PartyRole
					Parties.GetActive(piTag).PartyRole = psValue
				Case FIXUtil.Fields.PartyRoleQualifier
					Parties.GetActive(piTag).PartyRoleQualifier = psValue

				Case FIXUtil.Fields.InstrumentScopeSecurityID
					' Instrument-scope values are routed the same way, through the
					' InstrumentScopes list.
					InstrumentScopes.GetActive(piTag).InstrumentScopeSecurityID = psValue
				Case FIXUtil.Fields.InstrumentScopeSecurityIDSource
					InstrumentScopes.GetActive(piTag).InstrumentScopeSecurityIDSource = psValue
				Case FIXUtil.Fields.OrderSizeLimit
					InstrumentScopes.GetActive(piTag).OrderSizeLimit = psValue

				' The group counts are accepted and ignored, so they return True; entries are
				' reached through GetActive instead.
				Case FIXUtil.Fields.NoPartyID, FIXUtil.Fields.NumOfInstrumentScopes  'noop

				Case Else
					Return False
			End Select

			Return True
		End If
	End Function

	''' <summary>
	''' Every scalar field is saved with False as the last argument. Then each party, and after that
	''' each instrument scope, appends its own XML in list order.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		'create the xml document
		Dim oDOM As System.Xml.XmlDocument
		Dim oNode As System.Xml.XmlNode

		oDOM = New System.Xml.XmlDocument()

		'assign the message values to the xdm
		oNode = oDOM.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		oDOM.AppendChild(oNode)
		SaveBaseAttributes(oNode)
		XMLUtil.SaveAttribute(oNode, "UserStatus", UserStatus, False)
		XMLUtil.SaveAttribute(oNode, "ReturnCode", ReturnCode, False)
		XMLUtil.SaveAttribute(oNode, "Text", Text, False)
		XMLUtil.SaveAttribute(oNode, "SecurityIDSource", SecurityIDSource, False)
		XMLUtil.SaveAttribute(oNode, "SecurityID", SecurityID, False)
		XMLUtil.SaveAttribute(oNode, "RiskID", RiskID, False)
		XMLUtil.SaveAttribute(oNode, "ThrottleTimeInterval", ThrottleTimeInterval, False)
		XMLUtil.SaveAttribute(oNode, "ThrottleNoMsgs", ThrottleNoMsgs, False)
		XMLUtil.SaveAttribute(oNode, "ThrottleDisconnectLimit", ThrottleDisconnectLimit, False)
		XMLUtil.SaveAttribute(oNode, "MatchingEngineStatus", MatchingEngineStatus, False)
		XMLUtil.SaveAttribute(oNode, "TradeManagerStatus", TradeManagerStatus, False)
		XMLUtil.SaveAttribute(oNode, "ClientIDCode", ClientIDCode, False)
		XMLUtil.SaveAttribute(oNode, "ExecutionDecision", ExecutionDecision, False)
		XMLUtil.SaveAttribute(oNode, "DirectElectronicAccess", DirectElectronicAccess, False)
		XMLUtil.SaveAttribute(oNode, "LogicalAccessID", LogicalAccessID, False)
		XMLUtil.SaveAttribute(oNode, "RiskFamily", RiskFamily, False)

		For Each oParty As FIXParty In Parties
			oParty.AddMessageXML(oNode)
		Next

		For Each oInstrumentScope As FIXInstrumentScope In InstrumentScopes
			oInstrumentScope.AddMessageXML(oNode)
		Next

		'build and return the message xml
		Return oNode.OuterXml
	End Function
End Class


''' <summary>
''' User request
''' Part of T4
''' </summary>
Public Class MsgFIXUserRequest
	Inherits MsgFIXBase

	' Fields
	Public UserName As String
	Public Password As String
	Public UserRequestType As String
	Public UserRequestID As String
	''' <summary>
	''' These five fields come only from ParseTag; BuildMessageBytes writes none of them.
	''' </summary>
	Public LoginOptions As String


	' Constructor
	Public Sub New()
		' Message type FIXUserRequest in the Misc category.
		MyBase.New(T4.Messages.MessageType.FIXUserRequest, T4.Messages.MessageCategory.Misc)
	End Sub


	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(T4.Messages.MessageType.FIXUserRequest, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()

		UserName = ""
		Password = ""
           UserRequestType = ""
           UserRequestID = ""
           LoginOptions = ""
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim sFIX As System.Text.StringBuilder

		sFIX = New System.Text.StringBuilder()

		' Every version falls into the no-op Case Else, so the bytes contain only the base message
		' text.
		sFIX.Append(BaseBuildMessage())

		'version
		Select Case Me.MessageVersion
			Case Else     'noop

		End Select

		'close message
		Return System.Text.Encoding.ASCII.GetBytes(sFIX.ToString())

	End Function

	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
		' The base class sees every tag first; only the five user-request tags are handled here,
		' and anything else returns False.
		If MyBase.ParseTag(piTag, psValue) = True Then
			Return True

		Else
			'get message details based on version
			Select Case piTag
				Case FIXUtil.Fields.Username
					UserName = psValue
				Case FIXUtil.Fields.Password
					Password = psValue
                   Case FIXUtil.Fields.UserRequestType
                       UserRequestType = psValue
                   Case FIXUtil.Fields.UserRequestID
                       UserRequestID = psValue
                   Case FIXUtil.Fields.LoginOptions
                       LoginOptions = psValue

                   Case Else
					Return False
			End Select

			Return True
		End If
	End Function

	Protected Overrides Function BuildMessageXML() As String
		'create the xml document
		Dim oDOM As System.Xml.XmlDocument
		Dim oNode As System.Xml.XmlNode

		oDOM = New System.Xml.XmlDocument()

		'assign the message values to the xdm
		oNode = oDOM.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
		oDOM.AppendChild(oNode)
		SaveBaseAttributes(oNode)

		' All five fields are saved as attributes, each passing False as the last argument.
		XMLUtil.SaveAttribute(oNode, "UserName", UserName, False)
		XMLUtil.SaveAttribute(oNode, "Password", Password, False)
		XMLUtil.SaveAttribute(oNode, "UserRequestType", UserRequestType, False)
		XMLUtil.SaveAttribute(oNode, "UserRequestID", UserRequestID, False)
		XMLUtil.SaveAttribute(oNode, "LoginOptions", LoginOptions, False)

		'build and return the message xml
		Return oNode.OuterXml
	End Function
End Class


''' <summary>
''' User response
''' Part of T4
''' </summary>
Public Class MsgFIXUserResponse
	Inherits MsgFIXBase

	' Fields
	Public UserName As String
	Public UserStatus As String
	Public UserRequestID As String
	Public UserStatusText As String
	''' <summary>
	''' Filled from Fields.SessionID; the field name here differs only in case from that tag name.
	''' </summary>
	Public SessionId As String


	Public Sub New()
		MyBase.New(T4.Messages.MessageType.FIXUserResponse, T4.Messages.MessageCategory.Misc)
	End Sub


	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		' Passes the received version and raw bytes to the base constructor together with the
		' FIXUserResponse type.
		MyBase.New(T4.Messages.MessageType.FIXUserResponse, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()

		UserName = ""
		UserStatus = ""
		UserRequestID = ""
		UserStatusText = ""
		SessionId = ""
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim sFIX As System.Text.StringBuilder

		sFIX = New System.Text.StringBuilder()
		' As with the user request, every version falls into the no-op case, so the output is only
		' the base message text and the five fields are not written.
		sFIX.Append(BaseBuildMessage())

		'version
		Select Case Me.MessageVersion

			Case Else 'noop
		End Select

		'close message
		Return System.Text.Encoding.ASCII.GetBytes(sFIX.ToString())

	End Function

	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
		' Base-first dispatch: the five user-response tags are handled here, and any other tag not
		' accepted by the base returns False.
		If MyBase.ParseTag(piTag, psValue) = True Then
			Return True

		Else
			'get message details based on version
			Select Case piTag
				Case FIXUtil.Fields.Username
					UserName = psValue
				Case FIXUtil.Fields.UserStatus
					UserStatus = psValue
                   Case FIXUtil.Fields.UserRequestID
                       UserRequestID = psValue
                   Case FIXUtil.Fields.UserStatusText
                       UserStatusText = psValue
                   Case FIXUtil.Fields.SessionID
                       SessionId = psValue

                   Case Else
					Return False
			End Select

			Return True
		End If
	End Function

	Protected Overrides Function BuildMessageXML() As String
		'create the xml document
		Dim oDOM As System.Xml.XmlDocument
		Dim oNode As System.Xml.XmlNode

		oDOM = New System.Xml.XmlDocument()

		'assign the message values to the xdm
		oNode = oDOM.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
		oDOM.AppendChild(oNode)
		SaveBaseAttributes(oNode)

		' All five fields become attributes on the message-type element, after the base
		' attributes.
		XMLUtil.SaveAttribute(oNode, "UserName", UserName, False)
		XMLUtil.SaveAttribute(oNode, "UserStatus", UserStatus, False)
           XMLUtil.SaveAttribute(oNode, "UserRequestID", UserRequestID, False)
           XMLUtil.SaveAttribute(oNode, "UserStatusText", UserStatusText, False)
           XMLUtil.SaveAttribute(oNode, "SessionId", SessionId, False)

           'build and return the message xml
           Return oNode.OuterXml
	End Function
End Class
