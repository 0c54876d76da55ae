''' <summary>
''' Holds a position report with three repeating groups (trade legs, allocations and parties) and
''' converts it between fields, FIX tag/value bytes and XML. InitMessageData resets the plain fields
''' and creates the empty group lists that ParseTag and BuildMessageBytes both use. ParseTag sends
''' each group member tag to the entry that GetActive returns for that tag and accepts the group
''' count tags without storing them. BuildMessageBytes rebuilds each count from the list size, and
''' only the QST version writes a body.
''' </summary>
Public Class MsgFIXPositionReport
	Inherits MsgFIXBase
	Public Sub New()
		MyBase.New(MessageType.FIXPositionReport, MessageCategory.Order)
	End Sub
	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
		MyBase.New(MessageType.FIXPositionReport, MessageCategory.Order, piMessageVersion, pbData)
	End Sub
	Public Account As String
	Public AvgPx As String
	Public Currency As String
	Public LastQty As String
	Public Side As String
	Public Symbol As String
	Public TransactTime As String
	Public ClearingBusinessDate As String
	Public PosMaintRptID As String
	Public SettlPrice As String
	Public PosReqType As String
	Public ClOrdID As String
	Public ExecID As String
	Public LastPx As String
	Public OrderID As String
	Public Text As String
	Public SecondaryOrderID As String
	Public MultiLegReportingType As String
	Public TradeLegs As MsgFIXRoot.GroupList(Of FIXTradeLeg)
	Public OrderPlacementTime As String
	Public FillReported As String
	Public Memo As String
	Public OrderChainID As String
	Public Allocs As MsgFIXRoot.GroupList(Of FIXAlloc)
	Public Parties As MsgFIXRoot.GroupList(Of FIXParty)

	''' <summary>
	''' The group lists are created only here. ParseTag calls GetActive on them, and the build
	''' methods call Count and For Each, without checking for Nothing.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()

		Account = ""
		AvgPx = ""
		Currency = ""
		LastQty = ""
		Side = ""
		Symbol = ""
		TransactTime = ""
		ClearingBusinessDate = ""
		PosMaintRptID = ""
		SettlPrice = ""
		PosReqType = ""
		ClOrdID = ""
		ExecID = ""
		LastPx = ""
		OrderID = ""
		Text = ""
		SecondaryOrderID = ""
		MultiLegReportingType = ""
		TradeLegs = New MsgFIXRoot.GroupList(Of FIXTradeLeg)
		OrderPlacementTime = ""
		FillReported = ""
		Memo = ""
		OrderChainID = ""
		Allocs = New MsgFIXRoot.GroupList(Of FIXAlloc)
		Parties = New MsgFIXRoot.GroupList(Of FIXParty)
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim sb As New System.Text.StringBuilder()
		sb.Append(BaseBuildMessage())

		' Only QST has a case, so any other version yields just the base portion.
		Dim fixVersion As FIXUtil.FixMessageVersion = CType(Me.MessageVersion, FIXUtil.FixMessageVersion)
		Select Case fixVersion
			Case FIXUtil.FixMessageVersion.QST
				AddTag(sb, "1", Account)
				AddTag(sb, "6", AvgPx)
				AddTag(sb, "11", ClOrdID, True)
				AddTag(sb, "15", Currency, True)
				AddTag(sb, "17", ExecID, True)
				AddTag(sb, "31", LastPx)
				AddTag(sb, "32", LastQty)
				AddTag(sb, "37", OrderID)
				AddTag(sb, "54", Side)
				AddTag(sb, "55", Symbol)
				AddTag(sb, "58", Text, True)
				AddTag(sb, "60", TransactTime, True)
				AddTag(sb, "198", SecondaryOrderID, True)
				AddTag(sb, "442", MultiLegReportingType, True)
				AddTag(sb, "715", ClearingBusinessDate)
				AddTag(sb, "721", PosMaintRptID)
				AddTag(sb, "730", SettlPrice, True)

				' Lead Tag, number of groups
				If TradeLegs.Count > 0 Then
					AddTag(sb, "555", TradeLegs.Count)
					For Each tradeLeg As FIXTradeLeg In TradeLegs
						AddTag(sb, "600", tradeLeg.LegSymbol, True)
						AddTag(sb, "624", tradeLeg.LegSide, True)
						AddTag(sb, "637", tradeLeg.LegLastPx, True)
						AddTag(sb, "687", tradeLeg.LegLastQty, True)
						AddTag(sb, "1893", tradeLeg.LegExecID, True)
						AddTag(sb, "30054", tradeLeg.LegFillReported, True)
					Next
				End If

				AddTag(sb, "724", PosReqType)
				AddTag(sb, "30028", OrderPlacementTime, True)
				AddTag(sb, "30053", FillReported, True)
				AddTag(sb, "31037", OrderChainID, True)
				AddTag(sb, "5149", Memo, True)

				' Lead Tag, number of groups
				If Allocs.Count > 0 Then
					AddTag(sb, "78", Allocs.Count)
					For Each alloc As FIXAlloc In Allocs
						AddTag(sb, "79", alloc.AllocAccount)
						AddTag(sb, "209", alloc.AllocHandlInst)
					Next
				End If

				' Lead Tag, number of groups
				If Parties.Count > 0 Then
					AddTag(sb, "453", Parties.Count)
					For Each party As FIXParty In Parties

						AddTag(sb, "448", party.PartyID)
						AddTag(sb, "447", party.PartyIDSource)
						AddTag(sb, "452", party.PartyRole)

					Next
				End If


		End Select

		' ASCII encoding gives one byte per character and turns any non-ASCII character into '?'.
		Return System.Text.Encoding.ASCII.GetBytes(sb.ToString())

	End Function


	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean


		' Tags the base class handles are consumed there and never reach the cases below.
		If MyBase.ParseTag(piTag, psValue) Then Return True

		Select Case piTag
			Case 1
				Account = psValue
			Case 6
				AvgPx = psValue
			Case 15
				Currency = psValue
			Case 32
				LastQty = psValue
			Case 54
				Side = psValue
			Case 55
				Symbol = psValue
			Case 60
				TransactTime = psValue
			Case 715
				ClearingBusinessDate = psValue
			Case 721
				PosMaintRptID = psValue
			Case 730
				SettlPrice = psValue
			Case 724
				PosReqType = psValue
			Case 11
				ClOrdID = psValue
			Case 17
				ExecID = psValue
			Case 31
				LastPx = psValue
			Case 37
				OrderID = psValue
			Case 58
				Text = psValue
			Case 198
				SecondaryOrderID = psValue
			Case 442
				MultiLegReportingType = psValue
			Case 30028
				OrderPlacementTime = psValue
			Case 30053
				FillReported = psValue
			Case 5149
				Memo = psValue
			Case 31037
				OrderChainID = psValue

			' Group member tags go to whichever entry GetActive returns for that tag, so the entry
			' that receives a value depends on GetActive. No entry is added here directly.
			Case 600
				TradeLegs.GetActive(piTag).LegSymbol = psValue
			Case 624
				TradeLegs.GetActive(piTag).LegSide = psValue
			Case 637
				TradeLegs.GetActive(piTag).LegLastPx = psValue
			Case 687
				TradeLegs.GetActive(piTag).LegLastQty = psValue
			Case 1893
				TradeLegs.GetActive(piTag).LegExecID = psValue
			Case 30054
				TradeLegs.GetActive(piTag).LegFillReported = psValue
			' VB does not fall through between cases, so this empty case accepts the allocation
			' count tag and returns True without storing it.
			Case 78
			Case 79
				Allocs.GetActive(piTag).AllocAccount = psValue
			Case 209
				Allocs.GetActive(piTag).AllocHandlInst = psValue
			' The party count tag is likewise accepted and discarded, and the output count comes
			' from Parties.Count.
			Case 453
			Case 448
				Parties.GetActive(piTag).PartyID = psValue
			Case 447
				Parties.GetActive(piTag).PartyIDSource = psValue
			Case 452
				Parties.GetActive(piTag).PartyRole = psValue

			' The trade-leg count tag is accepted and discarded, and BuildMessageBytes writes
			' TradeLegs.Count in its place.
			Case 555

			' Any tag not listed, such as one from a different message, returns False so the
			' caller knows it went unused.
			Case Else
				Return False
		End Select

		Return True
	End Function

	''' <summary>
	''' Writes the base attributes and the plain fields up to PosReqType as attributes of one
	''' element named after the message type.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String

		Dim xmlDoc As New Xml.XmlDocument
		Dim xmlEl As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		xmlDoc.AppendChild(xmlEl)
		SaveBaseAttributes(xmlEl)

		XMLUtil.SaveAttribute(xmlEl, "Account", Account)
		XMLUtil.SaveAttribute(xmlEl, "AvgPx", AvgPx)
		XMLUtil.SaveAttribute(xmlEl, "Currency", Currency)
		XMLUtil.SaveAttribute(xmlEl, "LastQty", LastQty)
		XMLUtil.SaveAttribute(xmlEl, "Side", Side)
		XMLUtil.SaveAttribute(xmlEl, "Symbol", Symbol)
		XMLUtil.SaveAttribute(xmlEl, "TransactTime", TransactTime)
		XMLUtil.SaveAttribute(xmlEl, "ClearingBusinessDate", ClearingBusinessDate)
		XMLUtil.SaveAttribute(xmlEl, "PosMaintRptID", PosMaintRptID)
		XMLUtil.SaveAttribute(xmlEl, "SettlPrice", SettlPrice)
		XMLUtil.SaveAttribute(xmlEl, "PosReqType", PosReqType)

		' Each group entry adds its own XML under this element through AddMessageXML, after the
		' plain attributes and in list order: legs, then allocations, then parties.
		For Each tradeLeg As FIXTradeLeg In TradeLegs
			tradeLeg.AddMessageXML(xmlEl)
		Next

		For Each alloc As FIXAlloc In Allocs
			alloc.AddMessageXML(xmlEl)
		Next

		For Each party As FIXParty In Parties
			party.AddMessageXML(xmlEl)
		Next

		Return xmlEl.OuterXml

	End Function

End Class
