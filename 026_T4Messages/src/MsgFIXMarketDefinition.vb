' Holds one market segment definition as public string fields plus repeating groups, and converts
' it to tag=value text and to XML, and reads it back from tags. InitMessageData gives every string
' an empty value and every group a new empty list, and the other three methods rely on that.
' BuildMessageBytes writes the base part, then a tag sequence chosen by MessageVersion, and
' encodes the result as ASCII. ParseTag works the other way one tag at a time: the base class gets
' each tag first, and the old and new tag numbers of a field map to the same member.
' BuildMessageXML writes every field and group whatever the version.
Imports System.Text
Imports System.Xml

''' <remarks>
''' hierarchy: Market->Market Segment->Product Complex
''' LONG: T4 M5, FAST: T3 M4
''' </remarks>
Public Class MsgFIXMarketDefinition
    Inherits MsgFIXBase

    ''' <summary>
    ''' Segment identity and status fields. Every member of the class holds its value as a raw
    ''' string and is never converted to a number or date, so an empty string stands for "not set".
    ''' Which fields reach the tag output depends on the MessageVersion branch in BuildMessageBytes.
    ''' ParseTag accepts each of them from any version, because only one of its cases looks at the
    ''' version.
    ''' </summary>
    Public MarketID As String
    Public MarketSegmentID As String
    ''' <summary>
    ''' Only the EurexRDI/EurexRDI25 branch writes this field, as tag 75. Every later branch writes
    ''' EffectiveBusinessDate (2400) and NextEffectiveBusinessDate (28871) in this position and
    ''' never writes TradeDate.
    ''' </summary>
    Public TradeDate As String
    Public MarketSegment As String
    Public MarketSegmentDesc As String
    Public MarketSegmentSymbol As String
    Public ParentMktSegmID As String
    Public Currency As String
    ''' <summary>
    ''' Two tag numbers feed this field. The EurexRDI/EurexRDI25 branch uses 28599 and every later
    ''' branch uses 2542, and ParseTag maps both here. A message read from the old layout and
    ''' rebuilt under a later version therefore comes out under 2542 with the same value.
    ''' </summary>
    Public MarketSegmentStatus As String
    ''' <summary>
    ''' Branches up to EurexRDI71 write this as tag 9543. From EurexRDI80 on, tag 39543 carries
    ''' USApproval in the same position and this field is no longer written. ParseTag still accepts
    ''' 9543 from any input.
    ''' </summary>
    Public USFirmFlag As String

    ''' <summary>
    ''' Fields for the underlying instrument. UnderlyingSecurity, UnderlyingID and UnderlyingLastPx
    ''' are written only by the EurexRDI/EurexRDI25 branch. The exchange, symbol, security ID, ID
    ''' source and previous close are written by every branch. Each underlying field passes True as
    ''' the extra AddTag argument in every branch that writes it.
    ''' </summary>
    Public UnderlyingSecurity As String
    Public UnderlyingID As String
    Public UnderlyingLastPx As String
    ''' <summary>
    ''' Written as tag 28700 only in the EurexRDI/EurexRDI25 branch, where it sits between the
    ''' underlying fields and QuoteSideIndicator.
    ''' </summary>
    Public RefMarketSegmentID As String
    ''' <summary>
    ''' Written as tag 28814 in the EurexRDI/EurexRDI25 branch and as 2559 in every later one;
    ''' ParseTag accepts both. From EurexRDI40 on it no longer sits with the top-level fields. It
    ''' moves to just after the price range group.
    ''' </summary>
    Public QuoteSideIndicator As String
    ''' <summary>
    ''' Same two-number pattern as QuoteSideIndicator: tag 28833 in the first layout and 2557 later.
    ''' In the later layouts it comes right before the quote size rule group.
    ''' </summary>
    Public FastMarketPercentage As String
    ''' <summary>
    ''' Tag 28898, first written by the EurexRDI61/EurexRDI70 branch. It always sits directly after
    ''' QuoteSideIndicator.
    ''' </summary>
    Public QuoteSideModelType As String
    ''' <summary>
    ''' Tag 561, written from the EurexRDI90/EurexRDI91 branch on as the last of the underlying
    ''' fields.
    ''' </summary>
    Public RoundLot As String
    Public UnderlyingSecurityExchange As String
    Public UnderlyingSymbol As String
    ''' <summary>
    ''' Tag 31300, written from the EurexRDI90/EurexRDI91 branch on, between UnderlyingSymbol and
    ''' UnderlyingSecurityID.
    ''' </summary>
    Public UnderlyingMarketSegmentID As String
    ''' <summary>
    ''' Written as 30309 before the EurexRDI90 branch and as the standard tag 309 from it on.
    ''' ParseTag maps both numbers here. UnderlyingSecurityIDSource follows the same switch, from
    ''' 30305 to 305.
    ''' </summary>
    Public UnderlyingSecurityID As String
    Public UnderlyingSecurityIDSource As String
    Public UnderlyingPrevClosePx As String

    ''' <summary>
    ''' Repeating groups. Each one is written as its count tag followed by the fields of each entry,
    ''' and only when it holds at least one entry. An empty list produces no tags at all, not a zero
    ''' count. ParseTag fills entries through each list's GetActive, and BuildMessageXML hands every
    ''' entry its own AddMessageXML.
    ''' </summary>
    Public TickRules As GroupList(Of FIXTickRule)
    Public MatchRules As GroupList(Of FIXMatchRule)
    ''' <summary>
    ''' In the first layout the count tag is 28829; later layouts use 2558. Each entry writes 647
    ''' and 648 in every layout. The fast market indicator moves from 28828 to 2447.
    ''' </summary>
    Public QuoteSizeRules As GroupList(Of FIXQuoteSizeRule)
    ''' <summary>
    ''' The count tag moves from 28830 to 2560 and the product complex from 28831 to 2561. The
    ''' indicator stays 1242 throughout.
    ''' </summary>
    Public FlexRules As GroupList(Of FIXFlexRule)
    ''' <summary>
    ''' Count tag 1141 in every layout. Each feed writes nine fields, and only some of the tag
    ''' numbers change between the first layout and the later ones.
    ''' </summary>
    Public Feeds As GroupList(Of FIXFeed)
    ''' <summary>
    ''' The count tag is 28805 in the first layout and 2550 later. All six fields of a rule also
    ''' move from the 288xx numbers to 2551–2556.
    ''' </summary>
    Public PriceRangeRules As GroupList(Of FIXPriceRangeRule)
    ''' <summary>
    ''' No branch before EurexRDI40 writes this group. From EurexRDI40 on it appears after the flex
    ''' rules, under count tag 2548, with fields 1803, 28874 and 28875.
    ''' </summary>
    Public AuctionTypeRules As GroupList(Of FIXAuctionTypeRule)

    'Eurex specific
    Public MarketSegmentPoolType As String
    ''' <summary>
    ''' Count tag 1656 and fields 1535, 1547, 1548 are the same in every branch. In every layout
    ''' this is the first group written.
    ''' </summary>
    Public InstrumentScopes As GroupList(Of FIXInstrumentScope)
    ''' <summary>
    ''' The count tag moves from 28844 to 2545, and the two fields from 28845/28846 to 2546/2547.
    ''' From EurexRDI110 on each entry also writes AllowOneProductStrip as 28901.
    ''' </summary>
    Public RelatedMarketSegments As GroupList(Of FIXRelatedMarketSegment)
    ''' <summary>
    ''' Tag 2400, with NextEffectiveBusinessDate as 28871. Both are written from EurexRDI40 on,
    ''' right after MarketSegmentID.
    ''' </summary>
    Public EffectiveBusinessDate As String
    Public NextEffectiveBusinessDate As String
    ''' <summary>
    ''' Tags 2543 and 2544 (with MarketSegmentSubType), written from EurexRDI40 on after
    ''' ParentMktSegmID and the US flag.
    ''' </summary>
    Public MarketSegmentType As String
    Public MarketSegmentSubType As String
    ''' <summary>
    ''' Tag 28878. Only the EurexRDI40 branch writes it, between the auction type group and the
    ''' match rules. ParseTag still accepts it from any version.
    ''' </summary>
    Public SettlBusinessDays As String
    ''' <summary>
    ''' Tag 25144, written from the EurexRDI61/EurexRDI70 branch on, directly after
    ''' MarketSegmentSubType.
    ''' </summary>
    Public DecaySplit As String

    ''' <summary>
    ''' Tag 31629, written from EurexRDI80 on, directly after PartitionID. In the EurexRDI120 layout
    ''' and later, CapacityGroupID comes between them.
    ''' </summary>
    Public NegotiationDuration As String
    ''' <summary>
    ''' Tag 39543 takes the position of the former 9543 USFirmFlag from EurexRDI80 on.
    ''' </summary>
    Public USApproval As String
    ''' <summary>
    ''' MaxOffsetRFQExpireTime (30126) and OffsetSTPEffectiveTime (30168) are written from
    ''' EurexRDI80 on, after DecaySplit.
    ''' </summary>
    Public MaxOffsetRFQExpireTime As String
    Public OffsetSTPEffectiveTime As String
    'Eurex specific
    Public CheckMarketOrder As String
    ''' <summary>
    ''' TslMarketGroupID (28798) and TslMarketGroup (28799) are written from EurexRDI100 on and pass
    ''' True to AddTag.
    ''' </summary>
    Public TslMarketGroupID As String
    Public TslMarketGroup As String
    ''' <summary>
    ''' Tag 28800, written from EurexRDI100 on, between the auction type group and the match rules.
    ''' That is the position tag 28878 held in the EurexRDI40 layout.
    ''' </summary>
    Public DisableOnBookTrading As String
    ''' <summary>
    ''' These power-market fields run through PowerUnitOfMeasure as tags 28903, 283, 6958, 28902 and
    ''' 30996. They are written from EurexRDI110 on, each with True, before the underlying fields.
    ''' </summary>
    Public IndependentSystemOperator As String
    Public LocationID As String
    Public ProductType As String
    Public PowerProductClass As String
    Public PowerUnitOfMeasure As String
    ''' <summary>
    ''' deprecated
    ''' </summary>
    Public HHIIntervals As GroupList(Of FIXHHIInterval)
    ''' <summary>
    ''' Read from tag 31626 and shown in the XML under the attribute name CrossMatchInstruction,
    ''' which differs from the field name.
    ''' </summary>
    Public CrossMatchInstructionDefault As String
    ''' <summary>
    ''' Read from tag 28916 and shown in the XML as MaxDiffExpMonths.
    ''' </summary>
    Public MaxDiffExpMonths As String

    ''' <summary>
    ''' Passes only the message type and its Depth category to the base constructor. No field of
    ''' this class is set here.
    ''' </summary>
    Sub New()
        MyBase.New(MessageType.FIXMarketDefinition, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Hands the message version and the raw byte payload to the base constructor unchanged.
    ''' BuildMessageBytes and ParseTag read MessageVersion for their version-dependent choices, so
    ''' the version matters as much as the bytes.
    ''' </summary>
    Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(MessageType.FIXMarketDefinition, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Gives every string field an empty value and every repeating group a new, empty list.
    ''' BuildMessageBytes calls Count on each list, ParseTag calls GetActive on them, and
    ''' BuildMessageXML enumerates them. Any list left as Nothing would throw a
    ''' NullReferenceException in all three.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' The inherited state is reset before the members declared here, so base and derived parts
        ' start together.
        BaseInitMessageData()

        ' Empty strings rather than Nothing let every field go straight to AddTag and
        ' XMLUtil.SaveAttribute without a null check.
        MarketID = ""
        MarketSegmentID = ""
        TradeDate = ""
        MarketSegment = ""
        MarketSegmentDesc = ""
        MarketSegmentSymbol = ""
        ParentMktSegmID = ""
        Currency = ""
        MarketSegmentStatus = ""
        USFirmFlag = ""
        UnderlyingSecurity = ""
        UnderlyingID = ""
        UnderlyingLastPx = ""
        RefMarketSegmentID = ""
        QuoteSideIndicator = ""
        FastMarketPercentage = ""
        QuoteSideModelType = ""
        RoundLot = ""
        UnderlyingSecurityExchange = ""
        UnderlyingMarketSegmentID = ""
        UnderlyingSymbol = ""
        UnderlyingSecurityID = ""
        UnderlyingSecurityIDSource = ""
        UnderlyingPrevClosePx = ""

        ' New lists replace any earlier ones outright, so entries from a previous fill never carry
        ' into the next message.
        TickRules = New GroupList(Of FIXTickRule)
        MatchRules = New GroupList(Of FIXMatchRule)
        QuoteSizeRules = New GroupList(Of FIXQuoteSizeRule)
        FlexRules = New GroupList(Of FIXFlexRule)
        Feeds = New GroupList(Of FIXFeed)
        PriceRangeRules = New GroupList(Of FIXPriceRangeRule)
        AuctionTypeRules = New GroupList(Of FIXAuctionTypeRule)

        MarketSegmentPoolType = ""
        ' The two Eurex-specific groups get the same treatment as the groups above. Their Count
        ' checks in every branch of BuildMessageBytes need them to exist.
        InstrumentScopes = New GroupList(Of FIXInstrumentScope)
        RelatedMarketSegments = New GroupList(Of FIXRelatedMarketSegment)
        EffectiveBusinessDate = ""
        NextEffectiveBusinessDate = ""
        MarketSegmentType = ""
        MarketSegmentSubType = ""
        SettlBusinessDays = ""
        DecaySplit = ""

        NegotiationDuration = ""
        USApproval = ""
        MaxOffsetRFQExpireTime = ""
        OffsetSTPEffectiveTime = ""

        RoundLot = ""
        CheckMarketOrder = ""
        TslMarketGroupID = ""
        TslMarketGroup = ""
        DisableOnBookTrading = ""
        IndependentSystemOperator = ""
        LocationID = ""
        ProductType = ""
        PowerProductClass = ""
        PowerUnitOfMeasure = ""
        ' HHIIntervals is only written by the EurexRDI110 branch and later, but it is created here
        ' for every message. BuildMessageXML enumerates it whatever the version.
        HHIIntervals = New GroupList(Of FIXHHIInterval)
        CrossMatchInstructionDefault = ""
        MaxDiffExpMonths = ""
    End Sub

    ''' <summary>
    ''' Builds the tag=value text for this message. The base part comes first. MessageVersion then
    ''' picks one fixed sequence of scalar tags and groups. Each group is written as count tag, then
    ''' per entry its fields in a set order. The text is returned as ASCII bytes. The order of
    ''' AddTag calls inside a branch is exactly the order of the output.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sString As New StringBuilder

        ' The base part is appended before any field of this class, so the message-specific tags
        ' always follow it.
        sString.Append(BaseBuildMessage())

        ' Each case lists the versions that share one tag layout. A MessageVersion matching none
        ' of the cases appends nothing here, and the result holds only the base part.
        Select Case MessageVersion
            ' The oldest layout. It is the only one with TradeDate, UnderlyingSecurity,
            ' UnderlyingID, UnderlyingLastPx, RefMarketSegmentID and MarketSegmentPoolType. Its
            ' groups use the 288xx tag numbers and come in this order: instrument scopes, related
            ' segments, tick, match, quote size, flex, feeds, price range. This layout writes no
            ' auction type group.
            Case FIXUtil.FixMessageVersion.EurexRDI, FIXUtil.FixMessageVersion.EurexRDI25
                AddTag(sString, "1301", MarketID)
                AddTag(sString, "1300", MarketSegmentID)
                AddTag(sString, "75", TradeDate)
                AddTag(sString, "7703", MarketSegment)
                AddTag(sString, "1396", MarketSegmentDesc)
                AddTag(sString, "7177", MarketSegmentSymbol)
                AddTag(sString, "1325", ParentMktSegmID)
                AddTag(sString, "15", Currency)
                AddTag(sString, "28599", MarketSegmentStatus)
                AddTag(sString, "9543", USFirmFlag)
                ' From here on, the calls pass True as the extra AddTag argument, while the
                ' identity fields above pass none. A field keeps the same choice in every branch;
                ' UnderlyingPrevClosePx, for example, always passes True. Keep that when copying a
                ' field into another branch.
                AddTag(sString, "6426", UnderlyingSecurity, True)
                AddTag(sString, "5336", UnderlyingID, True)
                AddTag(sString, "9939", UnderlyingLastPx, True)
                AddTag(sString, "30308", UnderlyingSecurityExchange, True)
                AddTag(sString, "30311", UnderlyingSymbol, True)
                AddTag(sString, "30309", UnderlyingSecurityID, True)
                AddTag(sString, "30305", UnderlyingSecurityIDSource, True)
                AddTag(sString, "28843", UnderlyingPrevClosePx, True)

                AddTag(sString, "28700", RefMarketSegmentID, True)
                AddTag(sString, "28814", QuoteSideIndicator)
                AddTag(sString, "28833", FastMarketPercentage, True)
                AddTag(sString, "28847", MarketSegmentPoolType, True)

                ' The guard keeps an empty list out of the output entirely. With two scopes this
                ' writes 1656=2, then 1535, 1547 and 1548 for the first scope, then the same three
                ' for the second.
                If InstrumentScopes.Count > 0 Then
                    AddTag(sString, "1656", InstrumentScopes.Count)

                    For Each instrScope As FIXInstrumentScope In InstrumentScopes
                        AddTag(sString, "1535", instrScope.InstrumentScopeOperator)
                        AddTag(sString, "1547", instrScope.InstrumentScopeSecurityType)
                        AddTag(sString, "1548", instrScope.InstrumentScopeSecuritySubType)
                    Next
                End If

                ' This layout numbers the related segment tags 28844, 28845 and 28846. ParseTag
                ' accepts these alongside the 2545–2547 set used later.
                If RelatedMarketSegments.Count > 0 Then
                    AddTag(sString, "28844", RelatedMarketSegments.Count)

                    For Each relMktSegment As FIXRelatedMarketSegment In RelatedMarketSegments
                        AddTag(sString, "28845", relMktSegment.RelatedMarketSegmentID)
                        AddTag(sString, "28846", relMktSegment.MarketSegmentRelationship)
                    Next
                End If

                ' In this layout a tick rule has no TickRuleID, and its product complex goes out
                ' as 28823 before the price range bounds. Two rules produce 1205=2 followed by two
                ' runs of 28823, 1206, 1207, 1208.
                If TickRules.Count > 0 Then
                    AddTag(sString, "1205", TickRules.Count)

                    For Each tickRule As FIXTickRule In TickRules
                        AddTag(sString, "28823", tickRule.TickRuleProductComplex)
                        AddTag(sString, "1206", tickRule.StartTickPriceRange)
                        AddTag(sString, "1207", tickRule.EndTickPriceRange)
                        AddTag(sString, "1208", tickRule.TickIncrement)
                    Next
                End If

                ' MatchType is the only field in the group that passes True. The product complex
                ' uses 28824 here and 2569 in later layouts.
                If MatchRules.Count > 0 Then
                    AddTag(sString, "1235", MatchRules.Count)

                    For Each matchRule As FIXMatchRule In MatchRules
                        AddTag(sString, "28824", matchRule.MatchRuleProductComplex)
                        AddTag(sString, "1142", matchRule.MatchAlgorithm)
                        AddTag(sString, "574", matchRule.MatchType, True)
                    Next
                End If

                ' All three quote size fields pass True. In this layout the fast market indicator
                ' is 28828.
                If QuoteSizeRules.Count > 0 Then
                    AddTag(sString, "28829", QuoteSizeRules.Count)

                    For Each quoteSizeRule As FIXQuoteSizeRule In QuoteSizeRules
                        AddTag(sString, "647", quoteSizeRule.MinBidSize, True)
                        AddTag(sString, "648", quoteSizeRule.MinOfferSize, True)
                        AddTag(sString, "28828", quoteSizeRule.FastMarketIndicator, True)
                    Next
                End If

                If FlexRules.Count > 0 Then
                    AddTag(sString, "28830", FlexRules.Count)

                    For Each flexRule As FIXFlexRule In FlexRules
                        AddTag(sString, "28831", flexRule.FlexProductEligibilityComplex)
                        AddTag(sString, "1242", flexRule.FlexProductEligibilityIndicator)
                    Next
                End If

                ' One feed writes 1141=1 and then nine tags. Market depth (264) and the 28591 and
                ' 28593 sub IDs keep their numbers in every layout. The depth interval, recovery
                ' interval and line IDs use 28850, 28851, 28590 and 28592 here, and 2563, 2565,
                ' 2567 and 2568 later.
                If Feeds.Count > 0 Then
                    AddTag(sString, "1141", Feeds.Count)

                    For Each marketDataFeed As FIXFeed In Feeds
                        AddTag(sString, "1022", marketDataFeed.MDFeedType)
                        AddTag(sString, "1021", marketDataFeed.MDBookType)
                        AddTag(sString, "264", marketDataFeed.MarketDepth, True)
                        AddTag(sString, "28850", marketDataFeed.MarketDepthTimeInterval, True)
                        AddTag(sString, "28851", marketDataFeed.MDRecoveryTimeInterval, True)
                        AddTag(sString, "28590", marketDataFeed.MDPrimaryFeedLineID)
                        AddTag(sString, "28591", marketDataFeed.MDPrimaryFeedLineSubID)
                        AddTag(sString, "28592", marketDataFeed.MDSecondaryFeedLineID, True)
                        AddTag(sString, "28593", marketDataFeed.MDSecondaryFeedLineSubID, True)
                    Next
                End If

                ' Price range rules come last in this layout; every later layout writes them right
                ' after the tick rules. Value and percentage pass True, while the ID, complex and
                ' range bounds do not.
                If PriceRangeRules.Count > 0 Then
                    AddTag(sString, "28805", PriceRangeRules.Count)

                    For Each priceRangeRule As FIXPriceRangeRule In PriceRangeRules
                        AddTag(sString, "28806", priceRangeRule.PriceRangeRuleID)
                        AddTag(sString, "28810", priceRangeRule.PriceRangeProductComplex)
                        AddTag(sString, "28812", priceRangeRule.StartPriceRange)
                        AddTag(sString, "28813", priceRangeRule.EndPriceRange)
                        AddTag(sString, "28808", priceRangeRule.PriceRangeValue, True)
                        AddTag(sString, "28809", priceRangeRule.PriceRangePercentage, True)
                    Next
                End If

            ' The first layout with the 25xx group tags. It adds EffectiveBusinessDate,
            ' NextEffectiveBusinessDate, PartitionID, segment type and subtype, the auction type
            ' group and SettlBusinessDays. It drops the six fields that only the oldest layout
            ' writes. The group order changes: price range follows tick rules, and match rules and
            ' feeds come last.
            Case FIXUtil.FixMessageVersion.EurexRDI40
                AddTag(sString, "1301", MarketID)
                AddTag(sString, "1300", MarketSegmentID)
                AddTag(sString, "2400", EffectiveBusinessDate)
                AddTag(sString, "28871", NextEffectiveBusinessDate)
                AddTag(sString, "7703", MarketSegment)
                AddTag(sString, "15", Currency)
                AddTag(sString, "2542", MarketSegmentStatus)
                ' PartitionID is not declared in this class, and ParseTag here has no case for tag
                ' 5948. Reading it back is left to MyBase.ParseTag, or it falls to Case Else.
                AddTag(sString, "5948", PartitionID)
                AddTag(sString, "1396", MarketSegmentDesc)
                AddTag(sString, "7177", MarketSegmentSymbol)
                AddTag(sString, "1325", ParentMktSegmID)
                AddTag(sString, "9543", USFirmFlag)
                AddTag(sString, "2543", MarketSegmentType)
                AddTag(sString, "2544", MarketSegmentSubType)

                AddTag(sString, "30308", UnderlyingSecurityExchange, True)
                AddTag(sString, "30311", UnderlyingSymbol, True)
                AddTag(sString, "30309", UnderlyingSecurityID, True)
                AddTag(sString, "30305", UnderlyingSecurityIDSource, True)
                AddTag(sString, "28843", UnderlyingPrevClosePx, True)

                If InstrumentScopes.Count > 0 Then
                    AddTag(sString, "1656", InstrumentScopes.Count)

                    For Each instrScope As FIXInstrumentScope In InstrumentScopes
                        AddTag(sString, "1535", instrScope.InstrumentScopeOperator)
                        AddTag(sString, "1547", instrScope.InstrumentScopeSecurityType)
                        AddTag(sString, "1548", instrScope.InstrumentScopeSecuritySubType)
                    Next
                End If

                If RelatedMarketSegments.Count > 0 Then
                    ' The related segment count and fields take their 2545–2547 numbers from this
                    ' layout onward.
                    AddTag(sString, "2545", RelatedMarketSegments.Count)

                    For Each relMktSegment As FIXRelatedMarketSegment In RelatedMarketSegments
                        AddTag(sString, "2546", relMktSegment.RelatedMarketSegmentID)
                        AddTag(sString, "2547", relMktSegment.MarketSegmentRelationship)
                    Next
                End If

                ' From this layout each tick rule starts with TickRuleID (28887), and its product
                ' complex moves to tag 2571.
                If TickRules.Count > 0 Then
                    AddTag(sString, "1205", TickRules.Count)

                    For Each tickRule As FIXTickRule In TickRules
                        AddTag(sString, "28887", tickRule.TickRuleID)
                        AddTag(sString, "2571", tickRule.TickRuleProductComplex)
                        AddTag(sString, "1206", tickRule.StartTickPriceRange)
                        AddTag(sString, "1207", tickRule.EndTickPriceRange)
                        AddTag(sString, "1208", tickRule.TickIncrement)
                    Next
                End If

                ' Written here, between tick rules and QuoteSideIndicator. In the oldest layout
                ' this group came last.
                If PriceRangeRules.Count > 0 Then
                    AddTag(sString, "2550", PriceRangeRules.Count)

                    For Each priceRangeRule As FIXPriceRangeRule In PriceRangeRules
                        AddTag(sString, "2556", priceRangeRule.PriceRangeRuleID)
                        AddTag(sString, "2555", priceRangeRule.PriceRangeProductComplex)
                        AddTag(sString, "2551", priceRangeRule.StartPriceRange)
                        AddTag(sString, "2552", priceRangeRule.EndPriceRange)
                        AddTag(sString, "2553", priceRangeRule.PriceRangeValue, True)
                        AddTag(sString, "2554", priceRangeRule.PriceRangePercentage, True)
                    Next
                End If

                ' QuoteSideIndicator and FastMarketPercentage are no longer written with the
                ' top-level fields. They sit between the price range group and the quote size
                ' group.
                AddTag(sString, "2559", QuoteSideIndicator)
                AddTag(sString, "2557", FastMarketPercentage, True)

                If QuoteSizeRules.Count > 0 Then
                    AddTag(sString, "2558", QuoteSizeRules.Count)

                    For Each quoteSizeRule As FIXQuoteSizeRule In QuoteSizeRules
                        AddTag(sString, "647", quoteSizeRule.MinBidSize, True)
                        AddTag(sString, "648", quoteSizeRule.MinOfferSize, True)
                        AddTag(sString, "2447", quoteSizeRule.FastMarketIndicator, True)
                    Next
                End If

                If FlexRules.Count > 0 Then
                    AddTag(sString, "2560", FlexRules.Count)

                    For Each flexRule As FIXFlexRule In FlexRules
                        AddTag(sString, "2561", flexRule.FlexProductEligibilityComplex)
                        AddTag(sString, "1242", flexRule.FlexProductEligibilityIndicator)
                    Next
                End If

                ' The auction type group first appears in this layout. Two rules write 2548=2 and
                ' then 1803, 28874, 28875 twice.
                If AuctionTypeRules.Count > 0 Then
                    AddTag(sString, "2548", AuctionTypeRules.Count)

                    For Each auctionTypeRule As FIXAuctionTypeRule In AuctionTypeRules
                        AddTag(sString, "1803", auctionTypeRule.AuctionType)
                        AddTag(sString, "28874", auctionTypeRule.ClosedBookIndicator)
                        AddTag(sString, "28875", auctionTypeRule.MarketImbalanceIndicator)
                    Next
                End If

                ' SettlBusinessDays appears only in this branch, between the auction type rules
                ' and the match rules.
                AddTag(sString, "28878", SettlBusinessDays)

                ' Match rules now follow the auction types instead of the tick rules, and their
                ' product complex is 2569.
                If MatchRules.Count > 0 Then
                    AddTag(sString, "1235", MatchRules.Count)

                    For Each matchRule As FIXMatchRule In MatchRules
                        AddTag(sString, "2569", matchRule.MatchRuleProductComplex)
                        AddTag(sString, "1142", matchRule.MatchAlgorithm)
                        AddTag(sString, "574", matchRule.MatchType, True)
                    Next
                End If

                ' The feed group keeps its 1141 count, but the interval and line ID fields switch
                ' to 2563, 2565, 2567 and 2568.
                If Feeds.Count > 0 Then
                    AddTag(sString, "1141", Feeds.Count)

                    For Each marketDataFeed As FIXFeed In Feeds
                        AddTag(sString, "1022", marketDataFeed.MDFeedType)
                        AddTag(sString, "1021", marketDataFeed.MDBookType)
                        AddTag(sString, "264", marketDataFeed.MarketDepth, True)
                        AddTag(sString, "2563", marketDataFeed.MarketDepthTimeInterval, True)
                        AddTag(sString, "2565", marketDataFeed.MDRecoveryTimeInterval, True)
                        AddTag(sString, "2567", marketDataFeed.MDPrimaryFeedLineID)
                        AddTag(sString, "28591", marketDataFeed.MDPrimaryFeedLineSubID)
                        AddTag(sString, "2568", marketDataFeed.MDSecondaryFeedLineID, True)
                        AddTag(sString, "28593", marketDataFeed.MDSecondaryFeedLineSubID, True)
                    Next
                End If

            ' The same sequence as the EurexRDI40 branch minus SettlBusinessDays. A message that
            ' arrived with tag 28878 and is rebuilt under one of these versions therefore carries
            ' no 28878. The fields still hold the value and still show it in the XML.
            Case FIXUtil.FixMessageVersion.EurexRDI50, FIXUtil.FixMessageVersion.EurexRDI60
                AddTag(sString, "1301", MarketID)
                AddTag(sString, "1300", MarketSegmentID)
                AddTag(sString, "2400", EffectiveBusinessDate)
                AddTag(sString, "28871", NextEffectiveBusinessDate)
                AddTag(sString, "7703", MarketSegment)
                AddTag(sString, "15", Currency)
                AddTag(sString, "2542", MarketSegmentStatus)
                ' The blank line after PartitionID only separates code. The tag sequence continues
                ' straight into MarketSegmentDesc.
                AddTag(sString, "5948", PartitionID)

                AddTag(sString, "1396", MarketSegmentDesc)
                AddTag(sString, "7177", MarketSegmentSymbol)
                AddTag(sString, "1325", ParentMktSegmID)
                AddTag(sString, "9543", USFirmFlag)
                AddTag(sString, "2543", MarketSegmentType)
                AddTag(sString, "2544", MarketSegmentSubType)

                AddTag(sString, "30308", UnderlyingSecurityExchange, True)
                AddTag(sString, "30311", UnderlyingSymbol, True)
                AddTag(sString, "30309", UnderlyingSecurityID, True)
                AddTag(sString, "30305", UnderlyingSecurityIDSource, True)
                AddTag(sString, "28843", UnderlyingPrevClosePx, True)

                If InstrumentScopes.Count > 0 Then
                    AddTag(sString, "1656", InstrumentScopes.Count)

                    For Each instrScope As FIXInstrumentScope In InstrumentScopes
                        AddTag(sString, "1535", instrScope.InstrumentScopeOperator)
                        AddTag(sString, "1547", instrScope.InstrumentScopeSecurityType)
                        AddTag(sString, "1548", instrScope.InstrumentScopeSecuritySubType)
                    Next
                End If

                If RelatedMarketSegments.Count > 0 Then
                    AddTag(sString, "2545", RelatedMarketSegments.Count)

                    For Each relMktSegment As FIXRelatedMarketSegment In RelatedMarketSegments
                        AddTag(sString, "2546", relMktSegment.RelatedMarketSegmentID)
                        AddTag(sString, "2547", relMktSegment.MarketSegmentRelationship)
                    Next
                End If

                If TickRules.Count > 0 Then
                    AddTag(sString, "1205", TickRules.Count)

                    For Each tickRule As FIXTickRule In TickRules
                        AddTag(sString, "28887", tickRule.TickRuleID)
                        AddTag(sString, "2571", tickRule.TickRuleProductComplex)
                        AddTag(sString, "1206", tickRule.StartTickPriceRange)
                        AddTag(sString, "1207", tickRule.EndTickPriceRange)
                        AddTag(sString, "1208", tickRule.TickIncrement)
                    Next
                End If

                If PriceRangeRules.Count > 0 Then
                    AddTag(sString, "2550", PriceRangeRules.Count)

                    For Each priceRangeRule As FIXPriceRangeRule In PriceRangeRules
                        AddTag(sString, "2556", priceRangeRule.PriceRangeRuleID)
                        AddTag(sString, "2555", priceRangeRule.PriceRangeProductComplex)
                        AddTag(sString, "2551", priceRangeRule.StartPriceRange)
                        AddTag(sString, "2552", priceRangeRule.EndPriceRange)
                        AddTag(sString, "2553", priceRangeRule.PriceRangeValue, True)
                        AddTag(sString, "2554", priceRangeRule.PriceRangePercentage, True)
                    Next
                End If

                ' As in EurexRDI40, the quote side fields follow the price range group. These
                ' versions add nothing between them.
                AddTag(sString, "2559", QuoteSideIndicator)
                AddTag(sString, "2557", FastMarketPercentage, True)

                If QuoteSizeRules.Count > 0 Then
                    AddTag(sString, "2558", QuoteSizeRules.Count)

                    For Each quoteSizeRule As FIXQuoteSizeRule In QuoteSizeRules
                        AddTag(sString, "647", quoteSizeRule.MinBidSize, True)
                        AddTag(sString, "648", quoteSizeRule.MinOfferSize, True)
                        AddTag(sString, "2447", quoteSizeRule.FastMarketIndicator, True)
                    Next
                End If

                If FlexRules.Count > 0 Then
                    AddTag(sString, "2560", FlexRules.Count)

                    For Each flexRule As FIXFlexRule In FlexRules
                        AddTag(sString, "2561", flexRule.FlexProductEligibilityComplex)
                        AddTag(sString, "1242", flexRule.FlexProductEligibilityIndicator)
                    Next
                End If

                ' In these versions the auction type group is followed directly by the match
                ' rules, since SettlBusinessDays is not written.
                If AuctionTypeRules.Count > 0 Then
                    AddTag(sString, "2548", AuctionTypeRules.Count)

                    For Each auctionTypeRule As FIXAuctionTypeRule In AuctionTypeRules
                        AddTag(sString, "1803", auctionTypeRule.AuctionType)
                        AddTag(sString, "28874", auctionTypeRule.ClosedBookIndicator)
                        AddTag(sString, "28875", auctionTypeRule.MarketImbalanceIndicator)
                    Next
                End If

                If MatchRules.Count > 0 Then
                    AddTag(sString, "1235", MatchRules.Count)

                    For Each matchRule As FIXMatchRule In MatchRules
                        AddTag(sString, "2569", matchRule.MatchRuleProductComplex)
                        AddTag(sString, "1142", matchRule.MatchAlgorithm)
                        AddTag(sString, "574", matchRule.MatchType, True)
                    Next
                End If

                If Feeds.Count > 0 Then
                    AddTag(sString, "1141", Feeds.Count)

                    For Each marketDataFeed As FIXFeed In Feeds
                        AddTag(sString, "1022", marketDataFeed.MDFeedType)
                        AddTag(sString, "1021", marketDataFeed.MDBookType)
                        AddTag(sString, "264", marketDataFeed.MarketDepth, True)
                        AddTag(sString, "2563", marketDataFeed.MarketDepthTimeInterval, True)
                        AddTag(sString, "2565", marketDataFeed.MDRecoveryTimeInterval, True)
                        AddTag(sString, "2567", marketDataFeed.MDPrimaryFeedLineID)
                        AddTag(sString, "28591", marketDataFeed.MDPrimaryFeedLineSubID)
                        AddTag(sString, "2568", marketDataFeed.MDSecondaryFeedLineID, True)
                        AddTag(sString, "28593", marketDataFeed.MDSecondaryFeedLineSubID, True)
                    Next
                End If

            ' Adds DecaySplit (25144) after MarketSegmentSubType and QuoteSideModelType (28898)
            ' after QuoteSideIndicator. Everything else matches the EurexRDI50/EurexRDI60 branch,
            ' including tick rules that still carry their product complex at rule level.
            Case FIXUtil.FixMessageVersion.EurexRDI61, FIXUtil.FixMessageVersion.EurexRDI70
                AddTag(sString, "1301", MarketID)
                AddTag(sString, "1300", MarketSegmentID)
                AddTag(sString, "2400", EffectiveBusinessDate)
                AddTag(sString, "28871", NextEffectiveBusinessDate)
                AddTag(sString, "7703", MarketSegment)
                AddTag(sString, "15", Currency)
                AddTag(sString, "2542", MarketSegmentStatus)
                AddTag(sString, "5948", PartitionID)

                AddTag(sString, "1396", MarketSegmentDesc)
                AddTag(sString, "7177", MarketSegmentSymbol)
                AddTag(sString, "1325", ParentMktSegmID)
                AddTag(sString, "9543", USFirmFlag)
                AddTag(sString, "2543", MarketSegmentType)
                AddTag(sString, "2544", MarketSegmentSubType)
                ' DecaySplit passes no extra argument to AddTag, unlike the underlying fields that
                ' follow.
                AddTag(sString, "25144", DecaySplit)

                AddTag(sString, "30308", UnderlyingSecurityExchange, True)
                AddTag(sString, "30311", UnderlyingSymbol, True)
                AddTag(sString, "30309", UnderlyingSecurityID, True)
                AddTag(sString, "30305", UnderlyingSecurityIDSource, True)
                AddTag(sString, "28843", UnderlyingPrevClosePx, True)

                If InstrumentScopes.Count > 0 Then
                    AddTag(sString, "1656", InstrumentScopes.Count)

                    For Each instrScope As FIXInstrumentScope In InstrumentScopes
                        AddTag(sString, "1535", instrScope.InstrumentScopeOperator)
                        AddTag(sString, "1547", instrScope.InstrumentScopeSecurityType)
                        AddTag(sString, "1548", instrScope.InstrumentScopeSecuritySubType)
                    Next
                End If

                If RelatedMarketSegments.Count > 0 Then
                    AddTag(sString, "2545", RelatedMarketSegments.Count)

                    For Each relMktSegment As FIXRelatedMarketSegment In RelatedMarketSegments
                        AddTag(sString, "2546", relMktSegment.RelatedMarketSegmentID)
                        AddTag(sString, "2547", relMktSegment.MarketSegmentRelationship)
                    Next
                End If

                If TickRules.Count > 0 Then
                    AddTag(sString, "1205", TickRules.Count)

                    For Each tickRule As FIXTickRule In TickRules
                        AddTag(sString, "28887", tickRule.TickRuleID)
                        AddTag(sString, "2571", tickRule.TickRuleProductComplex)
                        AddTag(sString, "1206", tickRule.StartTickPriceRange)
                        AddTag(sString, "1207", tickRule.EndTickPriceRange)
                        AddTag(sString, "1208", tickRule.TickIncrement)
                    Next
                End If

                If PriceRangeRules.Count > 0 Then
                    AddTag(sString, "2550", PriceRangeRules.Count)

                    For Each priceRangeRule As FIXPriceRangeRule In PriceRangeRules
                        AddTag(sString, "2556", priceRangeRule.PriceRangeRuleID)
                        AddTag(sString, "2555", priceRangeRule.PriceRangeProductComplex)
                        AddTag(sString, "2551", priceRangeRule.StartPriceRange)
                        AddTag(sString, "2552", priceRangeRule.EndPriceRange)
                        AddTag(sString, "2553", priceRangeRule.PriceRangeValue, True)
                        AddTag(sString, "2554", priceRangeRule.PriceRangePercentage, True)
                    Next
                End If

                'Pools
                AddTag(sString, "2559", QuoteSideIndicator)
                ' QuoteSideModelType always sits between QuoteSideIndicator and
                ' FastMarketPercentage in the branches that write it.
                AddTag(sString, "28898", QuoteSideModelType, True)
                AddTag(sString, "2557", FastMarketPercentage, True)

                If QuoteSizeRules.Count > 0 Then
                    AddTag(sString, "2558", QuoteSizeRules.Count)

                    For Each quoteSizeRule As FIXQuoteSizeRule In QuoteSizeRules
                        AddTag(sString, "647", quoteSizeRule.MinBidSize, True)
                        AddTag(sString, "648", quoteSizeRule.MinOfferSize, True)
                        AddTag(sString, "2447", quoteSizeRule.FastMarketIndicator, True)
                    Next
                End If

                If FlexRules.Count > 0 Then
                    AddTag(sString, "2560", FlexRules.Count)

                    For Each flexRule As FIXFlexRule In FlexRules
                        AddTag(sString, "2561", flexRule.FlexProductEligibilityComplex)
                        AddTag(sString, "1242", flexRule.FlexProductEligibilityIndicator)
                    Next
                End If

                If AuctionTypeRules.Count > 0 Then
                    AddTag(sString, "2548", AuctionTypeRules.Count)

                    For Each auctionTypeRule As FIXAuctionTypeRule In AuctionTypeRules
                        AddTag(sString, "1803", auctionTypeRule.AuctionType)
                        AddTag(sString, "28874", auctionTypeRule.ClosedBookIndicator)
                        AddTag(sString, "28875", auctionTypeRule.MarketImbalanceIndicator)
                    Next
                End If

                If MatchRules.Count > 0 Then
                    AddTag(sString, "1235", MatchRules.Count)

                    For Each matchRule As FIXMatchRule In MatchRules
                        AddTag(sString, "2569", matchRule.MatchRuleProductComplex)
                        AddTag(sString, "1142", matchRule.MatchAlgorithm)
                        AddTag(sString, "574", matchRule.MatchType, True)
                    Next
                End If

                If Feeds.Count > 0 Then
                    AddTag(sString, "1141", Feeds.Count)

                    For Each marketDataFeed As FIXFeed In Feeds
                        AddTag(sString, "1022", marketDataFeed.MDFeedType)
                        AddTag(sString, "1021", marketDataFeed.MDBookType)
                        AddTag(sString, "264", marketDataFeed.MarketDepth, True)
                        AddTag(sString, "2563", marketDataFeed.MarketDepthTimeInterval, True)
                        AddTag(sString, "2565", marketDataFeed.MDRecoveryTimeInterval, True)
                        AddTag(sString, "2567", marketDataFeed.MDPrimaryFeedLineID)
                        AddTag(sString, "28591", marketDataFeed.MDPrimaryFeedLineSubID)
                        AddTag(sString, "2568", marketDataFeed.MDSecondaryFeedLineID, True)
                        AddTag(sString, "28593", marketDataFeed.MDSecondaryFeedLineSubID, True)
                    Next
                End If

            ' Same scalar fields as EurexRDI61/EurexRDI70. Tick rules change shape here: the
            ' product complex moves from the rule into a nested list of scopes, and each scope
            ' also carries a trade type (828).
            Case FIXUtil.FixMessageVersion.EurexRDI71
                AddTag(sString, "1301", MarketID)
                AddTag(sString, "1300", MarketSegmentID)
                AddTag(sString, "2400", EffectiveBusinessDate)
                AddTag(sString, "28871", NextEffectiveBusinessDate)
                AddTag(sString, "7703", MarketSegment)
                AddTag(sString, "15", Currency)
                AddTag(sString, "2542", MarketSegmentStatus)
                AddTag(sString, "5948", PartitionID)

                AddTag(sString, "1396", MarketSegmentDesc)
                AddTag(sString, "7177", MarketSegmentSymbol)
                AddTag(sString, "1325", ParentMktSegmID)
                AddTag(sString, "9543", USFirmFlag)
                AddTag(sString, "2543", MarketSegmentType)
                AddTag(sString, "2544", MarketSegmentSubType)
                AddTag(sString, "25144", DecaySplit)

                AddTag(sString, "30308", UnderlyingSecurityExchange, True)
                AddTag(sString, "30311", UnderlyingSymbol, True)
                AddTag(sString, "30309", UnderlyingSecurityID, True)
                AddTag(sString, "30305", UnderlyingSecurityIDSource, True)
                AddTag(sString, "28843", UnderlyingPrevClosePx, True)

                If InstrumentScopes.Count > 0 Then
                    AddTag(sString, "1656", InstrumentScopes.Count)

                    For Each instrScope As FIXInstrumentScope In InstrumentScopes
                        AddTag(sString, "1535", instrScope.InstrumentScopeOperator)
                        AddTag(sString, "1547", instrScope.InstrumentScopeSecurityType)
                        AddTag(sString, "1548", instrScope.InstrumentScopeSecuritySubType)
                    Next
                End If

                If RelatedMarketSegments.Count > 0 Then
                    AddTag(sString, "2545", RelatedMarketSegments.Count)

                    For Each relMktSegment As FIXRelatedMarketSegment In RelatedMarketSegments
                        AddTag(sString, "2546", relMktSegment.RelatedMarketSegmentID)
                        AddTag(sString, "2547", relMktSegment.MarketSegmentRelationship)
                    Next
                End If

                If TickRules.Count > 0 Then
                    AddTag(sString, "1205", TickRules.Count)

                    ' Each rule writes its ID and price range, then 32571 with the scope count,
                    ' then one 2571/828 pair per scope. Take two rules, the first with two scopes
                    ' and the second with none: the output is 1205=2, then the first rule's fields
                    ' with 32571=2 and two pairs, then the second rule's fields with 32571=0 and
                    ' no pairs.
                    For Each tickRule As FIXTickRule In TickRules
                        AddTag(sString, "28887", tickRule.TickRuleID)
                        AddTag(sString, "1206", tickRule.StartTickPriceRange)
                        AddTag(sString, "1207", tickRule.EndTickPriceRange)
                        AddTag(sString, "1208", tickRule.TickIncrement)
                        ' This count is written without a Count > 0 guard, unlike the outer
                        ' groups. A rule with no scopes still writes 32571=0.
                        AddTag(sString, "32571", tickRule.TickRuleScopes.Count)

                        ' Each scope contributes 2571 and then 828. ParseTag writes an incoming
                        ' 2571 into the active scope for MessageVersion 36 and above, and 828
                        ' always goes to a scope.
                        For Each tickRuleScope As FIXTickRuleScope In tickRule.TickRuleScopes
                            AddTag(sString, "2571", tickRuleScope.TickRuleProductComplex)
                            AddTag(sString, "828", tickRuleScope.TrdType)
                        Next
                    Next
                End If

                If PriceRangeRules.Count > 0 Then
                    AddTag(sString, "2550", PriceRangeRules.Count)

                    For Each priceRangeRule As FIXPriceRangeRule In PriceRangeRules
                        AddTag(sString, "2556", priceRangeRule.PriceRangeRuleID)
                        AddTag(sString, "2555", priceRangeRule.PriceRangeProductComplex)
                        AddTag(sString, "2551", priceRangeRule.StartPriceRange)
                        AddTag(sString, "2552", priceRangeRule.EndPriceRange)
                        AddTag(sString, "2553", priceRangeRule.PriceRangeValue, True)
                        AddTag(sString, "2554", priceRangeRule.PriceRangePercentage, True)
                    Next
                End If

                'Pools
                AddTag(sString, "2559", QuoteSideIndicator)
                AddTag(sString, "28898", QuoteSideModelType, True)
                AddTag(sString, "2557", FastMarketPercentage, True)

                ' The quote size group keeps the same shape as in EurexRDI40; only the tick rules
                ' differ in this branch.
                If QuoteSizeRules.Count > 0 Then
                    AddTag(sString, "2558", QuoteSizeRules.Count)

                    For Each quoteSizeRule As FIXQuoteSizeRule In QuoteSizeRules
                        AddTag(sString, "647", quoteSizeRule.MinBidSize, True)
                        AddTag(sString, "648", quoteSizeRule.MinOfferSize, True)
                        AddTag(sString, "2447", quoteSizeRule.FastMarketIndicator, True)
                    Next
                End If

                If FlexRules.Count > 0 Then
                    AddTag(sString, "2560", FlexRules.Count)

                    For Each flexRule As FIXFlexRule In FlexRules
                        AddTag(sString, "2561", flexRule.FlexProductEligibilityComplex)
                        AddTag(sString, "1242", flexRule.FlexProductEligibilityIndicator)
                    Next
                End If

                If AuctionTypeRules.Count > 0 Then
                    AddTag(sString, "2548", AuctionTypeRules.Count)

                    For Each auctionTypeRule As FIXAuctionTypeRule In AuctionTypeRules
                        AddTag(sString, "1803", auctionTypeRule.AuctionType)
                        AddTag(sString, "28874", auctionTypeRule.ClosedBookIndicator)
                        AddTag(sString, "28875", auctionTypeRule.MarketImbalanceIndicator)
                    Next
                End If

                If MatchRules.Count > 0 Then
                    AddTag(sString, "1235", MatchRules.Count)

                    For Each matchRule As FIXMatchRule In MatchRules
                        AddTag(sString, "2569", matchRule.MatchRuleProductComplex)
                        AddTag(sString, "1142", matchRule.MatchAlgorithm)
                        AddTag(sString, "574", matchRule.MatchType, True)
                    Next
                End If

                If Feeds.Count > 0 Then
                    AddTag(sString, "1141", Feeds.Count)

                    For Each marketDataFeed As FIXFeed In Feeds
                        AddTag(sString, "1022", marketDataFeed.MDFeedType)
                        AddTag(sString, "1021", marketDataFeed.MDBookType)
                        AddTag(sString, "264", marketDataFeed.MarketDepth, True)
                        AddTag(sString, "2563", marketDataFeed.MarketDepthTimeInterval, True)
                        AddTag(sString, "2565", marketDataFeed.MDRecoveryTimeInterval, True)
                        AddTag(sString, "2567", marketDataFeed.MDPrimaryFeedLineID)
                        AddTag(sString, "28591", marketDataFeed.MDPrimaryFeedLineSubID)
                        AddTag(sString, "2568", marketDataFeed.MDSecondaryFeedLineID, True)
                        AddTag(sString, "28593", marketDataFeed.MDSecondaryFeedLineSubID, True)
                    Next
                End If

            ' Adds NegotiationDuration (31629) after PartitionID, plus MaxOffsetRFQExpireTime
            ' (30126) and OffsetSTPEffectiveTime (30168) after DecaySplit. USApproval (39543)
            ' replaces USFirmFlag (9543). Groups keep the nested tick rule form introduced in
            ' EurexRDI71.
            Case FIXUtil.FixMessageVersion.EurexRDI80, FIXUtil.FixMessageVersion.EurexRDI81
                AddTag(sString, "1301", MarketID)
                AddTag(sString, "1300", MarketSegmentID)
                AddTag(sString, "2400", EffectiveBusinessDate)
                AddTag(sString, "28871", NextEffectiveBusinessDate)
                AddTag(sString, "7703", MarketSegment)
                AddTag(sString, "15", Currency)
                AddTag(sString, "2542", MarketSegmentStatus)
                AddTag(sString, "5948", PartitionID)
                ' NegotiationDuration goes out before MarketSegmentDesc. In the EurexRDI120
                ' layout, CapacityGroupID comes between PartitionID and this tag.
                AddTag(sString, "31629", NegotiationDuration)

                AddTag(sString, "1396", MarketSegmentDesc)
                AddTag(sString, "7177", MarketSegmentSymbol)
                AddTag(sString, "1325", ParentMktSegmID)
                ' 39543 takes the former position of 9543. From this layout on USFirmFlag is held
                ' and shown in the XML but not written as a tag.
                AddTag(sString, "39543", USApproval)
                AddTag(sString, "2543", MarketSegmentType)
                AddTag(sString, "2544", MarketSegmentSubType)
                AddTag(sString, "25144", DecaySplit)
                AddTag(sString, "30126", MaxOffsetRFQExpireTime)
                AddTag(sString, "30168", OffsetSTPEffectiveTime)

                AddTag(sString, "30308", UnderlyingSecurityExchange, True)
                AddTag(sString, "30311", UnderlyingSymbol, True)
                AddTag(sString, "30309", UnderlyingSecurityID, True)
                AddTag(sString, "30305", UnderlyingSecurityIDSource, True)
                AddTag(sString, "28843", UnderlyingPrevClosePx, True)

                If InstrumentScopes.Count > 0 Then
                    AddTag(sString, "1656", InstrumentScopes.Count)

                    For Each instrScope As FIXInstrumentScope In InstrumentScopes
                        AddTag(sString, "1535", instrScope.InstrumentScopeOperator)
                        AddTag(sString, "1547", instrScope.InstrumentScopeSecurityType)
                        AddTag(sString, "1548", instrScope.InstrumentScopeSecuritySubType)
                    Next
                End If

                If RelatedMarketSegments.Count > 0 Then
                    AddTag(sString, "2545", RelatedMarketSegments.Count)

                    For Each relMktSegment As FIXRelatedMarketSegment In RelatedMarketSegments
                        AddTag(sString, "2546", relMktSegment.RelatedMarketSegmentID)
                        AddTag(sString, "2547", relMktSegment.MarketSegmentRelationship)
                    Next
                End If

                If TickRules.Count > 0 Then
                    AddTag(sString, "1205", TickRules.Count)

                    ' The tick rule group is identical to the EurexRDI71 form, including the
                    ' unguarded 32571 count per rule.
                    For Each tickRule As FIXTickRule In TickRules
                        AddTag(sString, "28887", tickRule.TickRuleID)
                        AddTag(sString, "1206", tickRule.StartTickPriceRange)
                        AddTag(sString, "1207", tickRule.EndTickPriceRange)
                        AddTag(sString, "1208", tickRule.TickIncrement)
                        AddTag(sString, "32571", tickRule.TickRuleScopes.Count)

                        For Each tickRuleScope As FIXTickRuleScope In tickRule.TickRuleScopes
                            AddTag(sString, "2571", tickRuleScope.TickRuleProductComplex)
                            AddTag(sString, "828", tickRuleScope.TrdType)
                        Next
                    Next
                End If

                If PriceRangeRules.Count > 0 Then
                    AddTag(sString, "2550", PriceRangeRules.Count)

                    For Each priceRangeRule As FIXPriceRangeRule In PriceRangeRules
                        AddTag(sString, "2556", priceRangeRule.PriceRangeRuleID)
                        AddTag(sString, "2555", priceRangeRule.PriceRangeProductComplex)
                        AddTag(sString, "2551", priceRangeRule.StartPriceRange)
                        AddTag(sString, "2552", priceRangeRule.EndPriceRange)
                        AddTag(sString, "2553", priceRangeRule.PriceRangeValue, True)
                        AddTag(sString, "2554", priceRangeRule.PriceRangePercentage, True)
                    Next
                End If

                'Pools
                AddTag(sString, "2559", QuoteSideIndicator)
                AddTag(sString, "28898", QuoteSideModelType, True)
                AddTag(sString, "2557", FastMarketPercentage, True)

                If QuoteSizeRules.Count > 0 Then
                    AddTag(sString, "2558", QuoteSizeRules.Count)

                    For Each quoteSizeRule As FIXQuoteSizeRule In QuoteSizeRules
                        AddTag(sString, "647", quoteSizeRule.MinBidSize, True)
                        AddTag(sString, "648", quoteSizeRule.MinOfferSize, True)
                        AddTag(sString, "2447", quoteSizeRule.FastMarketIndicator, True)
                    Next
                End If

                If FlexRules.Count > 0 Then
                    AddTag(sString, "2560", FlexRules.Count)

                    For Each flexRule As FIXFlexRule In FlexRules
                        AddTag(sString, "2561", flexRule.FlexProductEligibilityComplex)
                        AddTag(sString, "1242", flexRule.FlexProductEligibilityIndicator)
                    Next
                End If

                If AuctionTypeRules.Count > 0 Then
                    AddTag(sString, "2548", AuctionTypeRules.Count)

                    For Each auctionTypeRule As FIXAuctionTypeRule In AuctionTypeRules
                        AddTag(sString, "1803", auctionTypeRule.AuctionType)
                        AddTag(sString, "28874", auctionTypeRule.ClosedBookIndicator)
                        AddTag(sString, "28875", auctionTypeRule.MarketImbalanceIndicator)
                    Next
                End If

                If MatchRules.Count > 0 Then
                    AddTag(sString, "1235", MatchRules.Count)

                    For Each matchRule As FIXMatchRule In MatchRules
                        AddTag(sString, "2569", matchRule.MatchRuleProductComplex)
                        AddTag(sString, "1142", matchRule.MatchAlgorithm)
                        AddTag(sString, "574", matchRule.MatchType, True)
                    Next
                End If

                If Feeds.Count > 0 Then
                    AddTag(sString, "1141", Feeds.Count)

                    For Each marketDataFeed As FIXFeed In Feeds
                        AddTag(sString, "1022", marketDataFeed.MDFeedType)
                        AddTag(sString, "1021", marketDataFeed.MDBookType)
                        AddTag(sString, "264", marketDataFeed.MarketDepth, True)
                        AddTag(sString, "2563", marketDataFeed.MarketDepthTimeInterval, True)
                        AddTag(sString, "2565", marketDataFeed.MDRecoveryTimeInterval, True)
                        AddTag(sString, "2567", marketDataFeed.MDPrimaryFeedLineID)
                        AddTag(sString, "28591", marketDataFeed.MDPrimaryFeedLineSubID)
                        AddTag(sString, "2568", marketDataFeed.MDSecondaryFeedLineID, True)
                        AddTag(sString, "28593", marketDataFeed.MDSecondaryFeedLineSubID, True)
                    Next
                End If

            ' Same as EurexRDI80/EurexRDI81 except for the underlying block. That block adds
            ' UnderlyingMarketSegmentID (31300) and RoundLot (561), and switches the security ID
            ' and its source to the standard tags 309 and 305.
            Case FIXUtil.FixMessageVersion.EurexRDI90, FIXUtil.FixMessageVersion.EurexRDI91
                AddTag(sString, "1301", MarketID)
                AddTag(sString, "1300", MarketSegmentID)
                AddTag(sString, "2400", EffectiveBusinessDate)
                AddTag(sString, "28871", NextEffectiveBusinessDate)
                AddTag(sString, "7703", MarketSegment)
                AddTag(sString, "15", Currency)
                AddTag(sString, "2542", MarketSegmentStatus)
                AddTag(sString, "5948", PartitionID)
                AddTag(sString, "31629", NegotiationDuration)

                AddTag(sString, "1396", MarketSegmentDesc)
                AddTag(sString, "7177", MarketSegmentSymbol)
                AddTag(sString, "1325", ParentMktSegmID)
                AddTag(sString, "39543", USApproval)
                AddTag(sString, "2543", MarketSegmentType)
                AddTag(sString, "2544", MarketSegmentSubType)
                AddTag(sString, "25144", DecaySplit)
                AddTag(sString, "30126", MaxOffsetRFQExpireTime)
                AddTag(sString, "30168", OffsetSTPEffectiveTime)

                AddTag(sString, "30308", UnderlyingSecurityExchange, True)
                AddTag(sString, "30311", UnderlyingSymbol, True)
                ' UnderlyingMarketSegmentID appears between UnderlyingSymbol and
                ' UnderlyingSecurityID, and like the rest of the block it passes True.
                AddTag(sString, "31300", UnderlyingMarketSegmentID, True)
                ' These two lines are where the 30309 and 30305 numbers of earlier branches give
                ' way to 309 and 305. ParseTag maps both pairs to the same two fields.
                AddTag(sString, "309", UnderlyingSecurityID, True)
                AddTag(sString, "305", UnderlyingSecurityIDSource, True)
                AddTag(sString, "28843", UnderlyingPrevClosePx, True)
                ' RoundLot closes the underlying block in this and every later branch.
                AddTag(sString, "561", RoundLot, True)

                If InstrumentScopes.Count > 0 Then
                    AddTag(sString, "1656", InstrumentScopes.Count)

                    For Each instrScope As FIXInstrumentScope In InstrumentScopes
                        AddTag(sString, "1535", instrScope.InstrumentScopeOperator)
                        AddTag(sString, "1547", instrScope.InstrumentScopeSecurityType)
                        AddTag(sString, "1548", instrScope.InstrumentScopeSecuritySubType)
                    Next
                End If

                If RelatedMarketSegments.Count > 0 Then
                    AddTag(sString, "2545", RelatedMarketSegments.Count)

                    For Each relMktSegment As FIXRelatedMarketSegment In RelatedMarketSegments
                        AddTag(sString, "2546", relMktSegment.RelatedMarketSegmentID)
                        AddTag(sString, "2547", relMktSegment.MarketSegmentRelationship)
                    Next
                End If

                If TickRules.Count > 0 Then
                    AddTag(sString, "1205", TickRules.Count)

                    For Each tickRule As FIXTickRule In TickRules
                        AddTag(sString, "28887", tickRule.TickRuleID)
                        AddTag(sString, "1206", tickRule.StartTickPriceRange)
                        AddTag(sString, "1207", tickRule.EndTickPriceRange)
                        AddTag(sString, "1208", tickRule.TickIncrement)
                        AddTag(sString, "32571", tickRule.TickRuleScopes.Count)

                        For Each tickRuleScope As FIXTickRuleScope In tickRule.TickRuleScopes
                            AddTag(sString, "2571", tickRuleScope.TickRuleProductComplex)
                            AddTag(sString, "828", tickRuleScope.TrdType)
                        Next
                    Next
                End If

                If PriceRangeRules.Count > 0 Then
                    AddTag(sString, "2550", PriceRangeRules.Count)

                    For Each priceRangeRule As FIXPriceRangeRule In PriceRangeRules
                        AddTag(sString, "2556", priceRangeRule.PriceRangeRuleID)
                        AddTag(sString, "2555", priceRangeRule.PriceRangeProductComplex)
                        AddTag(sString, "2551", priceRangeRule.StartPriceRange)
                        AddTag(sString, "2552", priceRangeRule.EndPriceRange)
                        AddTag(sString, "2553", priceRangeRule.PriceRangeValue, True)
                        AddTag(sString, "2554", priceRangeRule.PriceRangePercentage, True)
                    Next
                End If

                'Pools
                AddTag(sString, "2559", QuoteSideIndicator)
                AddTag(sString, "28898", QuoteSideModelType, True)
                AddTag(sString, "2557", FastMarketPercentage, True)

                If QuoteSizeRules.Count > 0 Then
                    AddTag(sString, "2558", QuoteSizeRules.Count)

                    For Each quoteSizeRule As FIXQuoteSizeRule In QuoteSizeRules
                        AddTag(sString, "647", quoteSizeRule.MinBidSize, True)
                        AddTag(sString, "648", quoteSizeRule.MinOfferSize, True)
                        AddTag(sString, "2447", quoteSizeRule.FastMarketIndicator, True)
                    Next
                End If

                If FlexRules.Count > 0 Then
                    AddTag(sString, "2560", FlexRules.Count)

                    For Each flexRule As FIXFlexRule In FlexRules
                        AddTag(sString, "2561", flexRule.FlexProductEligibilityComplex)
                        AddTag(sString, "1242", flexRule.FlexProductEligibilityIndicator)
                    Next
                End If

                If AuctionTypeRules.Count > 0 Then
                    AddTag(sString, "2548", AuctionTypeRules.Count)

                    For Each auctionTypeRule As FIXAuctionTypeRule In AuctionTypeRules
                        AddTag(sString, "1803", auctionTypeRule.AuctionType)
                        AddTag(sString, "28874", auctionTypeRule.ClosedBookIndicator)
                        AddTag(sString, "28875", auctionTypeRule.MarketImbalanceIndicator)
                    Next
                End If

                If MatchRules.Count > 0 Then
                    AddTag(sString, "1235", MatchRules.Count)

                    For Each matchRule As FIXMatchRule In MatchRules
                        AddTag(sString, "2569", matchRule.MatchRuleProductComplex)
                        AddTag(sString, "1142", matchRule.MatchAlgorithm)
                        AddTag(sString, "574", matchRule.MatchType, True)
                    Next
                End If

                If Feeds.Count > 0 Then
                    AddTag(sString, "1141", Feeds.Count)

                    For Each marketDataFeed As FIXFeed In Feeds
                        AddTag(sString, "1022", marketDataFeed.MDFeedType)
                        AddTag(sString, "1021", marketDataFeed.MDBookType)
                        AddTag(sString, "264", marketDataFeed.MarketDepth, True)
                        AddTag(sString, "2563", marketDataFeed.MarketDepthTimeInterval, True)
                        AddTag(sString, "2565", marketDataFeed.MDRecoveryTimeInterval, True)
                        AddTag(sString, "2567", marketDataFeed.MDPrimaryFeedLineID)
                        AddTag(sString, "28591", marketDataFeed.MDPrimaryFeedLineSubID)
                        AddTag(sString, "2568", marketDataFeed.MDSecondaryFeedLineID, True)
                        AddTag(sString, "28593", marketDataFeed.MDSecondaryFeedLineSubID, True)
                    Next
                End If

            ' Adds TslMarketGroupID and TslMarketGroup after OffsetSTPEffectiveTime,
            ' CheckMarketOrder (25217) after QuoteSideModelType, and DisableOnBookTrading (28800)
            ' between the auction type group and the match rules. The rest follows
            ' EurexRDI90/EurexRDI91.
            Case FIXUtil.FixMessageVersion.EurexRDI100, FIXUtil.FixMessageVersion.EurexRDI101

                AddTag(sString, "1301", MarketID)
                AddTag(sString, "1300", MarketSegmentID)
                AddTag(sString, "2400", EffectiveBusinessDate)
                AddTag(sString, "28871", NextEffectiveBusinessDate)
                AddTag(sString, "7703", MarketSegment)
                AddTag(sString, "15", Currency)
                AddTag(sString, "2542", MarketSegmentStatus)
                AddTag(sString, "5948", PartitionID)
                AddTag(sString, "31629", NegotiationDuration)

                AddTag(sString, "1396", MarketSegmentDesc)
                AddTag(sString, "7177", MarketSegmentSymbol)
                AddTag(sString, "1325", ParentMktSegmID)
                AddTag(sString, "39543", USApproval)
                AddTag(sString, "2543", MarketSegmentType)
                AddTag(sString, "2544", MarketSegmentSubType)
                AddTag(sString, "25144", DecaySplit)
                AddTag(sString, "30126", MaxOffsetRFQExpireTime)
                AddTag(sString, "30168", OffsetSTPEffectiveTime)
                ' Both market group tags pass True and come right before the underlying block.
                AddTag(sString, "28798", TslMarketGroupID, True)
                AddTag(sString, "28799", TslMarketGroup, True)

                AddTag(sString, "30308", UnderlyingSecurityExchange, True)
                AddTag(sString, "30311", UnderlyingSymbol, True)
                AddTag(sString, "31300", UnderlyingMarketSegmentID, True)
                AddTag(sString, "309", UnderlyingSecurityID, True)
                AddTag(sString, "305", UnderlyingSecurityIDSource, True)
                AddTag(sString, "28843", UnderlyingPrevClosePx, True)
                AddTag(sString, "561", RoundLot, True)

                If InstrumentScopes.Count > 0 Then
                    AddTag(sString, "1656", InstrumentScopes.Count)

                    For Each instrScope As FIXInstrumentScope In InstrumentScopes
                        AddTag(sString, "1535", instrScope.InstrumentScopeOperator)
                        AddTag(sString, "1547", instrScope.InstrumentScopeSecurityType)
                        AddTag(sString, "1548", instrScope.InstrumentScopeSecuritySubType)
                    Next
                End If

                If RelatedMarketSegments.Count > 0 Then
                    AddTag(sString, "2545", RelatedMarketSegments.Count)

                    For Each relMktSegment As FIXRelatedMarketSegment In RelatedMarketSegments
                        AddTag(sString, "2546", relMktSegment.RelatedMarketSegmentID)
                        AddTag(sString, "2547", relMktSegment.MarketSegmentRelationship)
                    Next
                End If

                If TickRules.Count > 0 Then
                    AddTag(sString, "1205", TickRules.Count)

                    For Each tickRule As FIXTickRule In TickRules
                        AddTag(sString, "28887", tickRule.TickRuleID)
                        AddTag(sString, "1206", tickRule.StartTickPriceRange)
                        AddTag(sString, "1207", tickRule.EndTickPriceRange)
                        AddTag(sString, "1208", tickRule.TickIncrement)
                        AddTag(sString, "32571", tickRule.TickRuleScopes.Count)

                        For Each tickRuleScope As FIXTickRuleScope In tickRule.TickRuleScopes
                            AddTag(sString, "2571", tickRuleScope.TickRuleProductComplex)
                            AddTag(sString, "828", tickRuleScope.TrdType)
                        Next
                    Next
                End If

                If PriceRangeRules.Count > 0 Then
                    AddTag(sString, "2550", PriceRangeRules.Count)

                    For Each priceRangeRule As FIXPriceRangeRule In PriceRangeRules
                        AddTag(sString, "2556", priceRangeRule.PriceRangeRuleID)
                        AddTag(sString, "2555", priceRangeRule.PriceRangeProductComplex)
                        AddTag(sString, "2551", priceRangeRule.StartPriceRange)
                        AddTag(sString, "2552", priceRangeRule.EndPriceRange)
                        AddTag(sString, "2553", priceRangeRule.PriceRangeValue, True)
                        AddTag(sString, "2554", priceRangeRule.PriceRangePercentage, True)
                    Next
                End If

                AddTag(sString, "2559", QuoteSideIndicator)
                AddTag(sString, "28898", QuoteSideModelType, True)
                ' CheckMarketOrder goes out between QuoteSideModelType and FastMarketPercentage.
                ' From EurexRDI110 on, the HHI interval group also sits between it and
                ' FastMarketPercentage.
                AddTag(sString, "25217", CheckMarketOrder, True)

                AddTag(sString, "2557", FastMarketPercentage, True)

                If QuoteSizeRules.Count > 0 Then
                    AddTag(sString, "2558", QuoteSizeRules.Count)

                    For Each quoteSizeRule As FIXQuoteSizeRule In QuoteSizeRules
                        AddTag(sString, "647", quoteSizeRule.MinBidSize, True)
                        AddTag(sString, "648", quoteSizeRule.MinOfferSize, True)
                        AddTag(sString, "2447", quoteSizeRule.FastMarketIndicator, True)
                    Next
                End If

                If FlexRules.Count > 0 Then
                    AddTag(sString, "2560", FlexRules.Count)

                    For Each flexRule As FIXFlexRule In FlexRules
                        AddTag(sString, "2561", flexRule.FlexProductEligibilityComplex)
                        AddTag(sString, "1242", flexRule.FlexProductEligibilityIndicator)
                    Next
                End If

                If AuctionTypeRules.Count > 0 Then
                    AddTag(sString, "2548", AuctionTypeRules.Count)

                    For Each auctionTypeRule As FIXAuctionTypeRule In AuctionTypeRules
                        AddTag(sString, "1803", auctionTypeRule.AuctionType)
                        AddTag(sString, "28874", auctionTypeRule.ClosedBookIndicator)
                        AddTag(sString, "28875", auctionTypeRule.MarketImbalanceIndicator)
                    Next
                End If

                ' DisableOnBookTrading is a single top-level tag placed between two groups. Its
                ' position is set only by the order of these calls.
                AddTag(sString, "28800", DisableOnBookTrading, True)

                If MatchRules.Count > 0 Then
                    AddTag(sString, "1235", MatchRules.Count)

                    For Each matchRule As FIXMatchRule In MatchRules
                        AddTag(sString, "2569", matchRule.MatchRuleProductComplex)
                        AddTag(sString, "1142", matchRule.MatchAlgorithm)
                        AddTag(sString, "574", matchRule.MatchType, True)
                    Next
                End If

                If Feeds.Count > 0 Then
                    AddTag(sString, "1141", Feeds.Count)

                    For Each marketDataFeed As FIXFeed In Feeds
                        AddTag(sString, "1022", marketDataFeed.MDFeedType)
                        AddTag(sString, "1021", marketDataFeed.MDBookType)
                        AddTag(sString, "264", marketDataFeed.MarketDepth, True)
                        AddTag(sString, "2563", marketDataFeed.MarketDepthTimeInterval, True)
                        AddTag(sString, "2565", marketDataFeed.MDRecoveryTimeInterval, True)
                        AddTag(sString, "2567", marketDataFeed.MDPrimaryFeedLineID)
                        AddTag(sString, "28591", marketDataFeed.MDPrimaryFeedLineSubID)
                        AddTag(sString, "2568", marketDataFeed.MDSecondaryFeedLineID, True)
                        AddTag(sString, "28593", marketDataFeed.MDSecondaryFeedLineSubID, True)
                    Next
                End If

            ' Adds the power-market fields after the market group tags, AllowOneProductStrip
            ' (28901) to each related segment entry, and the HHI interval group between
            ' CheckMarketOrder and FastMarketPercentage. The rest matches EurexRDI100/EurexRDI101.
            Case FIXUtil.FixMessageVersion.EurexRDI110, FIXUtil.FixMessageVersion.EurexRDI111
                AddTag(sString, "1301", MarketID)
                AddTag(sString, "1300", MarketSegmentID)
                AddTag(sString, "2400", EffectiveBusinessDate)
                AddTag(sString, "28871", NextEffectiveBusinessDate)
                AddTag(sString, "7703", MarketSegment)
                AddTag(sString, "15", Currency)
                AddTag(sString, "2542", MarketSegmentStatus)
                AddTag(sString, "5948", PartitionID)
                AddTag(sString, "31629", NegotiationDuration)

                AddTag(sString, "1396", MarketSegmentDesc)
                AddTag(sString, "7177", MarketSegmentSymbol)
                AddTag(sString, "1325", ParentMktSegmID)
                AddTag(sString, "39543", USApproval)
                AddTag(sString, "2543", MarketSegmentType)
                AddTag(sString, "2544", MarketSegmentSubType)
                AddTag(sString, "25144", DecaySplit)
                AddTag(sString, "30126", MaxOffsetRFQExpireTime)
                AddTag(sString, "30168", OffsetSTPEffectiveTime)

                AddTag(sString, "28798", TslMarketGroupID, True)
                AddTag(sString, "28799", TslMarketGroup, True)
                ' IndependentSystemOperator, LocationID (283), ProductType (6958),
                ' PowerProductClass and PowerUnitOfMeasure all pass True. They come before the
                ' underlying block.
                AddTag(sString, "28903", IndependentSystemOperator, True)
                AddTag(sString, "283", LocationID, True)
                AddTag(sString, "6958", ProductType, True)
                AddTag(sString, "28902", PowerProductClass, True)
                AddTag(sString, "30996", PowerUnitOfMeasure, True)

                AddTag(sString, "30308", UnderlyingSecurityExchange, True)
                AddTag(sString, "30311", UnderlyingSymbol, True)
                AddTag(sString, "31300", UnderlyingMarketSegmentID, True)
                AddTag(sString, "309", UnderlyingSecurityID, True)
                AddTag(sString, "305", UnderlyingSecurityIDSource, True)
                AddTag(sString, "28843", UnderlyingPrevClosePx, True)
                AddTag(sString, "561", RoundLot, True)

                If InstrumentScopes.Count > 0 Then
                    AddTag(sString, "1656", InstrumentScopes.Count)

                    For Each instrScope As FIXInstrumentScope In InstrumentScopes
                        AddTag(sString, "1535", instrScope.InstrumentScopeOperator)
                        AddTag(sString, "1547", instrScope.InstrumentScopeSecurityType)
                        AddTag(sString, "1548", instrScope.InstrumentScopeSecuritySubType)
                    Next
                End If

                If RelatedMarketSegments.Count > 0 Then
                    AddTag(sString, "2545", RelatedMarketSegments.Count)

                    For Each relMktSegment As FIXRelatedMarketSegment In RelatedMarketSegments
                        AddTag(sString, "2546", relMktSegment.RelatedMarketSegmentID)
                        AddTag(sString, "2547", relMktSegment.MarketSegmentRelationship)
                        ' Each related segment entry now writes three fields instead of two. One
                        ' entry gives 2545=1, then 2546, 2547, 28901.
                        AddTag(sString, "28901", relMktSegment.AllowOneProductStrip)
                    Next
                End If

                If TickRules.Count > 0 Then
                    AddTag(sString, "1205", TickRules.Count)

                    For Each tickRule As FIXTickRule In TickRules
                        AddTag(sString, "28887", tickRule.TickRuleID)
                        AddTag(sString, "1206", tickRule.StartTickPriceRange)
                        AddTag(sString, "1207", tickRule.EndTickPriceRange)
                        AddTag(sString, "1208", tickRule.TickIncrement)
                        AddTag(sString, "32571", tickRule.TickRuleScopes.Count)

                        For Each tickRuleScope As FIXTickRuleScope In tickRule.TickRuleScopes
                            AddTag(sString, "2571", tickRuleScope.TickRuleProductComplex)
                            AddTag(sString, "828", tickRuleScope.TrdType)
                        Next
                    Next
                End If

                If PriceRangeRules.Count > 0 Then
                    AddTag(sString, "2550", PriceRangeRules.Count)

                    For Each priceRangeRule As FIXPriceRangeRule In PriceRangeRules
                        AddTag(sString, "2556", priceRangeRule.PriceRangeRuleID)
                        AddTag(sString, "2555", priceRangeRule.PriceRangeProductComplex)
                        AddTag(sString, "2551", priceRangeRule.StartPriceRange)
                        AddTag(sString, "2552", priceRangeRule.EndPriceRange)
                        AddTag(sString, "2553", priceRangeRule.PriceRangeValue, True)
                        AddTag(sString, "2554", priceRangeRule.PriceRangePercentage, True)
                    Next
                End If

                AddTag(sString, "2559", QuoteSideIndicator)
                AddTag(sString, "28898", QuoteSideModelType, True)
                AddTag(sString, "25217", CheckMarketOrder, True)

                ' The HHI group uses count 25227 with 25228 and 25229 per entry, and both fields
                ' pass True. Two intervals write 25227=2 and then two 25228/25229 pairs, all
                ' before tag 2557.
                If HHIIntervals.Count > 0 Then
                    AddTag(sString, "25227", HHIIntervals.Count)

                    For Each hhiInterval As FIXHHIInterval In HHIIntervals
                        AddTag(sString, "25228", hhiInterval.HHIIndicator, True)
                        AddTag(sString, "25229", hhiInterval.HHIIntervalEnd, True)
                    Next
                End If

                ' FastMarketPercentage follows the HHI group in this layout, not CheckMarketOrder
                ' directly.
                AddTag(sString, "2557", FastMarketPercentage, True)

                If QuoteSizeRules.Count > 0 Then
                    AddTag(sString, "2558", QuoteSizeRules.Count)

                    For Each quoteSizeRule As FIXQuoteSizeRule In QuoteSizeRules
                        AddTag(sString, "647", quoteSizeRule.MinBidSize, True)
                        AddTag(sString, "648", quoteSizeRule.MinOfferSize, True)
                        AddTag(sString, "2447", quoteSizeRule.FastMarketIndicator, True)
                    Next
                End If

                If FlexRules.Count > 0 Then
                    AddTag(sString, "2560", FlexRules.Count)

                    For Each flexRule As FIXFlexRule In FlexRules
                        AddTag(sString, "2561", flexRule.FlexProductEligibilityComplex)
                        AddTag(sString, "1242", flexRule.FlexProductEligibilityIndicator)
                    Next
                End If

                If AuctionTypeRules.Count > 0 Then
                    AddTag(sString, "2548", AuctionTypeRules.Count)

                    For Each auctionTypeRule As FIXAuctionTypeRule In AuctionTypeRules
                        AddTag(sString, "1803", auctionTypeRule.AuctionType)
                        AddTag(sString, "28874", auctionTypeRule.ClosedBookIndicator)
                        AddTag(sString, "28875", auctionTypeRule.MarketImbalanceIndicator)
                    Next
                End If

                AddTag(sString, "28800", DisableOnBookTrading, True)

                If MatchRules.Count > 0 Then
                    AddTag(sString, "1235", MatchRules.Count)

                    For Each matchRule As FIXMatchRule In MatchRules
                        AddTag(sString, "2569", matchRule.MatchRuleProductComplex)
                        AddTag(sString, "1142", matchRule.MatchAlgorithm)
                        AddTag(sString, "574", matchRule.MatchType, True)
                    Next
                End If

                If Feeds.Count > 0 Then
                    AddTag(sString, "1141", Feeds.Count)

                    For Each marketDataFeed As FIXFeed In Feeds
                        AddTag(sString, "1022", marketDataFeed.MDFeedType)
                        AddTag(sString, "1021", marketDataFeed.MDBookType)
                        AddTag(sString, "264", marketDataFeed.MarketDepth, True)
                        AddTag(sString, "2563", marketDataFeed.MarketDepthTimeInterval, True)
                        AddTag(sString, "2565", marketDataFeed.MDRecoveryTimeInterval, True)
                        AddTag(sString, "2567", marketDataFeed.MDPrimaryFeedLineID)
                        AddTag(sString, "28591", marketDataFeed.MDPrimaryFeedLineSubID)
                        AddTag(sString, "2568", marketDataFeed.MDSecondaryFeedLineID, True)
                        AddTag(sString, "28593", marketDataFeed.MDSecondaryFeedLineSubID, True)
                    Next
                End If

            ' One layout covers five versions. It matches EurexRDI110/EurexRDI111 except for
            ' CapacityGroupID (25246), written between PartitionID and NegotiationDuration. A new
            ' version with this layout only needs adding to this case list.
            Case FIXUtil.FixMessageVersion.EurexRDI120, FIXUtil.FixMessageVersion.EurexRDI121, FIXUtil.FixMessageVersion.EurexRDI130,
                    FIXUtil.FixMessageVersion.EurexRDI131, FIXUtil.FixMessageVersion.EurexRDI140

                AddTag(sString, "1301", MarketID)
                AddTag(sString, "1300", MarketSegmentID)
                AddTag(sString, "2400", EffectiveBusinessDate)
                AddTag(sString, "28871", NextEffectiveBusinessDate)
                AddTag(sString, "7703", MarketSegment)
                AddTag(sString, "15", Currency)
                AddTag(sString, "2542", MarketSegmentStatus)
                AddTag(sString, "5948", PartitionID)
                ' CapacityGroupID is not declared in this class, and ParseTag here has no case for
                ' 25246. Reading it back depends on MyBase.ParseTag, or the tag falls to Case
                ' Else.
                AddTag(sString, "25246", CapacityGroupID)
                AddTag(sString, "31629", NegotiationDuration)

                AddTag(sString, "1396", MarketSegmentDesc)
                AddTag(sString, "7177", MarketSegmentSymbol)
                AddTag(sString, "1325", ParentMktSegmID)
                AddTag(sString, "39543", USApproval)
                AddTag(sString, "2543", MarketSegmentType)
                AddTag(sString, "2544", MarketSegmentSubType)
                AddTag(sString, "25144", DecaySplit)
                AddTag(sString, "30126", MaxOffsetRFQExpireTime)
                AddTag(sString, "30168", OffsetSTPEffectiveTime)

                AddTag(sString, "28798", TslMarketGroupID, True)
                AddTag(sString, "28799", TslMarketGroup, True)
                AddTag(sString, "28903", IndependentSystemOperator, True)
                AddTag(sString, "283", LocationID, True)
                AddTag(sString, "6958", ProductType, True)
                AddTag(sString, "28902", PowerProductClass, True)
                AddTag(sString, "30996", PowerUnitOfMeasure, True)

                AddTag(sString, "30308", UnderlyingSecurityExchange, True)
                AddTag(sString, "30311", UnderlyingSymbol, True)
                AddTag(sString, "31300", UnderlyingMarketSegmentID, True)
                AddTag(sString, "309", UnderlyingSecurityID, True)
                AddTag(sString, "305", UnderlyingSecurityIDSource, True)
                AddTag(sString, "28843", UnderlyingPrevClosePx, True)
                AddTag(sString, "561", RoundLot, True)

                If InstrumentScopes.Count > 0 Then
                    AddTag(sString, "1656", InstrumentScopes.Count)

                    For Each instrScope As FIXInstrumentScope In InstrumentScopes
                        AddTag(sString, "1535", instrScope.InstrumentScopeOperator)
                        AddTag(sString, "1547", instrScope.InstrumentScopeSecurityType)
                        AddTag(sString, "1548", instrScope.InstrumentScopeSecuritySubType)
                    Next
                End If

                If RelatedMarketSegments.Count > 0 Then
                    AddTag(sString, "2545", RelatedMarketSegments.Count)

                    For Each relMktSegment As FIXRelatedMarketSegment In RelatedMarketSegments
                        AddTag(sString, "2546", relMktSegment.RelatedMarketSegmentID)
                        AddTag(sString, "2547", relMktSegment.MarketSegmentRelationship)
                        ' AllowOneProductStrip passes no extra argument, while the other new
                        ' fields of this layout pass True.
                        AddTag(sString, "28901", relMktSegment.AllowOneProductStrip)
                    Next
                End If

                If TickRules.Count > 0 Then
                    AddTag(sString, "1205", TickRules.Count)

                    For Each tickRule As FIXTickRule In TickRules
                        AddTag(sString, "28887", tickRule.TickRuleID)
                        AddTag(sString, "1206", tickRule.StartTickPriceRange)
                        AddTag(sString, "1207", tickRule.EndTickPriceRange)
                        AddTag(sString, "1208", tickRule.TickIncrement)
                        AddTag(sString, "32571", tickRule.TickRuleScopes.Count)

                        For Each tickRuleScope As FIXTickRuleScope In tickRule.TickRuleScopes
                            AddTag(sString, "2571", tickRuleScope.TickRuleProductComplex)
                            AddTag(sString, "828", tickRuleScope.TrdType)
                        Next
                    Next
                End If

                If PriceRangeRules.Count > 0 Then
                    AddTag(sString, "2550", PriceRangeRules.Count)

                    For Each priceRangeRule As FIXPriceRangeRule In PriceRangeRules
                        AddTag(sString, "2556", priceRangeRule.PriceRangeRuleID)
                        AddTag(sString, "2555", priceRangeRule.PriceRangeProductComplex)
                        AddTag(sString, "2551", priceRangeRule.StartPriceRange)
                        AddTag(sString, "2552", priceRangeRule.EndPriceRange)
                        AddTag(sString, "2553", priceRangeRule.PriceRangeValue, True)
                        AddTag(sString, "2554", priceRangeRule.PriceRangePercentage, True)
                    Next
                End If

                AddTag(sString, "2559", QuoteSideIndicator)
                AddTag(sString, "28898", QuoteSideModelType, True)
                AddTag(sString, "25217", CheckMarketOrder, True)

                ' As in EurexRDI110, the HHI group is written only when it holds entries. A
                ' message with no intervals goes straight from 25217 to 2557.
                If HHIIntervals.Count > 0 Then
                    AddTag(sString, "25227", HHIIntervals.Count)

                    For Each hhiInterval As FIXHHIInterval In HHIIntervals
                        AddTag(sString, "25228", hhiInterval.HHIIndicator, True)
                        AddTag(sString, "25229", hhiInterval.HHIIntervalEnd, True)
                    Next
                End If

                AddTag(sString, "2557", FastMarketPercentage, True)

                If QuoteSizeRules.Count > 0 Then
                    AddTag(sString, "2558", QuoteSizeRules.Count)

                    For Each quoteSizeRule As FIXQuoteSizeRule In QuoteSizeRules
                        AddTag(sString, "647", quoteSizeRule.MinBidSize, True)
                        AddTag(sString, "648", quoteSizeRule.MinOfferSize, True)
                        AddTag(sString, "2447", quoteSizeRule.FastMarketIndicator, True)
                    Next
                End If

                If FlexRules.Count > 0 Then
                    AddTag(sString, "2560", FlexRules.Count)

                    For Each flexRule As FIXFlexRule In FlexRules
                        AddTag(sString, "2561", flexRule.FlexProductEligibilityComplex)
                        AddTag(sString, "1242", flexRule.FlexProductEligibilityIndicator)
                    Next
                End If

                If AuctionTypeRules.Count > 0 Then
                    AddTag(sString, "2548", AuctionTypeRules.Count)

                    For Each auctionTypeRule As FIXAuctionTypeRule In AuctionTypeRules
                        AddTag(sString, "1803", auctionTypeRule.AuctionType)
                        AddTag(sString, "28874", auctionTypeRule.ClosedBookIndicator)
                        AddTag(sString, "28875", auctionTypeRule.MarketImbalanceIndicator)
                    Next
                End If

                ' DisableOnBookTrading again sits between the auction type group and the match
                ' rules.
                AddTag(sString, "28800", DisableOnBookTrading, True)

                If MatchRules.Count > 0 Then
                    AddTag(sString, "1235", MatchRules.Count)

                    For Each matchRule As FIXMatchRule In MatchRules
                        AddTag(sString, "2569", matchRule.MatchRuleProductComplex)
                        AddTag(sString, "1142", matchRule.MatchAlgorithm)
                        AddTag(sString, "574", matchRule.MatchType, True)
                    Next
                End If

                If Feeds.Count > 0 Then
                    AddTag(sString, "1141", Feeds.Count)

                    For Each marketDataFeed As FIXFeed In Feeds
                        AddTag(sString, "1022", marketDataFeed.MDFeedType)
                        AddTag(sString, "1021", marketDataFeed.MDBookType)
                        AddTag(sString, "264", marketDataFeed.MarketDepth, True)
                        AddTag(sString, "2563", marketDataFeed.MarketDepthTimeInterval, True)
                        AddTag(sString, "2565", marketDataFeed.MDRecoveryTimeInterval, True)
                        AddTag(sString, "2567", marketDataFeed.MDPrimaryFeedLineID)
                        AddTag(sString, "28591", marketDataFeed.MDPrimaryFeedLineSubID)
                        AddTag(sString, "2568", marketDataFeed.MDSecondaryFeedLineID, True)
                        AddTag(sString, "28593", marketDataFeed.MDSecondaryFeedLineSubID, True)
                    Next
                End If

        End Select

        ' Encoding.ASCII turns any character outside the 7-bit range into '?'. A field holding,
        ' for example, an accented letter does not survive the trip to bytes.
        Return Text.Encoding.ASCII.GetBytes(sString.ToString)
    End Function

    ''' <summary>
    ''' Stores one incoming tag value in the matching field or group entry, and returns True if the
    ''' tag belongs to this message or its base. Old and new tag numbers of the same field share one
    ''' case, so a message in any layout fills the same members. A repeated scalar tag keeps only
    ''' its last value, because each assignment overwrites the previous one.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        ' The base class sees every tag first. A tag it accepts never reaches the Select below,
        ' even when a case here lists it.
        If MyBase.ParseTag(piTag, psValue) Then Return True

        Select Case piTag
            ' Plain scalar fields are assigned directly and do not depend on MessageVersion.
            Case 1301
                MarketID = psValue
            Case 1300
                MarketSegmentID = psValue
            Case 75
                TradeDate = psValue
            Case 7703
                MarketSegment = psValue
            Case 1396
                MarketSegmentDesc = psValue
            Case 7177
                MarketSegmentSymbol = psValue
            Case 1325
                ParentMktSegmID = psValue
            Case 15
                Currency = psValue
            ' 2542 comes from the later layouts and 28599 from the oldest one. Both land in
            ' MarketSegmentStatus, so rebuilding under another version writes the other number
            ' with the same value.
            Case 2542, 28599
                MarketSegmentStatus = psValue
            Case 2400
                EffectiveBusinessDate = psValue
            Case 28871
                NextEffectiveBusinessDate = psValue
            ' The same pairing applies here and to FastMarketPercentage: the 2xxx number from
            ' later layouts and the 288xx number from the oldest one.
            Case 2559, 28814
                QuoteSideIndicator = psValue
            Case 2557, 28833
                FastMarketPercentage = psValue
            Case 28898
                QuoteSideModelType = psValue
            Case 561
                RoundLot = psValue
            Case 9543
                USFirmFlag = psValue
            Case 6426
                UnderlyingSecurity = psValue
            Case 5336
                UnderlyingID = psValue
            Case 9939
                UnderlyingLastPx = psValue
            Case 28700
                RefMarketSegmentID = psValue
            ' 309/30309 and 305/30305 cover both underlying ID layouts.
            Case 309, 30309
                UnderlyingSecurityID = psValue
            Case 305, 30305
                UnderlyingSecurityIDSource = psValue
            Case 30308
                UnderlyingSecurityExchange = psValue
            Case 30311
                UnderlyingSymbol = psValue
            Case 31300
                UnderlyingMarketSegmentID = psValue
            Case 28843
                UnderlyingPrevClosePx = psValue

            ' The product complex always goes to the tick rule that GetActive returns for this
            ' tag. For MessageVersion 36 and above it is also stored in the scope that the rule's
            ' own list returns. A 2571 read from a nested layout therefore fills both the
            ' rule-level and the scope-level field.
            Case 2571, 28823
                TickRules.GetActive(piTag).TickRuleProductComplex = psValue
                ' The version check here is the only place in ParseTag where MessageVersion
                ' changes where a value goes.
                If MessageVersion >= 36 Then
                    TickRules.GetActive(piTag).TickRuleScopes.GetActive(piTag).TickRuleProductComplex = psValue
                End If
            Case 28887
                TickRules.GetActive(piTag).TickRuleID = psValue
            ' Trade type exists only inside a tick rule scope. This case reaches through the
            ' active rule to its active scope, whatever the version.
            Case 828
                TickRules.GetActive(piTag).TickRuleScopes.GetActive(piTag).TrdType = psValue
            Case 1206
                TickRules.GetActive(piTag).StartTickPriceRange = psValue
            Case 1207
                TickRules.GetActive(piTag).EndTickPriceRange = psValue
            Case 1208
                TickRules.GetActive(piTag).TickIncrement = psValue

            ' Match rule fields, each stored in the entry that GetActive returns for its tag. 2569
            ' and 28824 both feed the product complex.
            Case 2569, 28824
                MatchRules.GetActive(piTag).MatchRuleProductComplex = psValue
            Case 1142
                MatchRules.GetActive(piTag).MatchAlgorithm = psValue
            Case 574
                MatchRules.GetActive(piTag).MatchType = psValue

            ' Quote size fields. 647 and 648 keep their numbers in every layout, while the fast
            ' market indicator arrives as 2447 or 28828.
            Case 647
                QuoteSizeRules.GetActive(piTag).MinBidSize = psValue
            Case 648
                QuoteSizeRules.GetActive(piTag).MinOfferSize = psValue
            Case 2447, 28828
                QuoteSizeRules.GetActive(piTag).FastMarketIndicator = psValue

            ' Flex rule fields. The product complex arrives as 2561 or 28831, and the indicator is
            ' always 1242.
            Case 2561, 28831
                FlexRules.GetActive(piTag).FlexProductEligibilityComplex = psValue
            Case 1242
                FlexRules.GetActive(piTag).FlexProductEligibilityIndicator = psValue

            ' Feed fields. 1022, 1021, 264, 28591 and 28593 have a single number, and the other
            ' four fields each accept their later and oldest-layout numbers.
            Case 1022
                Feeds.GetActive(piTag).MDFeedType = psValue
            Case 1021
                Feeds.GetActive(piTag).MDBookType = psValue
            Case 264
                Feeds.GetActive(piTag).MarketDepth = psValue
            Case 2563, 28850
                Feeds.GetActive(piTag).MarketDepthTimeInterval = psValue
            Case 2565, 28851
                Feeds.GetActive(piTag).MDRecoveryTimeInterval = psValue
            Case 2567, 28590
                Feeds.GetActive(piTag).MDPrimaryFeedLineID = psValue
            Case 28591
                Feeds.GetActive(piTag).MDPrimaryFeedLineSubID = psValue
            Case 2568, 28592
                Feeds.GetActive(piTag).MDSecondaryFeedLineID = psValue
            Case 28593
                Feeds.GetActive(piTag).MDSecondaryFeedLineSubID = psValue

            ' Price range fields. All six accept both the 255x and 288xx numbers.
            Case 2556, 28806
                PriceRangeRules.GetActive(piTag).PriceRangeRuleID = psValue
            Case 2555, 28810
                PriceRangeRules.GetActive(piTag).PriceRangeProductComplex = psValue
            Case 2551, 28812
                PriceRangeRules.GetActive(piTag).StartPriceRange = psValue
            Case 2552, 28813
                PriceRangeRules.GetActive(piTag).EndPriceRange = psValue
            Case 2553, 28808
                PriceRangeRules.GetActive(piTag).PriceRangeValue = psValue
            Case 2554, 28809
                PriceRangeRules.GetActive(piTag).PriceRangePercentage = psValue

            Case 28847
                MarketSegmentPoolType = psValue

            ' Instrument scope fields use one set of numbers in every layout.
            Case 1535
                InstrumentScopes.GetActive(piTag).InstrumentScopeOperator = psValue
            Case 1547
                InstrumentScopes.GetActive(piTag).InstrumentScopeSecurityType = psValue
            Case 1548
                InstrumentScopes.GetActive(piTag).InstrumentScopeSecuritySubType = psValue

            ' Related segment fields. 28901 appears only in EurexRDI110 and later output but is
            ' accepted from any input.
            Case 2546, 28845
                RelatedMarketSegments.GetActive(piTag).RelatedMarketSegmentID = psValue
            Case 2547, 28846
                RelatedMarketSegments.GetActive(piTag).MarketSegmentRelationship = psValue
            Case 28901
                RelatedMarketSegments.GetActive(piTag).AllowOneProductStrip = psValue
            Case 2543
                MarketSegmentType = psValue
            Case 2544
                MarketSegmentSubType = psValue
            Case 25144
                DecaySplit = psValue

            ' Auction type fields use one set of numbers in every layout that carries the group.
            Case 1803
                AuctionTypeRules.GetActive(piTag).AuctionType = psValue
            Case 28874
                AuctionTypeRules.GetActive(piTag).ClosedBookIndicator = psValue
            Case 28875
                AuctionTypeRules.GetActive(piTag).MarketImbalanceIndicator = psValue

            Case 28878
                SettlBusinessDays = psValue
            Case 31629
                NegotiationDuration = psValue
            Case 39543
                USApproval = psValue
            Case 30126
                MaxOffsetRFQExpireTime = psValue
            Case 30168
                OffsetSTPEffectiveTime = psValue
            Case 25217
                CheckMarketOrder = psValue
            Case 28798
                TslMarketGroupID = psValue
            Case 28799
                TslMarketGroup = psValue
            Case 28800
                DisableOnBookTrading = psValue
            Case 28903
                IndependentSystemOperator = psValue
            Case 283
                LocationID = psValue
            Case 6958
                ProductType = psValue
            Case 28902
                PowerProductClass = psValue
            Case 30996
                PowerUnitOfMeasure = psValue

            ' HHI interval fields, stored like the other group entries through GetActive.
            Case 25228
                HHIIntervals.GetActive(piTag).HHIIndicator = psValue
            Case 25229
                HHIIntervals.GetActive(piTag).HHIIntervalEnd = psValue

            Case 31626
                CrossMatchInstructionDefault = psValue
            Case 28916
                MaxDiffExpMonths = psValue

            ' Group count tags are accepted and discarded. The lists grow through GetActive as
            ' entry fields arrive, and BuildMessageBytes writes counts from each list's own Count.
            ' An incoming 1205=3 is only consumed, and the output count reflects the entries
            ' actually held. 1140 and 28804 are consumed here as well, though no branch writes
            ' them.
            Case 1140, 1141, 1205, 1235, 1656, 2545, 2548, 2550, 2558, 2560,
                 25227, 28804, 28805, 28829, 28830, 28844, 32571

            ' An unknown tag returns False without touching any field, and the caller decides what
            ' to do with it.
            Case Else
                Return False
        End Select

        ' Every case above that assigns a value, and the count tag case, ends up here.
        Return True
    End Function

    ''' <summary>
    ''' Builds an XML element named after the message type. It carries the base attributes, one
    ''' attribute per scalar field, and one child per group entry, each made by that entry's own
    ''' AddMessageXML. Unlike BuildMessageBytes there is no version switch: every field and group is
    ''' written, so the XML also shows values that the chosen tag layout leaves out.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXML As New XmlDocument
        ' The root element takes MessageType.ToString as its name and has no namespace.
        Dim oNode = oXML.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXML.AppendChild(oNode)

        ' Base attributes go on the root element before this class's own attributes.
        SaveBaseAttributes(oNode)
        ' These early attributes pass False as the last SaveAttribute argument. The attributes
        ' from EffectiveBusinessDate on pass nothing, so the two runs may be saved differently.
        XMLUtil.SaveAttribute(oNode, "MarketID", MarketID, False)
        XMLUtil.SaveAttribute(oNode, "MarketSegmentID", MarketSegmentID, False)
        XMLUtil.SaveAttribute(oNode, "TradeDate", TradeDate, False)
        XMLUtil.SaveAttribute(oNode, "MarketSegment", MarketSegment, False)
        XMLUtil.SaveAttribute(oNode, "MarketSegmentDesc", MarketSegmentDesc, False)
        XMLUtil.SaveAttribute(oNode, "MarketSegmentSymbol", MarketSegmentSymbol, False)
        XMLUtil.SaveAttribute(oNode, "ParentMktSegmID", ParentMktSegmID, False)
        XMLUtil.SaveAttribute(oNode, "Currency", Currency, False)
        XMLUtil.SaveAttribute(oNode, "MarketSegmentStatus", MarketSegmentStatus, False)
        XMLUtil.SaveAttribute(oNode, "USFirmFlag", USFirmFlag, False)
        XMLUtil.SaveAttribute(oNode, "UnderlyingSecurity", UnderlyingSecurity, False)
        XMLUtil.SaveAttribute(oNode, "UnderlyingID", UnderlyingID, False)
        XMLUtil.SaveAttribute(oNode, "UnderlyingLastPx", UnderlyingLastPx, False)
        XMLUtil.SaveAttribute(oNode, "RefMarketSegmentID", RefMarketSegmentID, False)
        XMLUtil.SaveAttribute(oNode, "QuoteSideIndicator", QuoteSideIndicator, False)
        XMLUtil.SaveAttribute(oNode, "FastMarketPercentage", FastMarketPercentage, False)
        XMLUtil.SaveAttribute(oNode, "QuoteSideModelType", QuoteSideModelType, False)
        XMLUtil.SaveAttribute(oNode, "RoundLot", RoundLot, False)
        XMLUtil.SaveAttribute(oNode, "UnderlyingSecurityExchange", UnderlyingSecurityExchange, False)
        XMLUtil.SaveAttribute(oNode, "UnderlyingSymbol", UnderlyingSymbol, False)
        XMLUtil.SaveAttribute(oNode, "UnderlyingMarketSegmentID", UnderlyingMarketSegmentID, False)
        XMLUtil.SaveAttribute(oNode, "UnderlyingSecurityID", UnderlyingSecurityID, False)
        XMLUtil.SaveAttribute(oNode, "UnderlyingSecurityIDSource", UnderlyingSecurityIDSource, False)
        XMLUtil.SaveAttribute(oNode, "UnderlyingPrevClosePx", UnderlyingPrevClosePx, False)
        XMLUtil.SaveAttribute(oNode, "MarketSegmentPoolType", MarketSegmentPoolType, False)
        ' From here on the attributes are saved with SaveAttribute's own default for the last
        ' argument, not an explicit False.
        XMLUtil.SaveAttribute(oNode, "EffectiveBusinessDate", EffectiveBusinessDate)
        XMLUtil.SaveAttribute(oNode, "NextEffectiveBusinessDate", NextEffectiveBusinessDate)
        XMLUtil.SaveAttribute(oNode, "MarketSegmentType", MarketSegmentType)
        XMLUtil.SaveAttribute(oNode, "MarketSegmentSubType", MarketSegmentSubType)
        XMLUtil.SaveAttribute(oNode, "SettlBusinessDays", SettlBusinessDays)
        XMLUtil.SaveAttribute(oNode, "DecaySplit", DecaySplit)
        XMLUtil.SaveAttribute(oNode, "NegotiationDuration", NegotiationDuration)
        XMLUtil.SaveAttribute(oNode, "USApproval", USApproval)
        XMLUtil.SaveAttribute(oNode, "MaxOffsetRFQExpireTime", MaxOffsetRFQExpireTime)
        XMLUtil.SaveAttribute(oNode, "OffsetSTPEffectiveTime", OffsetSTPEffectiveTime)
        XMLUtil.SaveAttribute(oNode, "RoundLot", RoundLot)
        XMLUtil.SaveAttribute(oNode, "CheckMarketOrder", CheckMarketOrder)
        XMLUtil.SaveAttribute(oNode, "TslMarketGroupID", TslMarketGroupID)
        XMLUtil.SaveAttribute(oNode, "TslMarketGroup", TslMarketGroup)
        XMLUtil.SaveAttribute(oNode, "DisableOnBookTrading", DisableOnBookTrading)
        XMLUtil.SaveAttribute(oNode, "IndependentSystemOperator", IndependentSystemOperator)
        XMLUtil.SaveAttribute(oNode, "LocationID", LocationID)
        XMLUtil.SaveAttribute(oNode, "ProductType", ProductType)
        XMLUtil.SaveAttribute(oNode, "PowerProductClass", PowerProductClass)
        XMLUtil.SaveAttribute(oNode, "PowerUnitOfMeasure", PowerUnitOfMeasure)
        ' The attribute name is CrossMatchInstruction, not the field name
        ' CrossMatchInstructionDefault. Code that reads this XML must look for that name.
        XMLUtil.SaveAttribute(oNode, "CrossMatchInstruction", CrossMatchInstructionDefault)
        XMLUtil.SaveAttribute(oNode, "MaxDiffExpMonths", MaxDiffExpMonths)

        ' Group entries become children of the root in a fixed order: instrument scopes, related
        ' segments, tick, match, quote size, flex, feeds, price range, auction type, HHI
        ' intervals. This order is independent of the tag layout used for the bytes.
        For Each instrScope As FIXInstrumentScope In InstrumentScopes
            instrScope.AddMessageXML(oNode)
        Next

        For Each relMktSegment As FIXRelatedMarketSegment In RelatedMarketSegments
            relMktSegment.AddMessageXML(oNode)
        Next

        For Each tickRule As FIXTickRule In TickRules
            tickRule.AddMessageXML(oNode)
        Next

        For Each matchRule As FIXMatchRule In MatchRules
            matchRule.AddMessageXML(oNode)
        Next

        For Each quoteSizeRule As FIXQuoteSizeRule In QuoteSizeRules
            quoteSizeRule.AddMessageXML(oNode)
        Next

        For Each flexRule As FIXFlexRule In FlexRules
            flexRule.AddMessageXML(oNode)
        Next

        For Each marketDataFeed As FIXFeed In Feeds
            marketDataFeed.AddMessageXML(oNode)
        Next

        ' The loop variable is named feed but holds price range rules. The same name is reused for
        ' the auction type loop below.
        For Each feed As FIXPriceRangeRule In PriceRangeRules
            feed.AddMessageXML(oNode)
        Next

        For Each feed As FIXAuctionTypeRule In AuctionTypeRules
            feed.AddMessageXML(oNode)
        Next

        ' HHI intervals are written even for versions whose tag layout leaves them out, because
        ' this method has no version check.
        For Each interval As FIXHHIInterval In HHIIntervals
            interval.AddMessageXML(oNode)
        Next

        ' Only the root element's markup is returned. The XmlDocument serves just to create the
        ' nodes, and no XML declaration is added.
        Return oNode.OuterXml
    End Function

End Class
