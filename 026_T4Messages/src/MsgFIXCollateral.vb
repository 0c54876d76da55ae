''' <summary>
''' Three message classes for a collateral inquiry, its acknowledgement and the collateral report,
''' each converting between public string fields and FIX-style tag=value text or a single XML
''' element. Each follows the same cycle inherited from MsgFIXBase: InitMessageData resets the
''' fields, ParseTag stores incoming tag values one at a time, BuildMessageBytes appends body tags
''' after BaseBuildMessage and encodes the text as ASCII, and BuildMessageXML writes fields as
''' attributes and group entries as child elements. Repeating groups (parties, inquiry qualifiers,
''' miscellaneous fees) are held in GroupList instances. On output the count tag is derived from the
''' list; on input it is skipped, and GetActive selects the entry for each member tag. Values stay
''' raw strings throughout, and nothing here converts or validates them.
''' </summary>
Public Class MsgFIXCollateralInquiry
    Inherits MsgFIXBase

    ''' <summary>
    ''' Written as tag 909 and read back from the same tag; like every field in these classes it
    ''' holds the tag's text exactly as received or as set, never a parsed value.
    ''' </summary>
    Public CollInquiryID As String
    Public SubscriptionRequestType As String
    Public ResponseTransportType As String
    Public Account As String
    Public AccountType As String
    Public Text As String
    ''' <summary>
    ''' Party ID and role pairs; the group's Count becomes tag 453 on output, so callers change the
    ''' number of parties by adding or removing entries, not by setting a count.
    ''' </summary>
    Public Parties As GroupList(Of FIXParty)
    ''' <summary>
    ''' Sent under count tag 938 with one 896 tag per entry; in the byte form each entry contributes
    ''' only its CollInquiryQualifier.
    ''' </summary>
    Public Qualifiers As GroupList(Of FIXInquiryQualifier)

    ''' <summary>
    ''' Marks the instance as FIXCollateralInquiry in the Misc category without supplying any raw
    ''' data.
    ''' </summary>
    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXCollateralInquiry, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Passes the message version and the raw bytes of a received inquiry to MsgFIXBase unchanged,
    ''' with the same type and category as the parameterless constructor.
    ''' </summary>
    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.FIXCollateralInquiry, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the base fields first, then sets every string to empty and replaces both group lists
    ''' with new empty ones. The build methods can therefore read each field without null checks,
    ''' and a reset never keeps group entries from an earlier message.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        CollInquiryID = ""
        SubscriptionRequestType = ""
        ResponseTransportType = ""
        Account = ""
        AccountType = ""
        Text = ""
        Parties = New GroupList(Of FIXParty)
        Qualifiers = New GroupList(Of FIXInquiryQualifier)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As System.Text.StringBuilder

        sb = New System.Text.StringBuilder
        sb.Append(BaseBuildMessage())

        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.T4
                ' The fourth AddTag argument is False for the identifiers, the counts and the
                ' first member of each group, and True for the remaining fields. How that flag is
                ' honoured lies in AddTag itself.
                AddTag(sb, "909", CollInquiryID, False)
                AddTag(sb, "263", SubscriptionRequestType, False)
                AddTag(sb, "725", ResponseTransportType, True)
                AddTag(sb, "1", Account, True)
                AddTag(sb, "581", AccountType, True)
                ' The group is written only when it has entries, so an empty list yields no 453
                ' tag at all rather than 453=0. With two parties the output is 453=2, then 448 and
                ' 452 for the first party, then 448 and 452 for the second. Each ID therefore
                ' precedes its role.
                If Parties.Count > 0 Then
                    Dim oParty As FIXParty

                    AddTag(sb, "453", CStr(Parties.Count), False)
                    For Each oParty In Parties
                        AddTag(sb, "448", oParty.PartyID, False)
                        AddTag(sb, "452", oParty.PartyRole, True)
                    Next
                End If
                ' Qualifiers follow the same pattern: three entries give 938=3 followed by three
                ' 896 tags in list order, and an empty list writes neither the count nor any
                ' member.
                If Qualifiers.Count > 0 Then
                    AddTag(sb, "938", CStr(Qualifiers.Count), False)
                    For Each oQualifier As FIXInquiryQualifier In Qualifiers
                        AddTag(sb, "896", oQualifier.CollInquiryQualifier, False)
                    Next

                End If
                AddTag(sb, "58", Text, True)
        End Select

        ' System.Text.Encoding.ASCII replaces any character outside 7-bit ASCII with '?', so such
        ' characters in Text or an ID do not survive the byte form.
        Return System.Text.Encoding.ASCII.GetBytes(sb.ToString)
    End Function

    ''' <summary>
    ''' MsgFIXBase gets first refusal. A tag it accepts never reaches the Select below, so if a base
    ''' tag shared a number with one listed here, the base would keep the value. The method returns
    ''' True when the tag was stored or deliberately ignored, and False when neither level knows the
    ''' tag.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        End If

        Select Case piTag
            Case 909
                CollInquiryID = psValue
            Case 263
                SubscriptionRequestType = psValue
            Case 725
                ResponseTransportType = psValue
            Case 1
                Account = psValue
            Case 581
                AccountType = psValue
            ' Group member tags go through GetActive with their tag number, leaving GroupList to
            ' choose which entry receives the value; this method never adds entries itself.
            Case 448
                Parties.GetActive(piTag).PartyID = psValue
            Case 452
                Parties.GetActive(piTag).PartyRole = psValue
            Case 896
                Qualifiers.GetActive(piTag).CollInquiryQualifier = psValue
            Case 58
                Text = psValue
            ' The received counts are dropped because output always recomputes them from each
            ' list's Count, and no field in this class holds them.
            Case 453, 938
                ' Ignorable
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Builds a standalone element named after MessageType, adds the base attributes, then one
    ''' attribute per string field, then one child per party and per qualifier through each entry's
    ''' AddMessageXML. There is no version switch here, so the XML form is produced whatever
    ''' MessageVersion holds, and no group count is written.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New Xml.XmlDocument
        Dim xmlMsg As Xml.XmlNode

        xmlMsg = xmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(xmlMsg)
        SaveBaseAttributes(xmlMsg)

        XMLUtil.SaveAttribute(xmlMsg, "CollInquiryID", CollInquiryID, False)
        XMLUtil.SaveAttribute(xmlMsg, "SubscriptionRequestType", SubscriptionRequestType, False)
        XMLUtil.SaveAttribute(xmlMsg, "ResponseTransportType", ResponseTransportType, False)
        XMLUtil.SaveAttribute(xmlMsg, "Account", Account, False)
        XMLUtil.SaveAttribute(xmlMsg, "AccountType", AccountType, False)
        XMLUtil.SaveAttribute(xmlMsg, "Text", Text, False)

        For Each oParty As FIXParty In Parties
            oParty.AddMessageXML(xmlMsg)
        Next
        For Each oQualifier As FIXInquiryQualifier In Qualifiers
            oQualifier.AddMessageXML(xmlMsg)
        Next

        Return xmlMsg.OuterXml
    End Function
End Class

''' <summary>
''' Acknowledgement of a collateral inquiry. It echoes CollInquiryID (909) and adds status (945),
''' result (946) and the report count (911). It carries the party group but no qualifier group.
''' </summary>
Public Class MsgFIXCollateralInquiryAck
    Inherits MsgFIXBase

    Public CollInquiryID As String
    Public CollInquiryStatus As String
    Public CollInquiryResult As String
    ''' <summary>
    ''' Kept as text and written verbatim as tag 911; nothing here reads it as a number, so a
    ''' malformed count passes through unchanged.
    ''' </summary>
    Public TotNumReports As String
    Public Account As String
    Public AccountType As String
    Public Text As String
    Public Parties As GroupList(Of FIXParty)

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXCollateralInquiryAck, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.FIXCollateralInquiryAck, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Same reset as the inquiry: base fields first, then empty strings and a fresh party list.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        CollInquiryID = ""
        CollInquiryStatus = ""
        CollInquiryResult = ""
        TotNumReports = ""
        Account = ""
        AccountType = ""
        Text = ""
        Parties = New GroupList(Of FIXParty)
    End Sub

    ''' <summary>
    ''' For T4, writes 909, 945, 946 and 911 with False as the last AddTag argument, and the account
    ''' fields, party roles and Text with True. Any other version gets only the base part.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As System.Text.StringBuilder

        sb = New System.Text.StringBuilder
        sb.Append(BaseBuildMessage())

        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.T4
                AddTag(sb, "909", CollInquiryID, False)
                AddTag(sb, "945", CollInquiryStatus, False)
                AddTag(sb, "946", CollInquiryResult, False)
                AddTag(sb, "911", TotNumReports, False)
                AddTag(sb, "1", Account, True)
                AddTag(sb, "581", AccountType, True)
                ' An empty party list emits neither 453 nor any member tags; one party emits
                ' 453=1, then 448, then 452.
                If Parties.Count > 0 Then
                    AddTag(sb, "453", CStr(Parties.Count), False)
                    For Each oParty As FIXParty In Parties
                        AddTag(sb, "448", oParty.PartyID, False)
                        AddTag(sb, "452", oParty.PartyRole, True)
                    Next
                End If
                AddTag(sb, "58", Text, True)
        End Select

        Return System.Text.Encoding.ASCII.GetBytes(sb.ToString)
    End Function

    ''' <summary>
    ''' Handles each tag that BuildMessageBytes writes, after the base class has had its chance.
    ''' Unlike the inquiry, tags 938 and 896 are not listed, so they return False unless the base
    ''' accepts them.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        End If

        Select Case piTag
            Case 909
                CollInquiryID = psValue
            Case 945
                CollInquiryStatus = psValue
            Case 946
                CollInquiryResult = psValue
            Case 911
                TotNumReports = psValue
            Case 1
                Account = psValue
            Case 581
                AccountType = psValue
            Case 448
                Parties.GetActive(piTag).PartyID = psValue
            Case 452
                Parties.GetActive(piTag).PartyRole = psValue
            Case 58
                Text = psValue
            ' Tag 453 is accepted but not stored, because the output count comes from
            ' Parties.Count.
            Case 453
                ' Ignorable
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Attributes follow the field declaration order, and party entries are appended as children
    ''' after them.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New Xml.XmlDocument
        Dim xmlMsg As Xml.XmlNode

        xmlMsg = xmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(xmlMsg)
        SaveBaseAttributes(xmlMsg)

        XMLUtil.SaveAttribute(xmlMsg, "CollInquiryID", CollInquiryID, False)
        XMLUtil.SaveAttribute(xmlMsg, "CollInquiryStatus", CollInquiryStatus, False)
        XMLUtil.SaveAttribute(xmlMsg, "CollInquiryResult", CollInquiryResult, False)
        XMLUtil.SaveAttribute(xmlMsg, "TotNumReports", TotNumReports, False)
        XMLUtil.SaveAttribute(xmlMsg, "Account", Account, False)
        XMLUtil.SaveAttribute(xmlMsg, "AccountType", AccountType, False)
        XMLUtil.SaveAttribute(xmlMsg, "Text", Text, False)

        For Each oParty As FIXParty In Parties
            oParty.AddMessageXML(xmlMsg)
        Next

        Return xmlMsg.OuterXml
    End Function
End Class

''' <summary>
''' Collateral report carrying the inquiry link fields, a party group, a miscellaneous fee group,
''' cash and position figures, instrument fields, a nested FIXAccount block and user details, all as
''' text.
''' </summary>
Public Class MsgFIXCollateralReport
    Inherits MsgFIXBase

    Public CollReportID As String
    Public CollInquiryID As String
    Public CollStatus As String
    Public TotNumReports As String
    Public LastReportRequested As String
    Public Account As String
    Public AccountType As String
    Public Text As String
    Public Parties As GroupList(Of FIXParty)
    ''' <summary>
    ''' Fee group sent under count tag 136. Each entry writes its amount as 137 first, then currency
    ''' 138, type 139 and basis 891.
    ''' </summary>
    Public MiscFees As GroupList(Of FIXMiscFees)

    'Collateral status reporting tags
    Public Currency As String
    Public MarginExcess As String
    Public TotalNetValue As String
    Public CashOutstanding As String
    Public StartCash As String
    Public EndCash As String
    Public Quantity As String
    Public QuantityType As String
    Public Symbol As String
    Public SecurityID As String
    Public SecurityExchange As String
    Public MaturityMonthYear As String
    Public SecurityType As String
    Public PutOrCall As String
    Public StrikePrice As String
    Public TradeDate As String
    ''' <summary>
    ''' Buys through TotalOpenVolume map to the consecutive tags 3000 to 3011 in declaration order,
    ''' in both BuildMessageBytes and ParseTag.
    ''' </summary>
    Public Buys As String
    Public Sells As String
    Public WorkingBuys As String
    Public WorkingSells As String
    Public OvernightUPL As String
    Public AverageOpenTicks As String
    Public OvernightPosition As String
    Public CurrencyRate As String
    Public TotalBuyFillTicks As String
    Public TotalSellFillTicks As String
    Public TotalOpenTicks As String
    Public TotalOpenVolume As String
    ''' <summary>
    ''' UserID through UserType map to tags 3140 to 3146 in declaration order.
    ''' </summary>
    Public UserID As String
    Public UserName As String
    Public UserFirm As String
    Public UserParentFirm As String
    Public UserIsMaster As String
    Public UserRoles As String
    Public UserType As String
    ''' <summary>
    ''' A single nested object rather than a group. Its members travel as flat tags 3100 to 3128,
    ''' 3131 to 3139, plus 12 and 13, with no count tag. Every ParseTag case for them writes into
    ''' this one instance; tags 3129 and 3130 are used by neither direction.
    ''' </summary>
    Public AccountDetails As FIXAccount



    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXCollateralReport, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.FIXCollateralReport, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Besides clearing every string, creates new Parties, MiscFees and AccountDetails objects.
    ''' ParseTag dereferences AccountDetails without a null check, so parsing relies on this method
    ''' having run first.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        CollReportID = ""
        CollInquiryID = ""
        CollStatus = ""
        TotNumReports = ""
        LastReportRequested = ""
        Account = ""
        AccountType = ""
        Text = ""
        Currency = ""
        MarginExcess = ""
        TotalNetValue = ""
        CashOutstanding = ""
        StartCash = ""
        EndCash = ""
        Quantity = ""
        QuantityType = ""
        Symbol = ""
        SecurityID = ""
        SecurityExchange = ""
        MaturityMonthYear = ""
        SecurityType = ""
        PutOrCall = ""
        StrikePrice = ""
        TradeDate = ""
        Buys = ""
        Sells = ""
        WorkingBuys = ""
        WorkingSells = ""
        OvernightUPL = ""
        AverageOpenTicks = ""
        OvernightPosition = ""
        CurrencyRate = ""
        TotalBuyFillTicks = ""
        TotalSellFillTicks = ""
        TotalOpenTicks = ""
        TotalOpenVolume = ""
        UserID = ""
        UserName = ""
        UserFirm = ""
        UserParentFirm = ""
        UserIsMaster = ""
        UserRoles = ""
        UserType = ""
        Parties = New GroupList(Of FIXParty)
        MiscFees = New GroupList(Of FIXMiscFees)
        AccountDetails = New FIXAccount
    End Sub

    ''' <summary>
    ''' For T4, writes the report header tags, the party group, the fee group, Text, the cash
    ''' figures, the instrument fields, the 3000-range totals, the account block and the user block,
    ''' in that order. Among the plain fields only 908 is passed False; the group counts and the
    ''' first member tags are False too. Every other tag is passed True.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As System.Text.StringBuilder

        sb = New System.Text.StringBuilder
        sb.Append(BaseBuildMessage())

        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.T4
                AddTag(sb, "908", CollReportID, False)
                AddTag(sb, "909", CollInquiryID, True)
                AddTag(sb, "910", CollStatus, True)
                AddTag(sb, "911", TotNumReports, True)
                AddTag(sb, "912", LastReportRequested, True)
                AddTag(sb, "1", Account, True)
                AddTag(sb, "581", AccountType, True)
                ' A report with no parties and no fees writes neither 453 nor 136.
                If Parties.Count > 0 Then
                    AddTag(sb, "453", CStr(Parties.Count), False)
                    For Each oParty As FIXParty In Parties
                        AddTag(sb, "448", oParty.PartyID, False)
                        AddTag(sb, "452", oParty.PartyRole, True)
                    Next
                End If
                'Collateral status Reporting
                If MiscFees.Count > 0 Then
                    ' One fee produces 136=1, then 137, 138, 139 and 891; with several fees the
                    ' four-tag run repeats in list order.
                    AddTag(sb, "136", CStr(MiscFees.Count), False)
                    For Each oMiscFees As FIXMiscFees In MiscFees
                        AddTag(sb, "137", oMiscFees.MiscFeeAmt, False)
                        AddTag(sb, "138", oMiscFees.MiscFeeCurr, True)
                        AddTag(sb, "139", oMiscFees.MiscFeeType, True)
                        AddTag(sb, "891", oMiscFees.MiscFeeBasis, True)
                    Next
                End If
                AddTag(sb, "58", Text, True)
                AddTag(sb, "15", Currency, True)
                AddTag(sb, "899", MarginExcess, True)
                AddTag(sb, "900", TotalNetValue, True)
                AddTag(sb, "901", CashOutstanding, True)
                AddTag(sb, "921", StartCash, True)
                AddTag(sb, "922", EndCash, True)
                AddTag(sb, "53", Quantity, True)
                AddTag(sb, "854", QuantityType, True)
                AddTag(sb, "55", Symbol, True)
                AddTag(sb, "48", SecurityID, True)
                AddTag(sb, "207", SecurityExchange, True)
                AddTag(sb, "200", MaturityMonthYear, True)
                AddTag(sb, "167", SecurityType, True)
                AddTag(sb, "201", PutOrCall, True)
                AddTag(sb, "202", StrikePrice, True)
                AddTag(sb, "75", TradeDate, True)
                AddTag(sb, "3000", Buys, True)
                AddTag(sb, "3001", Sells, True)
                AddTag(sb, "3002", WorkingBuys, True)
                AddTag(sb, "3003", WorkingSells, True)
                AddTag(sb, "3004", OvernightUPL, True)
                AddTag(sb, "3005", AverageOpenTicks, True)
                AddTag(sb, "3006", OvernightPosition, True)
                AddTag(sb, "3007", CurrencyRate, True)
                AddTag(sb, "3008", TotalBuyFillTicks, True)
                AddTag(sb, "3009", TotalSellFillTicks, True)
                AddTag(sb, "3010", TotalOpenTicks, True)
                AddTag(sb, "3011", TotalOpenVolume, True)
                ' Each AccountDetails member goes out as its own tag, so even an untouched
                ' FIXAccount produces one AddTag call per member.
                AddTag(sb, "3100", AccountDetails.AccountID, True)
                AddTag(sb, "3101", AccountDetails.AccountName, True)
                AddTag(sb, "3102", AccountDetails.ActiveTimeStart, True)
                AddTag(sb, "3103", AccountDetails.ActiveTimeStop, True)
                AddTag(sb, "3104", AccountDetails.BlockExpiring, True)
                AddTag(sb, "3105", AccountDetails.DayLossLimit, True)
                AddTag(sb, "3106", AccountDetails.Deleted, True)
                AddTag(sb, "3107", AccountDetails.DisplayName, True)
                AddTag(sb, "3108", AccountDetails.EditMargin, True)
                AddTag(sb, "3109", AccountDetails.EMail, True)
                AddTag(sb, "3110", AccountDetails.Enabled, True)
                AddTag(sb, "3111", AccountDetails.Firm, True)
                AddTag(sb, "3112", AccountDetails.FirmID, True)
                AddTag(sb, "3113", AccountDetails.LossLimit, True)
                AddTag(sb, "3114", AccountDetails.LossLimitPC, True)
                AddTag(sb, "3115", AccountDetails.MarginPC, True)
                AddTag(sb, "3116", AccountDetails.MaxAccountPosition, True)
                AddTag(sb, "3117", AccountDetails.MaxClipSize, True)
                AddTag(sb, "3118", AccountDetails.MaxContractMargin, True)
                AddTag(sb, "3119", AccountDetails.MaxPosition, True)
                AddTag(sb, "3120", AccountDetails.MinBalance, True)
                AddTag(sb, "3121", AccountDetails.Mode, True)
                AddTag(sb, "3122", AccountDetails.OrderRouting, True)
                AddTag(sb, "3123", AccountDetails.OvernightMarginPC, True)
                AddTag(sb, "3124", AccountDetails.ParentFirmID, True)
                AddTag(sb, "3125", AccountDetails.PLRollover, True)
                AddTag(sb, "3126", AccountDetails.PositionRollover, True)
                AddTag(sb, "3127", AccountDetails.PreTradeDisabled, True)
                AddTag(sb, "3128", AccountDetails.RiskAlerts, True)
                AddTag(sb, "3131", AccountDetails.StrategyMaxClipSize, True)
                AddTag(sb, "3132", AccountDetails.StrategyMaxPosition, True)
                AddTag(sb, "3133", AccountDetails.StrategyTotalPitTrades, True)
                AddTag(sb, "3134", AccountDetails.TotalPitTrades, True)
                AddTag(sb, "3135", AccountDetails.UsePLForMargin, True)
                AddTag(sb, "3136", AccountDetails.WarningThresholdLossLimit, True)
                AddTag(sb, "3137", AccountDetails.WarningThresholdMargin, True)
                AddTag(sb, "3138", AccountDetails.WarningThresholdPL, True)
                AddTag(sb, "3139", AccountDetails.WideMarket, True)
                ' Commission and CommType use tags 12 and 13 rather than the 31xx range, but they
                ' are still read from AccountDetails.
                AddTag(sb, "12", AccountDetails.Commission, True)
                AddTag(sb, "13", AccountDetails.CommType, True)
                ' The user block comes last, after the whole account block.
                AddTag(sb, "3140", UserID, True)
                AddTag(sb, "3141", UserName, True)
                AddTag(sb, "3142", UserFirm, True)
                AddTag(sb, "3143", UserParentFirm, True)
                AddTag(sb, "3144", UserIsMaster, True)
                AddTag(sb, "3145", UserRoles, True)
                AddTag(sb, "3146", UserType, True)
        End Select

        ' The same ASCII encoding applies as in the other messages, so non-ASCII text in any
        ' field, including the account and user details, becomes '?'.
        Return System.Text.Encoding.ASCII.GetBytes(sb.ToString)
    End Function

    ''' <summary>
    ''' Uses the same precedence as the other messages: MsgFIXBase sees each tag first. Tag 1 fills
    ''' Account and tag 3100 fills AccountDetails.AccountID; these are separate fields, so changing
    ''' one never updates the other.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        End If

        Select Case piTag
            Case 908
                CollReportID = psValue
            Case 909
                CollInquiryID = psValue
            Case 910
                CollStatus = psValue
            Case 911
                TotNumReports = psValue
            Case 912
                LastReportRequested = psValue
            Case 1
                Account = psValue
            Case 581
                AccountType = psValue
            Case 448
                Parties.GetActive(piTag).PartyID = psValue
            Case 452
                Parties.GetActive(piTag).PartyRole = psValue
            Case 137
                ' Each fee member tag goes to whichever entry GetActive returns for that tag
                ' number.
                MiscFees.GetActive(piTag).MiscFeeAmt = psValue
            Case 138
                MiscFees.GetActive(piTag).MiscFeeCurr = psValue
            Case 139
                MiscFees.GetActive(piTag).MiscFeeType = psValue
            Case 891
                MiscFees.GetActive(piTag).MiscFeeBasis = psValue
            Case 58
                Text = psValue
            ' Both group counts are accepted and ignored, because output recomputes them from the
            ' lists.
            Case 453, 136
                ' Ignorable
            Case 15
                Currency = psValue
            Case 899
                MarginExcess = psValue
            Case 900
                TotalNetValue = psValue
            Case 901
                CashOutstanding = psValue
            Case 921
                StartCash = psValue
            Case 922
                EndCash = psValue
            Case 53
                Quantity = psValue
            Case 854
                QuantityType = psValue
            Case 55
                Symbol = psValue
            Case 48
                SecurityID = psValue
            Case 207
                SecurityExchange = psValue
            Case 200
                MaturityMonthYear = psValue
            Case 167
                SecurityType = psValue
            Case 201
                PutOrCall = psValue
            Case 202
                StrikePrice = psValue
            Case 75
                TradeDate = psValue
            Case 3000
                Buys = psValue
            Case 3001
                Sells = psValue
            Case 3002
                WorkingBuys = psValue
            Case 3003
                WorkingSells = psValue
            Case 3004
                OvernightUPL = psValue
            Case 3005
                AverageOpenTicks = psValue
            Case 3006
                OvernightPosition = psValue
            Case 3007
                CurrencyRate = psValue
            Case 3008
                TotalBuyFillTicks = psValue
            Case 3009
                TotalSellFillTicks = psValue
            Case 3010
                TotalOpenTicks = psValue
            Case 3011
                TotalOpenVolume = psValue

            ' Account block tags write straight into the AccountDetails object created by
            ' InitMessageData; a second occurrence of a tag overwrites the first.
            Case 3100
                AccountDetails.AccountID = psValue
            Case 3101
                AccountDetails.AccountName = psValue
            Case 3102
                AccountDetails.ActiveTimeStart = psValue
            Case 3103
                AccountDetails.ActiveTimeStop = psValue
            Case 3104
                AccountDetails.BlockExpiring = psValue
            Case 3105
                AccountDetails.DayLossLimit = psValue
            Case 3106
                AccountDetails.Deleted = psValue
            Case 3107
                AccountDetails.DisplayName = psValue
            Case 3108
                AccountDetails.EditMargin = psValue
            Case 3109
                AccountDetails.EMail = psValue
            Case 3110
                AccountDetails.Enabled = psValue
            Case 3111
                AccountDetails.Firm = psValue
            Case 3112
                AccountDetails.FirmID = psValue
            Case 3113
                AccountDetails.LossLimit = psValue
            Case 3114
                AccountDetails.LossLimitPC = psValue
            Case 3115
                AccountDetails.MarginPC = psValue
            Case 3116
                AccountDetails.MaxAccountPosition = psValue
            Case 3117
                AccountDetails.MaxClipSize = psValue
            Case 3118
                AccountDetails.MaxContractMargin = psValue
            Case 3119
                AccountDetails.MaxPosition = psValue
            Case 3120
                AccountDetails.MinBalance = psValue
            Case 3121
                AccountDetails.Mode = psValue
            Case 3122
                AccountDetails.OrderRouting = psValue
            Case 3123
                AccountDetails.OvernightMarginPC = psValue
            Case 3124
                AccountDetails.ParentFirmID = psValue
            Case 3125
                AccountDetails.PLRollover = psValue
            Case 3126
                AccountDetails.PositionRollover = psValue
            Case 3127
                AccountDetails.PreTradeDisabled = psValue
            Case 3128
                AccountDetails.RiskAlerts = psValue
            Case 3131
                AccountDetails.StrategyMaxClipSize = psValue
            Case 3132
                AccountDetails.StrategyMaxPosition = psValue
            Case 3133
                AccountDetails.StrategyTotalPitTrades = psValue
            Case 3134
                AccountDetails.TotalPitTrades = psValue
            Case 3135
                AccountDetails.UsePLForMargin = psValue
            Case 3136
                AccountDetails.WarningThresholdLossLimit = psValue
            Case 3137
                AccountDetails.WarningThresholdMargin = psValue
            Case 3138
                AccountDetails.WarningThresholdPL = psValue
            Case 3139
                AccountDetails.WideMarket = psValue
            ' Tags 12 and 13 land in AccountDetails, not in a top-level field, matching where
            ' BuildMessageBytes reads them.
            Case 12
                AccountDetails.Commission = psValue
            Case 13
                AccountDetails.CommType = psValue
            Case 3140
                UserID = psValue
            Case 3141
                UserName = psValue
            Case 3142
                UserFirm = psValue
            Case 3143
                UserParentFirm = psValue
            Case 3144
                UserIsMaster = psValue
            Case 3145
                UserRoles = psValue
            Case 3146
                UserType = psValue
            ' Any tag not listed, including 3129 and 3130, returns False when the base also
            ' rejects it.
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Top-level strings become attributes with False as the last SaveAttribute argument, unlike
    ''' the mixed flags in the byte form. AccountDetails then adds its own XML, followed by the
    ''' party children and the fee children.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New Xml.XmlDocument
        Dim xmlMsg As Xml.XmlNode

        xmlMsg = xmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(xmlMsg)
        SaveBaseAttributes(xmlMsg)

        XMLUtil.SaveAttribute(xmlMsg, "CollReportID", CollReportID, False)
        XMLUtil.SaveAttribute(xmlMsg, "CollInquiryID", CollInquiryID, False)
        XMLUtil.SaveAttribute(xmlMsg, "CollStatus", CollStatus, False)
        XMLUtil.SaveAttribute(xmlMsg, "TotNumReports", TotNumReports, False)
        XMLUtil.SaveAttribute(xmlMsg, "LastReportRequested", LastReportRequested, False)
        XMLUtil.SaveAttribute(xmlMsg, "Account", Account, False)
        XMLUtil.SaveAttribute(xmlMsg, "AccountType", AccountType, False)
        XMLUtil.SaveAttribute(xmlMsg, "Text", Text, False)

        XMLUtil.SaveAttribute(xmlMsg, "Currency", Currency, False)
        XMLUtil.SaveAttribute(xmlMsg, "MarginExcess", MarginExcess, False)
        XMLUtil.SaveAttribute(xmlMsg, "TotalNetValue", TotalNetValue, False)
        XMLUtil.SaveAttribute(xmlMsg, "CashOutstanding", CashOutstanding, False)
        XMLUtil.SaveAttribute(xmlMsg, "StartCash", StartCash, False)
        XMLUtil.SaveAttribute(xmlMsg, "EndCash", EndCash, False)
        XMLUtil.SaveAttribute(xmlMsg, "Quantity", Quantity, False)
        XMLUtil.SaveAttribute(xmlMsg, "QuantityType", QuantityType, False)
        XMLUtil.SaveAttribute(xmlMsg, "Symbol", Symbol, False)
        XMLUtil.SaveAttribute(xmlMsg, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(xmlMsg, "SecurityExchange", SecurityExchange, False)
        XMLUtil.SaveAttribute(xmlMsg, "MaturityMonthYear", MaturityMonthYear, False)
        XMLUtil.SaveAttribute(xmlMsg, "SecurityType", SecurityType, False)
        XMLUtil.SaveAttribute(xmlMsg, "PutOrCall", PutOrCall, False)
        XMLUtil.SaveAttribute(xmlMsg, "StrikePrice", StrikePrice, False)
        XMLUtil.SaveAttribute(xmlMsg, "TradeDate", TradeDate, False)
        XMLUtil.SaveAttribute(xmlMsg, "Buys", Buys, False)
        XMLUtil.SaveAttribute(xmlMsg, "Sells", Sells, False)
        XMLUtil.SaveAttribute(xmlMsg, "WorkingBuys", WorkingBuys, False)
        XMLUtil.SaveAttribute(xmlMsg, "WorkingSells", WorkingSells, False)
        XMLUtil.SaveAttribute(xmlMsg, "OvernightUPL", OvernightUPL, False)
        XMLUtil.SaveAttribute(xmlMsg, "AverageOpenTicks", AverageOpenTicks, False)
        XMLUtil.SaveAttribute(xmlMsg, "OvernightPosition", OvernightPosition, False)
        XMLUtil.SaveAttribute(xmlMsg, "CurrencyRate", CurrencyRate, False)
        XMLUtil.SaveAttribute(xmlMsg, "TotalBuyFillTicks", TotalBuyFillTicks, False)
        XMLUtil.SaveAttribute(xmlMsg, "TotalSellFillTicks", TotalSellFillTicks, False)
        XMLUtil.SaveAttribute(xmlMsg, "TotalOpenTicks", TotalOpenTicks, False)
        XMLUtil.SaveAttribute(xmlMsg, "TotalOpenVolume", TotalOpenVolume, False)
        XMLUtil.SaveAttribute(xmlMsg, "UserID", UserID, False)
        XMLUtil.SaveAttribute(xmlMsg, "UserName", UserName, False)
        XMLUtil.SaveAttribute(xmlMsg, "UserFirm", UserFirm, False)
        XMLUtil.SaveAttribute(xmlMsg, "UserParentFirm", UserParentFirm, False)
        XMLUtil.SaveAttribute(xmlMsg, "UserIsMaster", UserIsMaster, False)
        XMLUtil.SaveAttribute(xmlMsg, "UserRoles", UserRoles, False)
        XMLUtil.SaveAttribute(xmlMsg, "UserType", UserType, False)
        ' Called before the group loops, so the account output precedes the party and fee entries
        ' under the message element.
        AccountDetails.AddMessageXML(xmlMsg)

        For Each oParty As FIXParty In Parties
            oParty.AddMessageXML(xmlMsg)
        Next

        For Each oMiscFees As FIXMiscFees In MiscFees
            oMiscFees.AddMessageXML(xmlMsg)
        Next

        Return xmlMsg.OuterXml
    End Function
End Class
