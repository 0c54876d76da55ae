' Represents a FIX order cancel request that can be filled from parsed tag/value pairs, serialized
' to a venue-specific FIX byte string, or written out as XML. The overrides split the work:
' InitMessageData clears every field, ParseTag takes the tags that the base ParseTag declines,
' BuildMessageBytes appends venue tags after the base header, and BuildMessageXML writes this
' class's attributes after the base ones. The message version picks which venue layout
' BuildMessageBytes emits. Parsing and XML output ignore the version and handle every field.
' Repeating groups are held in GroupList collections that parsing and both output paths share.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml
Imports T4.FIX
Imports T4.XML
Imports T4.Utils
''' <summary>
''' Every wire value is kept as a string, exactly as parsed or as set by the caller; nothing here
''' converts or validates quantities, prices or timestamps.
''' </summary>
Public Class MsgFIXCancel : Inherits T4.Messages.MsgFIXBase
#Region " Members "
	''' <summary>
	''' After InitMessageData, an empty string marks an unset field; every string field below is
	''' reset to that value, not to Nothing.
	''' </summary>
	Public Account As String
	Public ClOrdID As String
	Public ListID As String
	Public OrderID As String
	Public OrderQty As String
	Public OrigClOrdID As String
	Public SecurityID As String
	Public Side As String
	Public Symbol As String
	Public SecurityExchange As String
    Public CFICode As String
    ''' <summary>
    ''' Filled from tags 10004, 10000, 541 and 10001 in ParseTag. It is sent on the wire only by the
    ''' LME layout, where tag 10010 carries its count.
    ''' </summary>
    Public InstrumentLegs As GroupList(Of FIXInstrumentLeg)
    Public Text As String
	Public TransactTime As String
	Public SecurityDesc As String
	Public ClientID As String
	Public SecurityType As String
	Public CorrelationClOrdID As String
	Public OriginatorUserId As String
    Public ExecBroker As String
    Public SecurityIDSource As String
    Public MaturityMonthYear As String
    Public MaturityDay As String
    Public PutOrCall As String
    Public StrikePrice As String
    ''' <summary>
    ''' Parties group. NADEX writes PartyID and PartyRole for each entry, Fidessa adds
    ''' PartyIDSource, and EuronextOptiq also adds PartyRoleQualifier (2376). All three write the
    ''' entries in list order.
    ''' </summary>
    Public Parties As GroupList(Of FIXParty)
    Public RiskID As String
    Public ManualOrderIndicator As String
    Public CustOrderCapacity As String
	Public MarketSegmentID As String
    Public SimpleSecurityID As String
    Public TargetPartyIDSessionID As String
    ''' <summary>
    ''' Set from either tag 5004 or tag 25004, and whichever arrives last wins. The CFEBats layout
    ''' writes it back only as 25004, and the XML names it OperatorID.
    ''' </summary>
    Public OEOID As String
    Public ClientIDCode As String
    Public ExecutionDecision As String
    Public DirectElectronicAccess As String
    Public MassCancelInst As String
    Public MassCancelID As String
    Public SymbolSfx As String
    Public MaturityDate As String
    Public CountryOfIssue As String
    Public Issuer As String
    Public ExDestination As String
    Public CashOrderQty As String
    Public PriceType As String
    Public ComplianceID As String
    Public Currency As String
    Public PositionEffect As String
    Public CoveredOrUncovered As String
    ''' <summary>
    ''' Name kept as spelled. It maps to tag 204 in parsing and in Fidessa output, and to an XML
    ''' attribute with the same spelling, so renaming the XML key would change the output.
    ''' </summary>
    Public CustormerOrFirm As String
    Public ClearingAccount As String
    Public ClearingFirm As String
    Public SORIndicator As String
    Public SettlMethod As String
    Public Memo As String
    Public EMM As String
    Public OrdType As String
    Public PegPriceType As String
    Public OrderCategory As String
    ''' <summary>
    ''' Order attribute group (tags 2594/2595, count tag 2593), written to the wire only by the
    ''' EuronextOptiq layout.
    ''' </summary>
    Public OrderAttributes As T4.Messages.MsgFIXRoot.GroupList(Of FIXOrderAttribute)
#End Region
#Region " Constructors/Destructors "
    ''' <summary>
    ''' Creates an empty cancel with the fixed FIXCancel type and Order category; callers fill the
    ''' public fields before building.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXCancel, MessageCategory.Order)
    End Sub
    ''' <summary>
    ''' Passes the version and raw bytes to the base, together with the same fixed type and
    ''' category; the version later selects the venue layout in BuildMessageBytes.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.FIXCancel, MessageCategory.Order, piMessageVersion, pbData)
    End Sub
#End Region
#Region " MsgFIXBase Overrides "
    ''' <summary>
    ''' Base fields are reset first, then every field of this class. The group lists get new
    ''' instances, so entries from an earlier fill cannot carry over into the next parse or build.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        Account = ""
        ClOrdID = ""
        ListID = ""
        OrderID = ""
        OrderQty = ""
        OrigClOrdID = ""
        SecurityID = ""
        Side = ""
        Symbol = ""
        SecurityExchange = ""
        CFICode = ""
        InstrumentLegs = New GroupList(Of FIXInstrumentLeg)
        Text = ""
        TransactTime = ""
        SecurityDesc = ""
        ClientID = ""
        SecurityType = ""
        CorrelationClOrdID = ""
        OriginatorUserId = ""
        ExecBroker = ""
        SecurityIDSource = ""
        MaturityMonthYear = ""
        MaturityDay = ""
        PutOrCall = ""
        StrikePrice = ""
        Parties = New GroupList(Of FIXParty)
        RiskID = ""
        ManualOrderIndicator = ""
        CustOrderCapacity = ""
		MarketSegmentID = ""
        SimpleSecurityID = ""
        TargetPartyIDSessionID = ""
        OEOID = ""
        ClientIDCode = ""
        ExecutionDecision = ""
        DirectElectronicAccess = ""
        MassCancelInst = ""
        MassCancelID = ""
        SymbolSfx = ""
        MaturityDate = ""
        CountryOfIssue = ""
        Issuer = ""
        ExDestination = ""
        CashOrderQty = ""
        PriceType = ""
        ComplianceID = ""
        Currency = ""
        PositionEffect = ""
        CoveredOrUncovered = ""
        CustormerOrFirm = ""
        ClearingAccount = ""
        ClearingFirm = ""
        SORIndicator = ""
        SettlMethod = ""
        Memo = ""
        EMM = ""
        OrdType = ""
        PegPriceType = ""
        OrderCategory = ""
        OrderAttributes = New GroupList(Of FIXOrderAttribute)
    End Sub

    ''' <summary>
    ''' The base header goes in first, then one venue block chosen by MessageVersion. Inside each
    ''' block, the tag order is the order sent on the wire. The last AddTag argument is chosen tag
    ''' by tag, so moving or copying a line between venues must keep both the order and that flag.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sMessage As New StringBuilder()

        sMessage.Append(BaseBuildMessage())

        ' A version with no Case here adds nothing after the base header, so the result is the
        ' header alone.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            ' ICE puts OrigClOrdID ahead of ClOrdID and carries OriginatorUserId (9139), which no
            ' other layout sends.
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(sMessage, "41", OrigClOrdID, False) ' OrigClOrdID   
                AddTag(sMessage, "11", ClOrdID, False) ' ClOrdID              
                AddTag(sMessage, "109", ClientID, False) ' ClientID
                AddTag(sMessage, "9139", OriginatorUserId, False) ' OriginatorUserID
                AddTag(sMessage, "55", Symbol, False) ' Symbol
                AddTag(sMessage, "167", SecurityType, True) ' SecurityType
                AddTag(sMessage, "201", PutOrCall, True) ' PutOrCall
                AddTag(sMessage, "202", StrikePrice, True) ' StrikePrice
                AddTag(sMessage, "54", Side, False) ' Side

            ' Only the CME layout sends CorrelationClOrdID (9717) and Memo (5149).
            Case FIXUtil.FixMessageVersion.CME
                AddTag(sMessage, "1", Account, True) ' Account
                AddTag(sMessage, "11", ClOrdID, False) ' ClOrdID
                AddTag(sMessage, "37", OrderID, False) ' OrderID
                AddTag(sMessage, "38", OrderQty, True) 'OrderQty
                AddTag(sMessage, "41", OrigClOrdID, False) ' OrigClOrdID      
                AddTag(sMessage, "48", SecurityID, True) ' SecurityID   
                AddTag(sMessage, "54", Side, False) ' Side
                AddTag(sMessage, "55", Symbol, False) ' Symbol
                AddTag(sMessage, "58", Text, True) 'Text
                AddTag(sMessage, "60", TransactTime, False) ' TransactTime
                AddTag(sMessage, "107", SecurityDesc, False) ' SecurityDesc
                AddTag(sMessage, "109", ClientID, True) 'ClientID
                AddTag(sMessage, "167", SecurityType, False) ' SecurityType
                AddTag(sMessage, "9717", CorrelationClOrdID, False) 'CorrelationClOrdID
                AddTag(sMessage, "1028", ManualOrderIndicator, False) 'ManualOrderIndicator
                AddTag(sMessage, "5149", Memo, True) 'Memo

            Case FIXUtil.FixMessageVersion.LME
                AddTag(sMessage, "41", OrigClOrdID, False) 'OrigClOrdID
                AddTag(sMessage, "37", OrderID, True) 'OrderID
                AddTag(sMessage, "11", ClOrdID, False) 'ClOrdID
                AddTag(sMessage, "55", Symbol, False) 'Symbol
                AddTag(sMessage, "461", CFICode, False) 'CFICode
                ' The leg count is always written, even as 0 for an empty list. Each leg then
                ' starts with 10004, following the FIX rule that every entry of a repeating group
                ' begins with the same first tag.
                AddTag(sMessage, "10010", CStr(InstrumentLegs.Count), False) 'No of instrument legs
                For Each InsLeg In InstrumentLegs
                    AddTag(sMessage, "10004", InsLeg.PromptType, False)
                    AddTag(sMessage, "10000", InsLeg.MaturityRollingPrompt, True)
                    AddTag(sMessage, "541", InsLeg.MaturityDate, True)
                    AddTag(sMessage, "10001", InsLeg.MaturityAveragePrompt, True)
                Next
                AddTag(sMessage, "202", StrikePrice, True) 'StrikePrice
                AddTag(sMessage, "54", Side, True) 'Side
                AddTag(sMessage, "60", TransactTime, True) 'TransactTime
                AddTag(sMessage, "38", OrderQty, True) 'OrderQty

            ' CustOrderCapacity (582) is sent only by this layout.
            Case FIXUtil.FixMessageVersion.NADEX
                AddTag(sMessage, "41", OrigClOrdID, False) 'OrigClOrdID
                AddTag(sMessage, "11", ClOrdID, False) 'ClOrdID
                ' The group is skipped entirely when it is empty, so 453=0 is never sent here.
                ' Each party contributes 448 then 452, in list order.
                If (Parties.Count > 0) Then
                    AddTag(sMessage, "453", CStr(Parties.Count), False)
                    For Each party In Parties
                        AddTag(sMessage, "448", party.PartyID, False)
                        AddTag(sMessage, "452", party.PartyRole, False)
                    Next
                End If
                AddTag(sMessage, "55", Symbol, False) 'Symbol
                AddTag(sMessage, "54", Side, False) 'Side
                AddTag(sMessage, "60", TransactTime, False) 'TransactTime
                AddTag(sMessage, "38", OrderQty, False) 'OrderQty
                AddTag(sMessage, "582", CustOrderCapacity, True) 'CustOrderCapacity
            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(sMessage, "11", ClOrdID, False) 'ClOrdID
                AddTag(sMessage, "41", OrigClOrdID, False) 'OrigClOrdID
                AddTag(sMessage, "109", ClientID, True) 'ClientID
                AddTag(sMessage, "76", ExecBroker, False) 'ExecBroker
                AddTag(sMessage, "55", Symbol, False) 'Symbol
                AddTag(sMessage, "48", SecurityID, True) 'SecurityID
                AddTag(sMessage, "22", SecurityIDSource, True) 'SecurityIDSource
                AddTag(sMessage, "167", SecurityType, False) 'SecurityType
                AddTag(sMessage, "200", MaturityMonthYear, True) 'MaturityMonthYear
                AddTag(sMessage, "201", PutOrCall, True) 'PutOrCall
                AddTag(sMessage, "202", StrikePrice, True) 'StrikePrice
                AddTag(sMessage, "54", Side, False) 'Side
                AddTag(sMessage, "38", OrderQty, True) 'OrderQty
                AddTag(sMessage, "60", TransactTime, False) 'TransactTime
            ' MassCancelInst (7700) and MassCancelID (7695) are sent only by this layout.
            Case FIXUtil.FixMessageVersion.CFEBats
                ' PossResend is an inherited member, and only this layout sends it.
                AddTag(sMessage, "97", PossResend, True) ' PossResend
                AddTag(sMessage, "11", ClOrdID, False) 'ClOrdID
                AddTag(sMessage, "41", OrigClOrdID, True) ' OrigClOrdID 
                AddTag(sMessage, "37", OrderID, True) ' OrderID 
                AddTag(sMessage, "60", TransactTime, False) ' TransactTime 
                AddTag(sMessage, "55", Symbol, True) ' Symbol 
                AddTag(sMessage, "200", MaturityMonthYear, True) ' MaturityMonthYear 
                AddTag(sMessage, "205", MaturityDay, True) ' MaturityDay
                AddTag(sMessage, "7700", MassCancelInst, True)
                AddTag(sMessage, "7695", MassCancelID, True)
                AddTag(sMessage, "1028", ManualOrderIndicator, False) ' ManualOrderIndicator
                AddTag(sMessage, "25004", OEOID, False) ' OEOID
            ' RiskID (5837) and tags 20051, 20128 and 21017 are sent only by this layout.
            Case FIXUtil.FixMessageVersion.LiffeUTP
                AddTag(sMessage, "11", ClOrdID, False) ' ClOrdID
                AddTag(sMessage, "41", OrigClOrdID, True) ' OrigClOrdID
                AddTag(sMessage, "37", OrderID, True) ' OrderID
                AddTag(sMessage, "60", TransactTime, False) ' TransactTime
                AddTag(sMessage, "38", OrderQty, False) ' OrderQty
                AddTag(sMessage, "22", SecurityIDSource, False) ' SecurityIDSource
                AddTag(sMessage, "48", SecurityID, False) ' SecurityID
                AddTag(sMessage, "5837", RiskID, True) ' RiskID
                AddTag(sMessage, "54", Side, False) ' Side
                AddTag(sMessage, "20051", ClientIDCode, True) ' ClientIDCode
                AddTag(sMessage, "20128", ExecutionDecision, True) ' ExecutionDecision
                AddTag(sMessage, "21017", DirectElectronicAccess, True) ' DirectElectronicAccess
            ' The longest layout. ListID (66), SORIndicator, SettlMethod and the clearing account
            ' and firm tags are sent only here.
            Case FIXUtil.FixMessageVersion.Fidessa
                AddTag(sMessage, "41", OrigClOrdID, False) ' OrigClOrdID
                AddTag(sMessage, "37", OrderID, True) ' OrderID
                AddTag(sMessage, "66", ListID, True) ' ListID
                AddTag(sMessage, "11", ClOrdID, False) ' ClOrdID
                AddTag(sMessage, "1", Account, True) ' Account			
                AddTag(sMessage, "55", Symbol, False) ' Symbol
                AddTag(sMessage, "65", SymbolSfx, True) ' Symbol Suffix
                AddTag(sMessage, "48", SecurityID, True) ' SecurityID
                AddTag(sMessage, "22", SecurityIDSource, True) ' SecurityIDSource
                AddTag(sMessage, "461", CFICode, True) ' CFICode
                AddTag(sMessage, "200", MaturityMonthYear, True) ' MaturityMonthYear
                AddTag(sMessage, "541", MaturityDate, True) ' MaturityDate
                AddTag(sMessage, "470", CountryOfIssue, True) ' CountryOfIssue
                AddTag(sMessage, "202", StrikePrice, True) ' StrikePrice
                AddTag(sMessage, "207", SecurityExchange, True) ' SecurityExchange
                AddTag(sMessage, "106", Issuer, True) ' Issuer
                AddTag(sMessage, "107", SecurityDesc, True) ' SecurityDesc
                AddTag(sMessage, "100", ExDestination, True) ' ExDestination
                AddTag(sMessage, "54", Side, False) ' Side
                AddTag(sMessage, "60", TransactTime, False) ' TransactTime
                AddTag(sMessage, "38", OrderQty, True) ' OrderQty
                AddTag(sMessage, "152", CashOrderQty, True) ' CashOrderQty
                AddTag(sMessage, "423", PriceType, True) ' PriceType
                AddTag(sMessage, "376", ComplianceID, True) ' ComplianceID
                AddTag(sMessage, "58", Text, True) ' Text
                AddTag(sMessage, "15", Currency, True) ' Currency
                AddTag(sMessage, "77", PositionEffect, True) ' PositionEffect
                AddTag(sMessage, "203", CoveredOrUncovered, True) ' CoveredOrUncovered
                AddTag(sMessage, "204", CustormerOrFirm, True) ' CustormerOrFirm
                AddTag(sMessage, "439", ClearingAccount, True) ' ClearingAccount
                AddTag(sMessage, "440", ClearingFirm, True) ' ClearingFirm
                ' Same empty-group rule as NADEX, but each party also carries 447 between 448 and
                ' 452.
                If (Parties.Count > 0) Then
                    AddTag(sMessage, "453", CStr(Parties.Count), False)
                    For Each party In Parties
                        AddTag(sMessage, "448", party.PartyID, False)
                        AddTag(sMessage, "447", party.PartyIDSource, False)
                        AddTag(sMessage, "452", party.PartyRole, False)
                    Next
                End If
                AddTag(sMessage, "7116", SORIndicator, True) ' SORIndicator
                AddTag(sMessage, "1193", SettlMethod, True) ' SettlMethod
                AddTag(sMessage, "1028", ManualOrderIndicator, True) ' ManualOrderIndicator
            ' EMM (20020), OrdType (40), PegPriceType (1094) and OrderCategory (21041) appear only
            ' in this layout.
            Case FIXUtil.FixMessageVersion.EuronextOptiq
                AddTag(sMessage, "11", ClOrdID, False) 'ClOrdID
                AddTag(sMessage, "48", SecurityID, False) 'SecurityID
                AddTag(sMessage, "22", SecurityIDSource, False) 'SecurityIDSource
                AddTag(sMessage, "20020", EMM, False) 'EMM
                AddTag(sMessage, "37", OrderID, True) 'OrderID
                AddTag(sMessage, "41", OrigClOrdID, True) 'OrigClOrdID
                AddTag(sMessage, "54", Side, False) 'Side
                ' Unlike the NADEX and Fidessa layouts, the party count is written even when
                ' Parties is empty, giving 453=0. Each entry here has four tags, ending with 2376.
                AddTag(sMessage, "453", CStr(Parties.Count), False) 'NoPartyIDs
                For Each party In Parties
                    AddTag(sMessage, "448", party.PartyID, False)
                    AddTag(sMessage, "447", party.PartyIDSource, False)
                    AddTag(sMessage, "452", party.PartyRole, False)
                    AddTag(sMessage, "2376", party.PartyRoleQualifier, False)
                Next
                ' The attribute group is sent only when it is not empty. With two attributes, the
                ' output is 2593=2 followed by two 2594/2595 pairs.
                If (OrderAttributes.Count > 0) Then
                    AddTag(sMessage, "2593", CStr(OrderAttributes.Count), False) 'NoOrigAttributes
                    For Each orderattribute In OrderAttributes
                        AddTag(sMessage, "2594", orderattribute.OrderAttributeType, False)
                        AddTag(sMessage, "2595", orderattribute.OrderAttributeValue, False)
                    Next
                End If
                AddTag(sMessage, "60", TransactTime, False) ' TransactTime
                AddTag(sMessage, "40", OrdType, False) 'OrdType
                AddTag(sMessage, "1094", PegPriceType, True) 'PegPriceType
                AddTag(sMessage, "21041", OrderCategory, True) 'OrderCategory
            Case FIXUtil.FixMessageVersion.T4
                AddTag(sMessage, "1", Account, False) ' Account
                AddTag(sMessage, "37", OrderID, False) ' OrderID
                AddTag(sMessage, "11", ClOrdID, False) ' ClOrdID
                AddTag(sMessage, "38", OrderQty, True) 'OrderQty
                AddTag(sMessage, "41", OrigClOrdID, False) ' OrigClOrdID      
                AddTag(sMessage, "48", SecurityID, False) ' SecurityID   
                AddTag(sMessage, "54", Side, False) ' Side
                AddTag(sMessage, "55", Symbol, False) ' Symbol
                AddTag(sMessage, "207", SecurityExchange, False) ' SecurityExchange
                AddTag(sMessage, "58", Text, True) 'Text
                AddTag(sMessage, "60", TransactTime, False) ' TransactTime
                AddTag(sMessage, "107", SecurityDesc, True) ' SecurityDesc
                AddTag(sMessage, "109", ClientID, True) 'ClientID
                AddTag(sMessage, "167", SecurityType, True) ' SecurityType
                AddTag(sMessage, "1028", ManualOrderIndicator, True) ' ManualOrderIndicator
            Case FIXUtil.FixMessageVersion.MIAX
                AddTag(sMessage, "11", ClOrdID, False) 'ClOrdID
                ' Only one identifier is carried. With OrigClOrdID empty and OrderID "99", tag 37
                ' gets "99" and tag 41 gets an empty value. With OrigClOrdID "A1", tag 37 gets an
                ' empty value and tag 41 gets "A1".
                AddTag(sMessage, "37", If(String.IsNullOrEmpty(OrigClOrdID), OrderID, String.Empty), True) ' replacing OrderID with OrigClOrdID according to ADL_MIAX_NSMD_FIX_Orders_v14.0.6_03.08.2021_Cancel_reject
                AddTag(sMessage, "38", OrderQty, True)
                AddTag(sMessage, "41", If(String.IsNullOrEmpty(OrigClOrdID), String.Empty, OrigClOrdID), True)
                AddTag(sMessage, "54", Side, True)
                AddTag(sMessage, "55", Symbol, False)
                AddTag(sMessage, "60", TransactTime, False)
        End Select
        ' ASCII encoding turns any character outside 7-bit ASCII into '?', so non-ASCII text in a
        ' field is not preserved on the wire.
        Return (Encoding.ASCII.GetBytes(sMessage.ToString()))
    End Function

    ''' <summary>
    ''' Returns True when the tag was consumed and False when neither the base nor this class knows
    ''' it; the caller decides what an unknown tag means.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean

        ' The base gets first claim, so a tag it handles never reaches the cases below, even if
        ' one is listed here.
        If (MyBase.ParseTag(piTag, psValue)) Then
            Return True
        End If
        Select Case piTag
            Case 1
                Account = psValue
            Case 11
                ClOrdID = psValue
            Case 66
                ListID = psValue
            Case 37
                OrderID = psValue
            Case 38
                OrderQty = psValue
            Case 41
                OrigClOrdID = psValue
            Case 48
                SecurityID = psValue
            Case 54
                Side = psValue
            Case 55
                Symbol = psValue
            Case 207
                SecurityExchange = psValue
            Case 461
                CFICode = psValue
            ' Leg tags are routed through GetActive with the tag number, which leaves it to the
            ' group list to decide which leg receives the value.
            Case 10004
                InstrumentLegs.GetActive(piTag).PromptType = psValue
            Case 10000
                InstrumentLegs.GetActive(piTag).MaturityRollingPrompt = psValue
            Case 541
                InstrumentLegs.GetActive(piTag).MaturityDate = psValue
            Case 10001
                InstrumentLegs.GetActive(piTag).MaturityAveragePrompt = psValue
            Case 58
                Text = psValue
            Case 60
                TransactTime = psValue
            Case 107
                SecurityDesc = psValue
            Case 109
                ClientID = psValue
            Case 167
                SecurityType = psValue
            Case 9717
                CorrelationClOrdID = psValue
            Case 9139
                OriginatorUserId = psValue
            Case 76
                ExecBroker = psValue
            Case 22
                SecurityIDSource = psValue
            Case 200
                MaturityMonthYear = psValue
            Case 201
                PutOrCall = psValue
            Case 202
                StrikePrice = psValue
            Case 205
                MaturityDay = psValue
            ' Party tags use the same GetActive routing, so the order of 448, 447, 452 and 2376 in
            ' the input is what the group list sees.
            Case 447
                Parties.GetActive(piTag).PartyIDSource = psValue
            Case 448
                Parties.GetActive(piTag).PartyID = psValue
            Case 452
                Parties.GetActive(piTag).PartyRole = psValue
            Case 2376
                Parties.GetActive(piTag).PartyRoleQualifier = psValue
            Case 5837
                RiskID = psValue
            Case 1028
                ManualOrderIndicator = psValue
            Case 1300
                MarketSegmentID = psValue
            Case 30048
                SimpleSecurityID = psValue
            Case 20655
                TargetPartyIDSessionID = psValue
            ' Tags 5004 and 25004 (below) both land in OEOID, so a message carrying both keeps
            ' whichever value is parsed last.
            Case 5004
                OEOID = psValue
            Case 20051
                ClientIDCode = psValue
            Case 20128
                ExecutionDecision = psValue
            Case 21017
                DirectElectronicAccess = psValue
            Case 7700
                MassCancelInst = psValue
            Case 7695
                MassCancelID = psValue
            Case 25004
                OEOID = psValue
            Case 65
                SymbolSfx = psValue
            Case 470
                CountryOfIssue = psValue
            Case 106
                Issuer = psValue
            Case 100
                ExDestination = psValue
            Case 152
                CashOrderQty = psValue
            Case 423
                PriceType = psValue
            Case 376
                ComplianceID = psValue
            Case 15
                Currency = psValue
            Case 77
                PositionEffect = psValue
            Case 203
                CoveredOrUncovered = psValue
            Case 204
                CustormerOrFirm = psValue
            Case 439
                ClearingAccount = psValue
            Case 440
                ClearingFirm = psValue
            Case 7116
                SORIndicator = psValue
            Case 1193
                SettlMethod = psValue
            Case 5149
                Memo = psValue
            Case 20020
                EMM = psValue
            Case 40
                OrdType = psValue
            Case 1094
                PegPriceType = psValue
            Case 21041
                OrderCategory = psValue
            ' Order attribute pairs follow the same GetActive routing as legs and parties.
            Case 2594
                OrderAttributes.GetActive(piTag).OrderAttributeType = psValue
            Case 2595
                OrderAttributes.GetActive(piTag).OrderAttributeValue = psValue
            ' Group count tags are accepted but not stored. The counts sent on output are
            ' recomputed from the list sizes, so the parsed count is never checked against the
            ' entries received.
            Case 453
            Case 2593
            Case 10010
            ' Any other tag is reported as unhandled rather than stored.
            Case Else
                Return (False)
        End Select
        Return (True)
    End Function

	''' <summary>
	''' Builds a standalone element named after MessageType. It holds the base attributes, then
	''' every field of this class regardless of venue, then child content for legs, parties and
	''' order attributes.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String

		Dim oDocument As New XmlDocument()
		Dim oMessageNode As XmlNode
		oMessageNode = oDocument.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
		oDocument.AppendChild(oMessageNode)

		' Base attributes are written first, so they come before this class's attributes on the
		' element.
		SaveBaseAttributes(oMessageNode)

        ' Every field is saved with the same False flag in a fixed order, and instrument legs are
        ' inserted right after CFICode.
        XMLUtil.SaveAttribute(oMessageNode, "Account", Account, False)
        XMLUtil.SaveAttribute(oMessageNode, "ClOrdID", ClOrdID, False)
        XMLUtil.SaveAttribute(oMessageNode, "ListID", ListID, False)
        XMLUtil.SaveAttribute(oMessageNode, "OrderID", OrderID, False)
        XMLUtil.SaveAttribute(oMessageNode, "OrderQty", OrderQty, False)
        XMLUtil.SaveAttribute(oMessageNode, "OrigClOrdID", OrigClOrdID, False)
        XMLUtil.SaveAttribute(oMessageNode, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(oMessageNode, "Side", Side, False)
        XMLUtil.SaveAttribute(oMessageNode, "Symbol", Symbol, False)
        XMLUtil.SaveAttribute(oMessageNode, "SecurityExchange", SecurityExchange, False)
        XMLUtil.SaveAttribute(oMessageNode, "CFICode", CFICode, False)
        ' Each leg adds its own XML under the message node; what it writes is up to the leg type.
        For Each InsLeg In InstrumentLegs
            InsLeg.AddMessageXML(oMessageNode)
        Next
        XMLUtil.SaveAttribute(oMessageNode, "Text", Text, False)
        XMLUtil.SaveAttribute(oMessageNode, "TransactTime", TransactTime, False)
        XMLUtil.SaveAttribute(oMessageNode, "SecurityDesc", SecurityDesc, False)
        XMLUtil.SaveAttribute(oMessageNode, "ClientID", ClientID, False)
        XMLUtil.SaveAttribute(oMessageNode, "SecurityType", SecurityType, False)
        XMLUtil.SaveAttribute(oMessageNode, "CorrelationClOrdID", CorrelationClOrdID, False)
        XMLUtil.SaveAttribute(oMessageNode, "OriginatorUserId", OriginatorUserId, False)
        XMLUtil.SaveAttribute(oMessageNode, "ExecBroker", ExecBroker, False)
        XMLUtil.SaveAttribute(oMessageNode, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(oMessageNode, "MaturityMonthYear", MaturityMonthYear, False)
        XMLUtil.SaveAttribute(oMessageNode, "MaturityDay", MaturityDay, False)
        XMLUtil.SaveAttribute(oMessageNode, "PutOrCall", PutOrCall, False)
        XMLUtil.SaveAttribute(oMessageNode, "StrikePrice", StrikePrice, False)
        XMLUtil.SaveAttribute(oMessageNode, "RiskID", RiskID, False)
        XMLUtil.SaveAttribute(oMessageNode, "ManualOrderIndicator", ManualOrderIndicator, False)
        XMLUtil.SaveAttribute(oMessageNode, "MarketSegmentID", MarketSegmentID, False)
        XMLUtil.SaveAttribute(oMessageNode, "SimpleSecurityID", SimpleSecurityID, False)
        XMLUtil.SaveAttribute(oMessageNode, "TargetPartyIDSessionID", TargetPartyIDSessionID, False)
        ' OEOID is saved under the attribute name OperatorID, so XML readers must look for that
        ' name.
        XMLUtil.SaveAttribute(oMessageNode, "OperatorID", OEOID, False)
        XMLUtil.SaveAttribute(oMessageNode, "ClientIDCode", ClientIDCode, False)
        XMLUtil.SaveAttribute(oMessageNode, "ExecutionDecision", ExecutionDecision, False)
        XMLUtil.SaveAttribute(oMessageNode, "DirectElectronicAccess", DirectElectronicAccess, False)
        XMLUtil.SaveAttribute(oMessageNode, "MassCancelInst", MassCancelInst, False)
        XMLUtil.SaveAttribute(oMessageNode, "MassCancelID", MassCancelID, False)
        XMLUtil.SaveAttribute(oMessageNode, "SymbolSfx", SymbolSfx, False)
        XMLUtil.SaveAttribute(oMessageNode, "MaturityDate", MaturityDate, False)
        XMLUtil.SaveAttribute(oMessageNode, "CountryOfIssue", CountryOfIssue, False)
        XMLUtil.SaveAttribute(oMessageNode, "Issuer", Issuer, False)
        XMLUtil.SaveAttribute(oMessageNode, "ExDestination", ExDestination, False)
        XMLUtil.SaveAttribute(oMessageNode, "CashOrderQty", CashOrderQty, False)
        XMLUtil.SaveAttribute(oMessageNode, "PriceType", PriceType, False)
        XMLUtil.SaveAttribute(oMessageNode, "ComplianceID", ComplianceID, False)
        XMLUtil.SaveAttribute(oMessageNode, "Currency", Currency, False)
        XMLUtil.SaveAttribute(oMessageNode, "PositionEffect", PositionEffect, False)
        XMLUtil.SaveAttribute(oMessageNode, "CoveredOrUncovered", CoveredOrUncovered, False)
        XMLUtil.SaveAttribute(oMessageNode, "CustormerOrFirm", CustormerOrFirm, False)
        XMLUtil.SaveAttribute(oMessageNode, "ClearingAccount", ClearingAccount, False)
        XMLUtil.SaveAttribute(oMessageNode, "ClearingFirm", ClearingFirm, False)
        XMLUtil.SaveAttribute(oMessageNode, "SORIndicator", SORIndicator, False)
        XMLUtil.SaveAttribute(oMessageNode, "SettlMethod", SettlMethod, False)
        XMLUtil.SaveAttribute(oMessageNode, "Memo", Memo, False)
        XMLUtil.SaveAttribute(oMessageNode, "EMM", EMM, False)
        XMLUtil.SaveAttribute(oMessageNode, "OrdType", OrdType, False)
        XMLUtil.SaveAttribute(oMessageNode, "PegPriceType", PegPriceType, False)
        XMLUtil.SaveAttribute(oMessageNode, "OrderCategory", OrderCategory, False)
        ' Parties and then order attributes are appended last, after all the flat attributes.
        For Each party In Parties
            party.AddMessageXML(oMessageNode)
        Next
        For Each orderattribute In OrderAttributes
            orderattribute.AddMessageXML(oMessageNode)
        Next

        ' The element's OuterXml is returned, so the result is the element markup alone, with no
        ' XML declaration.
        Return (oMessageNode.OuterXml)
	End Function
#End Region
End Class
