' Builds, parses and renders as XML a FIX mass quote message: a header of string fields plus
' repeating quote sets that each hold quote entries. BuildMessageBytes writes the base header and
' then a tag=value body chosen by MessageVersion (ICE or EuronextOptiq), and encodes the result as
' ASCII. ParseTag works the other way: each incoming tag goes to the base class or into a field,
' or into the active entry of a group list. InitMessageData must run before either path, because
' it blanks every string and creates the message-level group lists.
Imports System.Xml
Imports System.Text

Public Class MsgFixMassQuote
    Inherits MsgFIXBase

    ''' <summary>
    ''' One repeating quote set. TotQuoteEntries is kept as the string it was given and written as
    ''' is, separately from tag 295, which is always the real count of QuoteEntries. QuoteEntries is
    ''' created inline, so every new set starts with an empty list.
    ''' </summary>
    Public Class QuoteSet
        Public QuoteSetID As String
        Public UnderlyingSymbol As String
        Public TotQuoteEntries As String
        Public QuoteEntries As New MsgFIXRoot.GroupList(Of QuoteEntry)
    End Class

    ''' <summary>
    ''' One quote within a set. The ICE layout writes Symbol and TransactTime, the Euronext layout
    ''' writes SecurityID, SecurityIDSource and EMM, and both write the bid and offer price and size
    ''' fields.
    ''' </summary>
    Public Class QuoteEntry
        Public QuoteEntryID As String
        Public Symbol As String
        Public SecurityID As String
        Public SecurityIDSource As String
        Public BidPx As String
        Public OfferPx As String
        Public BidSize As String
        Public OfferSize As String
        Public TransactTime As String
        Public EMM As String

    End Class
    ''' <summary>
    ''' Header fields are raw strings. ParseTag stores values unchanged and BuildMessageBytes writes
    ''' them back, so no validation or numeric conversion happens in this class.
    ''' </summary>
    Public QuoteID As String
    Public RiskProtectionReset As String
    Public SelfMatchPreventionID As String
    Public SelfMatchPreventionInstruction As String
    Public OriginatorUserID As String
    Public DirectElectronicAccess As String
    Public TradingCapacity As String
    Public LiquidityProvision As String
    Public CommodityDerivIndicator As String
    Public InvestmentDecision As String
    Public ExecutionDecision As String
    Public ClientIDCode As String
    Public MiFIDID As String
    Public LastCapacity As String
    Public AccountCode As String
    Public LPRole As String
    Public OrderOrigination As String
    Public RFEAnswer As String
    Public ClearingInstruction As String
    Public Text As String
    Public Account As String
    Public TechnicalOrdType As String
    Public PostingAction As String
    Public ManualOrderIndicator As String
    ''' <summary>
    ''' These four lists are declared without instances and InitMessageData allocates them, so they
    ''' stay Nothing until it has run.
    ''' </summary>
    Public QuoteSets As MsgFIXRoot.GroupList(Of QuoteSet)
    Public OrderAttributes As MsgFIXRoot.GroupList(Of FIXOrderAttribute)
    Public Parties As MsgFIXRoot.GroupList(Of FIXParty)
    Public NestedParties As MsgFIXRoot.GroupList(Of FIXParty)

    ''' <summary>
    ''' Creates an empty mass quote message in the Order category, to be filled field by field
    ''' before its bytes are built.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FixMassQuote, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Passes the message version and raw bytes to the base class; that version later selects the
    ''' branch in BuildMessageBytes.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.FixMassQuote, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' BaseInitMessageData runs first so base fields are reset too. Every field here then starts as
    ''' an empty string rather than Nothing, and the group lists are replaced with new empty ones,
    ''' dropping any earlier entries.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        QuoteID = ""
        RiskProtectionReset = ""
        SelfMatchPreventionID = ""
        SelfMatchPreventionInstruction = ""
        OriginatorUserID = ""
        DirectElectronicAccess = ""
        TradingCapacity = ""
        LiquidityProvision = ""
        CommodityDerivIndicator = ""
        InvestmentDecision = ""
        ExecutionDecision = ""
        ClientIDCode = ""
        MiFIDID = ""

        LastCapacity = ""
        AccountCode = ""
        LPRole = ""
        OrderOrigination = ""
        RFEAnswer = ""
        ClearingInstruction = ""
        Text = ""
        Account = ""
        TechnicalOrdType = ""
        PostingAction = ""
        ManualOrderIndicator = ""

        QuoteSets = New MsgFIXRoot.GroupList(Of QuoteSet)
        OrderAttributes = New MsgFIXRoot.GroupList(Of FIXOrderAttribute)
        Parties = New MsgFIXRoot.GroupList(Of FIXParty)
        NestedParties = New MsgFIXRoot.GroupList(Of FIXParty)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim con As New StringBuilder

        ' Base header tags always come first, then the body for the version. A version other than
        ' ICE or EuronextOptiq matches no Case and yields only the base part.
        con.Append(BaseBuildMessage)

        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(con, "117", QuoteID, False)
                AddTag(con, "9050", RiskProtectionReset, True)
                AddTag(con, "9821", SelfMatchPreventionID, True)
                AddTag(con, "9822", SelfMatchPreventionInstruction, True)
                AddTag(con, "9139", OriginatorUserID, False)
                AddTag(con, "9700", DirectElectronicAccess, True)
                AddTag(con, "9701", TradingCapacity, True)
                AddTag(con, "9702", LiquidityProvision, True)
                AddTag(con, "9703", CommodityDerivIndicator, True)
                AddTag(con, "9704", InvestmentDecision, True)
                AddTag(con, "9705", ExecutionDecision, True)
                AddTag(con, "9706", ClientIDCode, True)
                AddTag(con, "9707", MiFIDID, True)
                AddTag(con, "1028", ManualOrderIndicator, True)

                ' Example: one quote set holding two entries writes 296=1, then 302, 311, 304 and
                ' 295=2, then the seven entry tags 299 through 60 twice, once per entry in list
                ' order.
                AddTag(con, "296", QuoteSets.Count, False)

                For Each quoteSet As QuoteSet In QuoteSets
                    AddTag(con, "302", quoteSet.QuoteSetID, False)
                    AddTag(con, "311", quoteSet.UnderlyingSymbol, False)
                    AddTag(con, "304", quoteSet.TotQuoteEntries, False)
                    AddTag(con, "295", quoteSet.QuoteEntries.Count, False)

                    For Each q As QuoteEntry In quoteSet.QuoteEntries
                        AddTag(con, "299", q.QuoteEntryID, False)
                        AddTag(con, "55", q.Symbol, False)
                        AddTag(con, "132", q.BidPx, False)
                        AddTag(con, "133", q.OfferPx, False)
                        AddTag(con, "134", q.BidSize, False)
                        AddTag(con, "135", q.OfferSize, False)
                        AddTag(con, "60", q.TransactTime, False)
                    Next
                Next

            ' In the Euronext layout the order attribute and nested party groups, count tag
            ' included, are written only when non-empty. The party count 453 and the quote set
            ' count 296 are always written, even as 0.
            Case FIXUtil.FixMessageVersion.EuronextOptiq
                AddTag(con, "117", QuoteID, False)
                AddTag(con, "29", LastCapacity, False)
                AddTag(con, "6399", AccountCode, False)
                AddTag(con, "20021", LPRole, False)
                AddTag(con, "1724", OrderOrigination, True)
                If OrderAttributes.Count > 0 Then
                    AddTag(con, "2593", OrderAttributes.Count, False)
                    For Each attr As FIXOrderAttribute In OrderAttributes
                        AddTag(con, "2594", attr.OrderAttributeType, False)
                        AddTag(con, "2595", attr.OrderAttributeValue, False)
                    Next
                End If
                AddTag(con, "20022", RFEAnswer, False)
                AddTag(con, "577", ClearingInstruction, True)
                AddTag(con, "58", Text, True)
                AddTag(con, "453", Parties.Count, False)
                For Each p As FIXParty In Parties
                    AddTag(con, "448", p.PartyID, False)
                    AddTag(con, "447", p.PartyIDSource, False)
                    AddTag(con, "452", p.PartyRole, False)
                    AddTag(con, "2376", p.PartyRoleQualifier, False)
                Next
                If NestedParties.Count > 0 Then
                    AddTag(con, "539", NestedParties.Count, False)
                    For Each p As FIXParty In NestedParties
                        AddTag(con, "524", p.PartyID, False)
                        AddTag(con, "525", p.PartyIDSource, False)
                        AddTag(con, "538", p.PartyRole, False)
                        AddTag(con, "2384", p.PartyRoleQualifier, False)
                    Next
                End If
                AddTag(con, "1", Account, True)
                AddTag(con, "9941", TechnicalOrdType, True)
                AddTag(con, "7443", PostingAction, True)

                AddTag(con, "296", QuoteSets.Count, False)

                For Each quoteSet As QuoteSet In QuoteSets
                    AddTag(con, "302", quoteSet.QuoteSetID, False)
                    AddTag(con, "304", quoteSet.TotQuoteEntries, False)
                    AddTag(con, "295", quoteSet.QuoteEntries.Count, False)

                    ' Entry tags in this branch go size before price (134, 132, 135, 133), unlike
                    ' the ICE branch, so reordering these lines changes the bytes produced.
                    For Each q As QuoteEntry In quoteSet.QuoteEntries
                        AddTag(con, "299", q.QuoteEntryID, False)
                        AddTag(con, "48", q.SecurityID, False)
                        AddTag(con, "22", q.SecurityIDSource, False)
                        AddTag(con, "20020", q.EMM, False)
                        AddTag(con, "134", q.BidSize, False)
                        AddTag(con, "132", q.BidPx, False)
                        AddTag(con, "135", q.OfferSize, False)
                        AddTag(con, "133", q.OfferPx, False)
                    Next
                Next
        End Select

        ' ASCII encoding turns any character above code 127 into a question mark, so field values
        ' need to be plain ASCII to survive.
        Return Encoding.ASCII.GetBytes(con.ToString)
    End Function

    ''' <summary>
    ''' The base class sees each tag first and keeps any tag it handles. Tags from both layouts are
    ''' accepted whatever MessageVersion is, and a tag number both use, such as 117 or 134, fills
    ''' the same field. Returns False only for tags no case claims, so the caller can treat them as
    ''' unknown.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) Then Return True

        Select Case piTag
            Case 117
                QuoteID = psValue
            Case 302
                ' Group tags reach their element through GetActive, which is given the tag number.
                ' Entry tags go through the active quote set and then its active entry, so an
                ' entry is attached to whichever set is active when its tags arrive.
                QuoteSets.GetActive(piTag).QuoteSetID = psValue
            Case 311
                QuoteSets.GetActive(piTag).UnderlyingSymbol = psValue
            Case 304
                QuoteSets.GetActive(piTag).TotQuoteEntries = psValue
            Case 295
                ' Tag 295 stores nothing; the call only reaches the active quote set.
                ' BuildMessageBytes recomputes this count from QuoteEntries.Count.
                QuoteSets.GetActive(piTag)
            Case 299
                QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).QuoteEntryID = psValue
            Case 55
                QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).Symbol = psValue
            Case 48
                QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).SecurityID = psValue
            Case 22
                QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).SecurityIDSource = psValue
            Case 132
                QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).BidPx = psValue
            Case 133
                QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).OfferPx = psValue
            Case 134
                QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).BidSize = psValue
            Case 135
                QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).OfferSize = psValue
            Case 60
                QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).TransactTime = psValue
            Case 20020
                QuoteSets.GetActive(piTag).QuoteEntries.GetActive(piTag).EMM = psValue


            Case 9050
                RiskProtectionReset = psValue
            Case 9139
                OriginatorUserID = psValue
            Case 9700
                DirectElectronicAccess = psValue
            Case 9701
                TradingCapacity = psValue
            Case 9702
                LiquidityProvision = psValue
            Case 9703
                CommodityDerivIndicator = psValue
            Case 9704
                InvestmentDecision = psValue
            Case 9705
                ExecutionDecision = psValue
            Case 9706
                ClientIDCode = psValue
            Case 9707
                MiFIDID = psValue
            Case 9821
                SelfMatchPreventionID = psValue
            Case 9822
                SelfMatchPreventionInstruction = psValue


            Case 29
                LastCapacity = psValue
            Case 6399
                AccountCode = psValue
            Case 20021
                LPRole = psValue
            Case 1724
                OrderOrigination = psValue
            Case 20022
                RFEAnswer = psValue
            Case 577
                ClearingInstruction = psValue
            Case 58
                Text = psValue
            Case 1
                Account = psValue
            Case 9941
                TechnicalOrdType = psValue
            Case 7443
                PostingAction = psValue
            Case 2594
                ' Attribute type and value are written to the same active element, so a pair
                ' arriving back to back ends up on one FIXOrderAttribute.
                OrderAttributes.GetActive(piTag).OrderAttributeType = psValue
            Case 2595
                OrderAttributes.GetActive(piTag).OrderAttributeValue = psValue

            Case 448
                ' Parties and NestedParties use different tag numbers for the same four FIXParty
                ' fields, which is what keeps the two lists apart while parsing.
                Parties.GetActive(piTag).PartyID = psValue
            Case 447
                Parties.GetActive(piTag).PartyIDSource = psValue
            Case 452
                Parties.GetActive(piTag).PartyRole = psValue
            Case 2376
                Parties.GetActive(piTag).PartyRoleQualifier = psValue
            Case 524
                NestedParties.GetActive(piTag).PartyID = psValue
            Case 525
                NestedParties.GetActive(piTag).PartyIDSource = psValue
            Case 538
                NestedParties.GetActive(piTag).PartyRole = psValue
            Case 2384
                NestedParties.GetActive(piTag).PartyRoleQualifier = psValue
            Case 1028
                ManualOrderIndicator = psValue
            ' Group count tags are accepted and discarded, since every count BuildMessageBytes
            ' writes comes from a list size, not from a stored value.
            Case 296

            Case 453

            Case 539

            Case 2593

            Case Else
                Return False
        End Select

        Return True
    End Function


    ''' <summary>
    ''' Renders the message as one XML element named after MessageType, with base attributes from
    ''' SaveBaseAttributes followed by the ICE-layout header fields as attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        ' Create XML document
        Dim xml As New XmlDocument
        Dim messageNode As XmlNode = xml.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        xml.AppendChild(messageNode)
        SaveBaseAttributes(messageNode)

        'Specific message attributes
        XMLUtil.SaveAttribute(messageNode, "QuoteID", QuoteID, False)
        XMLUtil.SaveAttribute(messageNode, "RiskProtectionReset", RiskProtectionReset, False)
        XMLUtil.SaveAttribute(messageNode, "SelfMatchPreventionID", SelfMatchPreventionID, False)
        XMLUtil.SaveAttribute(messageNode, "SelfMatchPreventionInstruction", SelfMatchPreventionInstruction, False)
        XMLUtil.SaveAttribute(messageNode, "OriginatorUserID", OriginatorUserID, False)
        XMLUtil.SaveAttribute(messageNode, "DirectElectronicAccess", DirectElectronicAccess, False)
        XMLUtil.SaveAttribute(messageNode, "TradingCapacity", TradingCapacity, False)
        XMLUtil.SaveAttribute(messageNode, "LiquidityProvision", LiquidityProvision, False)
        XMLUtil.SaveAttribute(messageNode, "CommodityDerivIndicator", CommodityDerivIndicator, False)
        XMLUtil.SaveAttribute(messageNode, "InvestmentDecision", InvestmentDecision, False)
        XMLUtil.SaveAttribute(messageNode, "ExecutionDecision", ExecutionDecision, False)
        XMLUtil.SaveAttribute(messageNode, "ClientIDCode", ClientIDCode, False)
        XMLUtil.SaveAttribute(messageNode, "MiFIDID", MiFIDID, False)
        XMLUtil.SaveAttribute(messageNode, "ManualOrderIndicator", ManualOrderIndicator, False)

        ' Each quote set becomes a child element named Alloc, holding one QuoteEntry child per
        ' entry with the entry fields the ICE layout uses.
        For Each bill As QuoteSet In QuoteSets
            Dim billNode As XmlNode = xml.CreateNode(XmlNodeType.Element, "Alloc", "")
            messageNode.AppendChild(billNode)
            XMLUtil.SaveAttribute(billNode, "QuoteSetID", bill.QuoteSetID)
            XMLUtil.SaveAttribute(billNode, "UnderlyingSymbol", bill.UnderlyingSymbol)
            XMLUtil.SaveAttribute(billNode, "TotQuoteEntries", bill.TotQuoteEntries)

            For Each q As QuoteEntry In bill.QuoteEntries
                Dim costNode As XmlNode = xml.CreateNode(XmlNodeType.Element, "QuoteEntry", "")
                billNode.AppendChild(costNode)
                XMLUtil.SaveAttribute(costNode, "QuoteEntryID", q.QuoteEntryID)
                XMLUtil.SaveAttribute(costNode, "Symbol", q.Symbol)
                XMLUtil.SaveAttribute(costNode, "BidPx", q.BidPx)
                XMLUtil.SaveAttribute(costNode, "OfferPx", q.OfferPx)
                XMLUtil.SaveAttribute(costNode, "BidSize", q.BidSize)
                XMLUtil.SaveAttribute(costNode, "OfferSize", q.OfferSize)
                XMLUtil.SaveAttribute(costNode, "TransactTime", q.TransactTime)
            Next

        Next

        ' Only the root element's markup is returned, not the document wrapper around it.
        Return messageNode.OuterXml
    End Function
End Class
