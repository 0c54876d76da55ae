' Holds a multi-leg new order as public string fields plus three repeating groups, and converts it
' between FIX tag/value text, ASCII bytes and XML on top of MsgFIXBase. InitMessageData empties
' every field and list. ParseTag is fed one tag at a time: it lets the base class try first, then
' fills plain fields, party entries, trading sessions and legs. BuildMessageBytes writes the same
' data back out in a fixed tag order, and BuildMessageXML writes it as attributes and child
' elements. The group lists are the state shared between parsing and building, so the group counts
' that get written come from what those lists hold.
Imports System.Text

Public Class MsgFIXNewOrderMultiLeg
    Inherits MsgFIXBase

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
    ''' Parties and Legs are GroupList collections that parsing fills entry by entry through
    ''' GetActive; each leg carries its own NestedParties group.
    ''' </summary>
    Public Parties As GroupList(Of FIXParty)
    ''' <summary>
    ''' Each trading session is a bare string, and parsing appends one per tag 336, so repeated
    ''' values are kept as duplicates.
    ''' </summary>
    Public TradingSessions As List(Of String)
    Public Legs As GroupList(Of FIXLeg)

    ''' <summary>
    ''' Starts an empty order of this message type in the Order category.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXNewOrderMultiLeg, MessageCategory.Order)
    End Sub
    ''' <summary>
    ''' Builds the message from received data; the version and bytes go to the base constructor
    ''' unchanged, together with the type and category.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXNewOrderMultiLeg, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Clears the base data first. It then sets every string to empty and gives each group a new
    ''' empty list, so the Count checks and For Each loops below never meet Nothing and entries from
    ''' an earlier message never carry over.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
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

        Parties = New GroupList(Of FIXParty)
        TradingSessions = New List(Of String)
        Legs = New GroupList(Of FIXLeg)
    End Sub

    ''' <summary>
    ''' Serializes in a fixed order: the base text from BaseBuildMessage, then the body for the
    ''' chosen version, then conversion to ASCII bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As New StringBuilder
        sb.Append(BaseBuildMessage)

        ' Only the Fidessa layout is defined. Any other version matches no Case, so the output
        ' holds just the base part.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.Fidessa
                AddTag(sb, "11", ClOrdID, False)
                ' The party group is written only when it has entries: the count tag 453 first,
                ' then three tags per party in list order. For example, two parties give 453=2
                ' followed by 448, 447 and 452 twice.
                If Parties.Count > 0 Then
                    AddTag(sb, "453", Parties.Count, False)
                    For Each item In Parties
                        AddTag(sb, "448", item.PartyID, False)
                        AddTag(sb, "447", item.PartyIDSource, False)
                        AddTag(sb, "452", item.PartyRole, False)
                    Next
                End If
                ' The statement order fixes where each tag lands relative to the groups, so moving
                ' a line moves its tag across a group boundary.
                AddTag(sb, "1", Account, True)
                AddTag(sb, "63", SettlmntTyp, True)
                AddTag(sb, "64", FutSettDate, True)
                AddTag(sb, "21", HandlInst, True)
                AddTag(sb, "18", ExecInst, True)
                AddTag(sb, "110", MinQty, True)
                AddTag(sb, "111", MaxFloor, True)
                AddTag(sb, "100", ExDestination, True)
                ' Trading sessions follow the same rule as parties: the count 386, then one 336
                ' per string, and nothing at all when the list is empty.
                If TradingSessions.Count > 0 Then
                    AddTag(sb, "386", TradingSessions.Count, False)
                    For Each item In TradingSessions
                        AddTag(sb, "336", item, False)
                    Next
                End If
                AddTag(sb, "81", ProcessCode, True)
                AddTag(sb, "54", Side, False)
                AddTag(sb, "55", Symbol, True)
                AddTag(sb, "65", SymbolSfx, True)
                AddTag(sb, "48", SecurityID, True)
                AddTag(sb, "22", SecurityIDSource, True)
                AddTag(sb, "461", CFICode, True)
                AddTag(sb, "167", SecurityType, False)
                AddTag(sb, "200", MaturityMonthYear, True)
                AddTag(sb, "541", MaturityDate, True)
                AddTag(sb, "470", CountryOfIssue, True)
                AddTag(sb, "202", StrikePrice, True)
                AddTag(sb, "207", SecurityExchange, True)
                AddTag(sb, "107", SecurityDesc, True)
                ' Unlike the other groups, the leg count 555 is always written, so an order with
                ' no legs still carries 555=0 with no leg tags after it.
                AddTag(sb, "555", Legs.Count, False)
                ' Each leg writes its own tags in this order, with its nested party group placed
                ' between the covered/uncovered tag 565 and the reference ID tag 654.
                For Each item In Legs
                    AddTag(sb, "600", item.LegSymbol, False)
                    AddTag(sb, "602", item.LegSecurityID, True)
                    AddTag(sb, "603", item.LegSecurityIDSource, True)
                    AddTag(sb, "608", item.LegCFICode, True)
                    AddTag(sb, "609", item.LegSecurityType, True)
                    AddTag(sb, "610", item.LegMaturityMonthYear, True)
                    AddTag(sb, "611", item.LegMaturityDate, True)
                    AddTag(sb, "612", item.LegStrikePrice, True)
                    AddTag(sb, "613", item.LegOptAttribute, True)
                    AddTag(sb, "620", item.LegSecurityDesc, True)
                    AddTag(sb, "623", item.LegRatioQty, True)
                    AddTag(sb, "624", item.LegSide, True)
                    AddTag(sb, "564", item.LegPositionEffect, True)
                    AddTag(sb, "565", item.LegCoveredOrUncovered, True)
                    ' A leg's nested parties use count 539 and tags 524/525/538 and are skipped
                    ' when that leg has none. For example, one nested party adds 539=1, 524, 525,
                    ' 538 to that leg only.
                    If item.NestedParties.Count > 0 Then
                        AddTag(sb, "539", item.NestedParties.Count, False)
                        For Each item1 In item.NestedParties
                            AddTag(sb, "524", item1.PartyID, False)
                            AddTag(sb, "525", item1.PartyIDSource, False)
                            AddTag(sb, "538", item1.PartyRole, False)
                        Next
                    End If
                    AddTag(sb, "654", item.LegRefID, True)
                    AddTag(sb, "566", item.LegPrice, True)
                    AddTag(sb, "587", item.LegSettlmntType, True)
                    AddTag(sb, "588", item.LegFutSettDate, True)
                Next
                ' The remaining order-level tags all come after the whole leg group.
                AddTag(sb, "114", LocateReqd, True)
                AddTag(sb, "60", TransactTime, False)
                AddTag(sb, "38", OrderQty, True)
                AddTag(sb, "152", CashOrderQty, True)
                AddTag(sb, "40", OrdType, False)
                AddTag(sb, "423", PriceType, True)
                AddTag(sb, "44", Price, True)
                AddTag(sb, "99", StopPx, True)
                AddTag(sb, "15", Currency, True)
                AddTag(sb, "376", ComplianceID, True)
                AddTag(sb, "59", TimeInForce, True)
                AddTag(sb, "168", EffectiveTime, True)
                AddTag(sb, "432", ExpireDate, True)
                AddTag(sb, "126", ExpireTime, True)
                AddTag(sb, "528", OrderCapacity, True)
                AddTag(sb, "121", ForexReq, True)
                AddTag(sb, "120", SettlCurrency, True)
                AddTag(sb, "58", Text, True)
                AddTag(sb, "77", PositionEffect, True)
                AddTag(sb, "203", CoveredOrUncovered, True)
                AddTag(sb, "211", PegDifference, True)
                AddTag(sb, "388", DiscretionInst, True)
                AddTag(sb, "389", DiscretionOffset, True)
                AddTag(sb, "159", AccruedInterestAmt, True)
                AddTag(sb, "1029", CustDirectedOrder, True)
                AddTag(sb, "1193", SettlMethod, True)
                AddTag(sb, "1028", ManualOrderIndicator, True)
        End Select

        ' Encoding.ASCII turns any character outside 0–127 into '?', so non-ASCII text in fields
        ' such as Text is not kept in the bytes.
        Return System.Text.Encoding.ASCII.GetBytes(sb.ToString())
    End Function
    ''' <summary>
    ''' Called once per received tag. The base class gets the first chance to claim it; otherwise
    ''' the tag is matched here, returning True for every listed tag and False for any other.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean

        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        Else
            Select Case piTag
                ' Plain fields keep the latest value, so a repeated tag overwrites the earlier
                ' one.
                Case 11 : ClOrdID = psValue
                Case 1 : Account = psValue
                Case 63 : SettlmntTyp = psValue
                Case 64 : FutSettDate = psValue
                Case 21 : HandlInst = psValue
                Case 18 : ExecInst = psValue
                Case 110 : MinQty = psValue
                Case 111 : MaxFloor = psValue
                Case 100 : ExDestination = psValue
                Case 81 : ProcessCode = psValue
                Case 54 : Side = psValue
                Case 55 : Symbol = psValue
                Case 65 : SymbolSfx = psValue
                Case 48 : SecurityID = psValue
                Case 22 : SecurityIDSource = psValue
                Case 461 : CFICode = psValue
                Case 167 : SecurityType = psValue
                Case 200 : MaturityMonthYear = psValue
                Case 541 : MaturityDate = psValue
                Case 470 : CountryOfIssue = psValue
                Case 202 : StrikePrice = psValue
                Case 207 : SecurityExchange = psValue
                Case 107 : SecurityDesc = psValue
                Case 114 : LocateReqd = psValue
                Case 60 : TransactTime = psValue
                Case 38 : OrderQty = psValue
                Case 152 : CashOrderQty = psValue
                Case 40 : OrdType = psValue
                Case 423 : PriceType = psValue
                Case 44 : Price = psValue
                Case 99 : StopPx = psValue
                Case 15 : Currency = psValue
                Case 376 : ComplianceID = psValue
                Case 59 : TimeInForce = psValue
                Case 168 : EffectiveTime = psValue
                Case 432 : ExpireDate = psValue
                Case 126 : ExpireTime = psValue
                Case 528 : OrderCapacity = psValue
                Case 121 : ForexReq = psValue
                Case 120 : SettlCurrency = psValue
                Case 58 : Text = psValue
                Case 77 : PositionEffect = psValue
                Case 203 : CoveredOrUncovered = psValue
                Case 211 : PegDifference = psValue
                Case 388 : DiscretionInst = psValue
                Case 389 : DiscretionOffset = psValue
                Case 159 : AccruedInterestAmt = psValue
                Case 1029 : CustDirectedOrder = psValue
                Case 1193 : SettlMethod = psValue
                Case 1028 : ManualOrderIndicator = psValue

                ' Party tags set one field on the entry that Parties.GetActive returns for that
                ' tag, so a single party's values arrive over several calls.
                Case 448 : Parties.GetActive(piTag).PartyID = psValue
                Case 447 : Parties.GetActive(piTag).PartyIDSource = psValue
                Case 452 : Parties.GetActive(piTag).PartyRole = psValue

                ' Sessions are appended in arrival order; only InitMessageData clears this list.
                Case 336 : TradingSessions.Add(psValue)

                ' Every leg tag goes through Legs.GetActive with the tag number, which picks the
                ' leg that receives the value.
                Case 600 : Legs.GetActive(piTag).LegSymbol = psValue
                Case 602 : Legs.GetActive(piTag).LegSecurityID = psValue
                Case 603 : Legs.GetActive(piTag).LegSecurityIDSource = psValue
                Case 608 : Legs.GetActive(piTag).LegCFICode = psValue
                Case 609 : Legs.GetActive(piTag).LegSecurityType = psValue
                Case 610 : Legs.GetActive(piTag).LegMaturityMonthYear = psValue
                Case 611 : Legs.GetActive(piTag).LegMaturityDate = psValue
                Case 612 : Legs.GetActive(piTag).LegStrikePrice = psValue
                Case 613 : Legs.GetActive(piTag).LegOptAttribute = psValue
                Case 620 : Legs.GetActive(piTag).LegSecurityDesc = psValue
                Case 623 : Legs.GetActive(piTag).LegRatioQty = psValue
                Case 624 : Legs.GetActive(piTag).LegSide = psValue
                Case 564 : Legs.GetActive(piTag).LegPositionEffect = psValue
                Case 565 : Legs.GetActive(piTag).LegCoveredOrUncovered = psValue

                ' Nested party ID, source and role are read back. They go to the nested party list
                ' of the leg returned by GetActive.
                Case 524 : Legs.GetActive(piTag).NestedParties.GetActive(piTag).PartyID = psValue
                Case 525 : Legs.GetActive(piTag).NestedParties.GetActive(piTag).PartyIDSource = psValue
                Case 538 : Legs.GetActive(piTag).NestedParties.GetActive(piTag).PartyRole = psValue

                ' Tags that follow the nested party group in a leg still go to the leg that
                ' GetActive returns.
                Case 654 : Legs.GetActive(piTag).LegRefID = psValue
                Case 566 : Legs.GetActive(piTag).LegPrice = psValue
                Case 587 : Legs.GetActive(piTag).LegSettlmntType = psValue
                Case 588 : Legs.GetActive(piTag).LegFutSettDate = psValue

                ' The group count tags 386, 453, 539 and 555 are accepted but not stored; the
                ' counts written later come from how many entries the lists hold.
                Case 386
                Case 453
                Case 539
                Case 555

                ' Returning False leaves an unrecognized tag unclaimed for the caller.
                Case Else : Return False
            End Select
            Return True
        End If

    End Function

    ''' <summary>
    ''' Builds an element named after the message type, with the base attributes, one attribute per
    ''' order field, and then child elements for the groups.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New Xml.XmlDocument
        Dim docRoot As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(docRoot)

        SaveBaseAttributes(docRoot)

        XMLUtil.SaveAttribute(docRoot, "ClOrdID", ClOrdID, False)
        XMLUtil.SaveAttribute(docRoot, "Account", Account, False)
        XMLUtil.SaveAttribute(docRoot, "SettlmntTyp", SettlmntTyp, False)
        XMLUtil.SaveAttribute(docRoot, "FutSettDate", FutSettDate, False)
        XMLUtil.SaveAttribute(docRoot, "HandlInst", HandlInst, False)
        XMLUtil.SaveAttribute(docRoot, "ExecInst", ExecInst, False)
        XMLUtil.SaveAttribute(docRoot, "MinQty", MinQty, False)
        XMLUtil.SaveAttribute(docRoot, "MaxFloor", MaxFloor, False)
        XMLUtil.SaveAttribute(docRoot, "ExDestination", ExDestination, False)
        XMLUtil.SaveAttribute(docRoot, "ProcessCode", ProcessCode, False)
        XMLUtil.SaveAttribute(docRoot, "Side", Side, False)
        XMLUtil.SaveAttribute(docRoot, "Symbol", Symbol, False)
        XMLUtil.SaveAttribute(docRoot, "SymbolSfx", SymbolSfx, False)
        XMLUtil.SaveAttribute(docRoot, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(docRoot, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(docRoot, "CFICode", CFICode, False)
        XMLUtil.SaveAttribute(docRoot, "SecurityType", SecurityType, False)
        XMLUtil.SaveAttribute(docRoot, "MaturityMonthYear", MaturityMonthYear, False)
        XMLUtil.SaveAttribute(docRoot, "MaturityDate", MaturityDate, False)
        XMLUtil.SaveAttribute(docRoot, "CountryOfIssue", CountryOfIssue, False)
        XMLUtil.SaveAttribute(docRoot, "StrikePrice", StrikePrice, False)
        XMLUtil.SaveAttribute(docRoot, "SecurityExchange", SecurityExchange, False)
        XMLUtil.SaveAttribute(docRoot, "SecurityDesc", SecurityDesc, False)
        XMLUtil.SaveAttribute(docRoot, "LocateReqd", LocateReqd, False)
        XMLUtil.SaveAttribute(docRoot, "TransactTime", TransactTime, False)
        XMLUtil.SaveAttribute(docRoot, "OrderQty", OrderQty, False)
        XMLUtil.SaveAttribute(docRoot, "CashOrderQty", CashOrderQty, False)
        XMLUtil.SaveAttribute(docRoot, "OrdType", OrdType, False)
        XMLUtil.SaveAttribute(docRoot, "PriceType", PriceType, False)
        XMLUtil.SaveAttribute(docRoot, "Price", Price, False)
        XMLUtil.SaveAttribute(docRoot, "StopPx", StopPx, False)
        XMLUtil.SaveAttribute(docRoot, "Currency", Currency, False)
        XMLUtil.SaveAttribute(docRoot, "ComplianceID", ComplianceID, False)
        XMLUtil.SaveAttribute(docRoot, "TimeInForce", TimeInForce, False)
        XMLUtil.SaveAttribute(docRoot, "EffectiveTime", EffectiveTime, False)
        XMLUtil.SaveAttribute(docRoot, "ExpireDate", ExpireDate, False)
        XMLUtil.SaveAttribute(docRoot, "ExpireTime", ExpireTime, False)
        XMLUtil.SaveAttribute(docRoot, "OrderCapacity", OrderCapacity, False)
        XMLUtil.SaveAttribute(docRoot, "ForexReq", ForexReq, False)
        XMLUtil.SaveAttribute(docRoot, "SettlCurrency", SettlCurrency, False)
        XMLUtil.SaveAttribute(docRoot, "Text", Text, False)
        XMLUtil.SaveAttribute(docRoot, "PositionEffect", PositionEffect, False)
        XMLUtil.SaveAttribute(docRoot, "CoveredOrUncovered", CoveredOrUncovered, False)
        XMLUtil.SaveAttribute(docRoot, "PegDifference", PegDifference, False)
        XMLUtil.SaveAttribute(docRoot, "DiscretionInst", DiscretionInst, False)
        XMLUtil.SaveAttribute(docRoot, "DiscretionOffset", DiscretionOffset, False)
        XMLUtil.SaveAttribute(docRoot, "AccruedInterestAmt", AccruedInterestAmt, False)
        XMLUtil.SaveAttribute(docRoot, "CustDirectedOrder", CustDirectedOrder, False)
        XMLUtil.SaveAttribute(docRoot, "SettlMethod", SettlMethod, False)
        XMLUtil.SaveAttribute(docRoot, "ManualOrderIndicator", ManualOrderIndicator, False)

        ' Each party and each leg writes its own XML under the root through AddMessageXML, in list
        ' order.
        For Each item In Parties
            item.AddMessageXML(docRoot)
        Next
        ' Each trading session becomes a separate TradingSessions element holding one
        ' TradingSession attribute, so three sessions give three sibling elements.
        For Each s As String In TradingSessions
            Dim node As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, "TradingSessions", "")
            docRoot.AppendChild(node)
            XMLUtil.SaveAttribute(node, "TradingSession", s)
        Next
        For Each item In Legs
            item.AddMessageXML(docRoot)
        Next
        ' Returns only the root element's markup as a string.
        Return docRoot.OuterXml
    End Function

End Class
