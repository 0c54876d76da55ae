' Holds one market-definition record as a set of raw string fields plus ten repeating groups, and
' converts it between FIX tag=value text, ASCII bytes and XML. ParseTag gets each tag only after
' the base class declines it, and maps older and newer tag numbers onto the same member, so
' messages of any supported version fill one shape. Values that belong to repeating groups go to
' whatever element GroupList.GetActive returns. BuildMessageBytes works the other way: it picks by
' MessageVersion which tags, tag numbers and group order follow the base portion. BuildMessageXML
' writes every field no matter the version, and InitMessageData resets all fields and lists, which
' the other methods rely on.
Imports System.Linq
Imports System.Text
Imports System.Xml
Imports T4.Utility

''' <summary>
''' Both constructors fix the message type to FIXMarketDefinition and the category to Depth.
''' Everything beyond the base portion is decided by the three overrides, so a new tag needs a
''' field, an InitMessageData reset, a ParseTag case, an AddTag call in each layout that should
''' carry it, and an XML attribute.
''' </summary>
Public Class MsgFIXMarketDefinition : Inherits MsgFIXBase

    ''' <summary>
    ''' Builds an empty message of this type. The layout BuildMessageBytes later chooses depends
    ''' only on the MessageVersion the base class holds, not on anything set here.
    ''' </summary>
    Public Sub New()
        MyBase.new(MessageType.FIXMarketDefinition, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Passes the version and raw bytes to the base constructor together with this message's type
    ''' and category. What happens to pbData is decided in the base class, not here.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXMarketDefinition, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Scalar fields are kept as the exact strings parsed from the wire. No numeric, date or price
    ''' conversion happens in this class, so whatever text arrived is what BuildMessageBytes and
    ''' BuildMessageXML write back. The trailing numbers name a tag each field is read from. Several
    ''' fields are also read from a second number, or written under a different one depending on the
    ''' layout chosen in BuildMessageBytes.
    ''' </summary>
    Public MarketID As String '1301
    Public MarketSegmentID As String '1300
    ''' <summary>
    ''' Read from tag 75 but written only by the EurexRDI and EurexRDI25 byte layouts. From
    ''' EurexRDI40 on, that position carries EffectiveBusinessDate (2400) and
    ''' NextEffectiveBusinessDate (28871), so TradeDate is not emitted under those versions.
    ''' </summary>
    Public TradeDate As String '75
    Public MarketSegment As String '7703
    Public MarketSegmentDesc As String ' 1396
    Public MarketSegmentSymbol As String ' 7177
    Public ParentMktSegmID As String ' 1325
    Public Currency As String '15
    ''' <summary>
    ''' ParseTag fills this from 2542 or 28599. The EurexRDI and EurexRDI25 layouts write it as
    ''' 28599, and every later layout writes it as 2542. So the same value read from an old message
    ''' comes out under the newer number when built with a newer version.
    ''' </summary>
    Public MarketSegmentStatus As String ' 2542
    ''' <summary>
    ''' Written as 9543 by every layout up to EurexRDI71. From EurexRDI80 on, USApproval (39543)
    ''' takes this place in the tag order and this field is no longer emitted, though XML output
    ''' still carries it.
    ''' </summary>
    Public USFirmFlag As String '9543
    ''' <summary>
    ''' UnderlyingSecurity, UnderlyingID and UnderlyingLastPx are emitted only by the EurexRDI and
    ''' EurexRDI25 byte layouts. BuildMessageXML saves them for every version.
    ''' </summary>
    Public UnderlyingSecurity As String '6426
    Public UnderlyingID As String '5336
    Public UnderlyingLastPx As String '9939
    ''' <summary>
    ''' Tag 28700 is written only by the EurexRDI and EurexRDI25 layouts, right after
    ''' UnderlyingPrevClosePx and before the quote-side values.
    ''' </summary>
    Public RefMarketSegmentID As String '28700
    ''' <summary>
    ''' Read from 2559 or 28814. The two oldest layouts write 28814 among the scalars, before any
    ''' group. From EurexRDI40 on it is written as 2559 after the price range rules and just before
    ''' the quote size group.
    ''' </summary>
    Public QuoteSideIndicator As String '2559
    ''' <summary>
    ''' Read from 2557 or 28833. It is written as 28833 in the two oldest layouts and as 2557
    ''' afterwards, always following QuoteSideIndicator, and from EurexRDI61 on also following
    ''' QuoteSideModelType.
    ''' </summary>
    Public FastMarketPercentage As String '2557
    ''' <summary>
    ''' Emitted as 28898 only from EurexRDI61 on, placed between QuoteSideIndicator and
    ''' FastMarketPercentage (and before CheckMarketOrder in EurexRDI100).
    ''' </summary>
    Public QuoteSideModelType As String '28898
    ''' <summary>
    ''' Read from tag 561. Written only by the EurexRDI90/91 and EurexRDI100 layouts, as the last
    ''' scalar before the instrument scope group.
    ''' </summary>
    Public RoundLot As String
    Public UnderlyingSecurityExchange As String '30308
    Public UnderlyingSymbol As String ' 30311
    ''' <summary>
    ''' Read from tag 31300 and emitted only by the EurexRDI90/91 and EurexRDI100 layouts, between
    ''' UnderlyingSymbol and UnderlyingSecurityID.
    ''' </summary>
    Public UnderlyingMarketSegmentID As String
    ''' <summary>
    ''' Read from either 309 or 30309. Layouts up to EurexRDI80/81 write 30309, and EurexRDI90
    ''' onward write 309. So a value read as 30309 from an older message is emitted as 309 when the
    ''' message is built under a 90-series or 100 version.
    ''' </summary>
    Public UnderlyingSecurityID As String ' 30309
    ''' <summary>
    ''' Same split as UnderlyingSecurityID: it is read from 305 or 30305, written as 30305 up to
    ''' EurexRDI80/81, and as 305 from EurexRDI90 on.
    ''' </summary>
    Public UnderlyingSecurityIDSource As String ' 30305
    Public UnderlyingPrevClosePx As String '28843

    ''' <summary>
    ''' Repeating groups. Each is written as a count tag taken from the list's Count, then the
    ''' members of every element in list order. The whole group, count included, is left out when
    ''' the list is empty. ParseTag fills these lists one member tag at a time through GetActive and
    ''' does not store the incoming count tags. From EurexRDI71 on, each tick rule also carries its
    ''' own TickRuleScopes list, which holds TickRuleProductComplex and TrdType. Earlier layouts
    ''' write TickRuleProductComplex on the rule itself.
    ''' </summary>
    Public TickRules As GroupList(Of FIXTickRule)
    ''' <summary>
    ''' The count tag is 1235 in every layout. The product-complex member is 28824 in the two oldest
    ''' layouts and 2569 afterwards. In the oldest layout this group comes before quote sizes; from
    ''' EurexRDI40 on it moves near the end, after the auction types.
    ''' </summary>
    Public MatchRules As GroupList(Of FIXMatchRule)
    ''' <summary>
    ''' The count tag is 28829 with FastMarketIndicator as 28828 in the two oldest layouts. Later it
    ''' is 2558 with 2447. MinBidSize (647) and MinOfferSize (648) keep their numbers in every
    ''' layout.
    ''' </summary>
    Public QuoteSizeRules As GroupList(Of FIXQuoteSizeRule)
    ''' <summary>
    ''' The count and product-complex tags are 28830/28831 in the two oldest layouts and 2560/2561
    ''' afterwards. FlexProductEligibilityIndicator stays 1242.
    ''' </summary>
    Public FlexRules As GroupList(Of FIXFlexRule)
    ''' <summary>
    ''' The count tag 1141 is shared by all layouts. Within each feed, MarketDepthTimeInterval moves
    ''' from 28850 to 2563, MDRecoveryTimeInterval from 28851 to 2565, and the primary and secondary
    ''' line IDs from 28590/28592 to 2567/2568 from EurexRDI40 on. The two sub-ID tags 28591 and
    ''' 28593 never change.
    ''' </summary>
    Public Feeds As GroupList(Of FIXFeed)
    ''' <summary>
    ''' The two oldest layouts use count 28805 with members 28806, 28810, 28812, 28813, 28808 and
    ''' 28809. Later layouts use 2550 with 2556, 2555, 2551, 2552, 2553 and 2554, in the same member
    ''' order. Each old and new pair is accepted by ParseTag.
    ''' </summary>
    Public PriceRangeRules As GroupList(Of FIXPriceRangeRule)
    ''' <summary>
    ''' Written only from EurexRDI40 on, under count 2548, with 1803, 28874 and 28875 per element.
    ''' The oldest layouts never emit this group, even when it has elements.
    ''' </summary>
    Public AuctionTypeRules As GroupList(Of FIXAuctionTypeRule)
    ''' <summary>
    ''' Tag 28847 is written only by the EurexRDI and EurexRDI25 layouts, as the last scalar before
    ''' the groups.
    ''' </summary>
    Public MarketSegmentPoolType As String '28847
    Public InstrumentScopes As GroupList(Of FIXInstrumentScope)
    ''' <summary>
    ''' The count and member tags are 28844/28845/28846 in the two oldest layouts and 2545/2546/2547
    ''' afterwards. ParseTag accepts both member pairs.
    ''' </summary>
    Public RelatedMarketSegments As GroupList(Of FIXRelatedMarketSegment)

    ''' <summary>
    ''' EffectiveBusinessDate and NextEffectiveBusinessDate are emitted only from EurexRDI40 on,
    ''' directly after MarketSegmentID.
    ''' </summary>
    Public EffectiveBusinessDate As String '2400
    Public NextEffectiveBusinessDate As String ' 28871
    ''' <summary>
    ''' MarketSegmentType (2543) and MarketSegmentSubType (2544) first appear in the EurexRDI40
    ''' layout and follow the US flag or approval tag in every later one.
    ''' </summary>
    Public MarketSegmentType As String ' 2543
    Public MarketSegmentSubType As String ' 2544
    ''' <summary>
    ''' Read from tag 28878 and emitted only by the EurexRDI40 layout, between the auction type
    ''' group and the match rule group. The 2591 in the trailing comment is not a tag ParseTag
    ''' handles.
    ''' </summary>
    Public SettlBusinessDays As String '2591

    ''' <summary>
    ''' Written from EurexRDI61 on, directly after MarketSegmentSubType.
    ''' </summary>
    Public DecaySplit As String '25144

    ''' <summary>
    ''' NegotiationDuration (31629), MaxOffsetRFQExpireTime (30126) and OffsetSTPEffectiveTime
    ''' (30168) are emitted only from EurexRDI80 on. The first follows PartitionID, and the other
    ''' two follow DecaySplit.
    ''' </summary>
    Public NegotiationDuration As String
    ''' <summary>
    ''' From EurexRDI80 on this takes the slot USFirmFlag held in earlier layouts, between
    ''' ParentMktSegmID and MarketSegmentType.
    ''' </summary>
    Public USApproval As String '39543
    Public MaxOffsetRFQExpireTime As String
    Public OffsetSTPEffectiveTime As String
    ''' <summary>
    ''' Emitted only by EurexRDI100, between QuoteSideModelType and FastMarketPercentage.
    ''' </summary>
    Public CheckMarketOrder As String '25217


    ''' <summary>
    ''' Resets the message to an empty state. The base fields go first, then every scalar becomes an
    ''' empty string and every group a new empty GroupList. BuildMessageBytes, ParseTag and
    ''' BuildMessageXML read .Count, loop with For Each and call GetActive on these lists without
    ''' checking for Nothing. A list that was never assigned here would throw a
    ''' NullReferenceException in those methods.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' The base reset runs before this class's fields are touched, so anything it does leaves
        ' these members as set below.
        MyBase.BaseInitMessageData()
        Me.MarketID = ""
        Me.MarketSegmentID = ""
        Me.TradeDate = ""
        Me.MarketSegment = ""
        Me.MarketSegmentDesc = ""
        Me.MarketSegmentSymbol = ""
        Me.ParentMktSegmID = ""
        Me.Currency = ""
        Me.MarketSegmentStatus = ""
        Me.USFirmFlag = ""
        Me.UnderlyingSecurity = ""
        Me.UnderlyingID = ""
        Me.UnderlyingLastPx = ""
        Me.RefMarketSegmentID = ""
        Me.QuoteSideIndicator = ""
        Me.FastMarketPercentage = ""
        Me.QuoteSideModelType = ""
        Me.RoundLot = ""
        Me.UnderlyingSecurityExchange = ""
        Me.UnderlyingMarketSegmentID = ""
        Me.UnderlyingSymbol = ""
        Me.UnderlyingSecurityID = ""
        Me.UnderlyingSecurityIDSource = ""
        Me.UnderlyingPrevClosePx = ""

        ' Each assignment replaces the previous list, so a second call discards group elements
        ' collected by earlier parsing rather than appending to them.
        Me.TickRules = New GroupList(Of FIXTickRule)()
        Me.MatchRules = New GroupList(Of FIXMatchRule)()
        Me.QuoteSizeRules = New GroupList(Of FIXQuoteSizeRule)()
        Me.FlexRules = New GroupList(Of FIXFlexRule)()
        Me.Feeds = New GroupList(Of FIXFeed)()
        Me.PriceRangeRules = New GroupList(Of FIXPriceRangeRule)()
        Me.AuctionTypeRules = New GroupList(Of FIXAuctionTypeRule)()
        Me.MarketSegmentPoolType = ""
        Me.InstrumentScopes = New GroupList(Of FIXInstrumentScope)()
        Me.RelatedMarketSegments = New GroupList(Of FIXRelatedMarketSegment)()

        Me.EffectiveBusinessDate = ""
        Me.NextEffectiveBusinessDate = ""
        Me.MarketSegmentType = ""
        Me.MarketSegmentSubType = ""
        Me.SettlBusinessDays = ""
        Me.DecaySplit = ""

        Me.NegotiationDuration = ""
        Me.USApproval = ""
        Me.MaxOffsetRFQExpireTime = ""
        Me.OffsetSTPEffectiveTime = ""
        Me.RoundLot = ""
        Me.CheckMarketOrder = ""

    End Sub

    ''' <summary>
    ''' Serializes the message as FIX text and returns it as ASCII bytes. The base portion is
    ''' appended first. Then one Select Case branch, chosen by MessageVersion, appends the scalars
    ''' and groups for that layout. The branches share most of their code but differ in tag numbers,
    ''' in which fields exist and in where QuoteSideIndicator and some groups fall. A change to one
    ''' layout must be copied into every branch that should carry it.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oSB As New StringBuilder()
        ' The base portion always comes first, ahead of every tag written below, whatever the
        ' version.
        oSB.Append(MyBase.BaseBuildMessage)

        Select Case CType(Me.MessageVersion, FIXUtil.FixMessageVersion)

            ' The oldest layout, shared by EurexRDI and EurexRDI25. It carries TradeDate, the
            ' UnderlyingSecurity/UnderlyingID/UnderlyingLastPx trio, RefMarketSegmentID and
            ' MarketSegmentPoolType, and uses the 28xxx numbers for status, quote side and several
            ' group tags. All scalars come before any group, and there is no auction type group.
            Case FIXUtil.FixMessageVersion.EurexRDI, FIXUtil.FixMessageVersion.EurexRDI25
                ' Calls pass False as a fourth argument on some tags and omit it on others. What
                ' that argument changes is decided inside AddTag, so keep each call's form when
                ' moving or copying a line between layouts.
                AddTag(oSB, "1301", Me.MarketID, False)
                AddTag(oSB, "1300", Me.MarketSegmentID, False)
                AddTag(oSB, "75", Me.TradeDate, False)
                AddTag(oSB, "7703", Me.MarketSegment, False)
                AddTag(oSB, "1396", Me.MarketSegmentDesc, False)
                AddTag(oSB, "7177", Me.MarketSegmentSymbol, False)
                AddTag(oSB, "1325", Me.ParentMktSegmID, False)
                AddTag(oSB, "15", Me.Currency, False)
                AddTag(oSB, "28599", Me.MarketSegmentStatus, False)
                AddTag(oSB, "9543", Me.USFirmFlag, False)
                AddTag(oSB, "6426", Me.UnderlyingSecurity)
                AddTag(oSB, "5336", Me.UnderlyingID)
                AddTag(oSB, "9939", Me.UnderlyingLastPx)
                AddTag(oSB, "30308", Me.UnderlyingSecurityExchange)
                AddTag(oSB, "30311", Me.UnderlyingSymbol)
                AddTag(oSB, "30309", Me.UnderlyingSecurityID)
                AddTag(oSB, "30305", Me.UnderlyingSecurityIDSource)
                AddTag(oSB, "28843", Me.UnderlyingPrevClosePx)
                AddTag(oSB, "28700", Me.RefMarketSegmentID)
                AddTag(oSB, "28814", Me.QuoteSideIndicator, False)
                AddTag(oSB, "28833", Me.FastMarketPercentage)
                AddTag(oSB, "28847", Me.MarketSegmentPoolType)

                ' A group is written only when its list has elements, as the count first and then
                ' each element's members in order. For example, two instrument scopes give 1656=2,
                ' then 1535, 1547 and 1548 for the first scope, then the same three for the
                ' second.
                If Me.InstrumentScopes.Count > 0 Then
                    AddTag(oSB, "1656", Me.InstrumentScopes.Count, False)
                    For Each oGroup As FIXInstrumentScope In Me.InstrumentScopes
                        AddTag(oSB, "1535", oGroup.InstrumentScopeOperator, False)
                        AddTag(oSB, "1547", oGroup.InstrumentScopeSecurityType, False)
                        AddTag(oSB, "1548", oGroup.InstrumentScopeSecuritySubType, False)
                    Next
                End If
                If Me.RelatedMarketSegments.Count > 0 Then
                    AddTag(oSB, "28844", Me.RelatedMarketSegments.Count, False)
                    For Each oGroup As FIXRelatedMarketSegment In Me.RelatedMarketSegments
                        AddTag(oSB, "28845", oGroup.RelatedMarketSegmentID, False)
                        AddTag(oSB, "28846", oGroup.MarketSegmentRelationship, False)
                    Next
                End If
                ' In this layout a tick rule carries its product complex as 28823 on the rule
                ' itself, and no TickRuleID is written.
                If Me.TickRules.Count > 0 Then
                    AddTag(oSB, "1205", Me.TickRules.Count, False)
                    For Each oGroup As FIXTickRule In Me.TickRules
                        AddTag(oSB, "28823", oGroup.TickRuleProductComplex, False)
                        AddTag(oSB, "1206", oGroup.StartTickPriceRange, False)
                        AddTag(oSB, "1207", oGroup.EndTickPriceRange, False)
                        AddTag(oSB, "1208", oGroup.TickIncrement, False)
                    Next
                End If

                ' The match rule group comes right after tick rules here. From EurexRDI40 on it
                ' moves after the auction type group.
                If Me.MatchRules.Count > 0 Then
                    AddTag(oSB, "1235", Me.MatchRules.Count, False)
                    For Each oGroup As FIXMatchRule In Me.MatchRules
                        AddTag(oSB, "28824", oGroup.MatchRuleProductComplex, False)
                        AddTag(oSB, "1142", oGroup.MatchAlgorithm, False)
                        AddTag(oSB, "574", oGroup.MatchType)
                    Next
                End If

                ' This layout uses the 28829/28828 numbers for the quote size count and
                ' FastMarketIndicator.
                If Me.QuoteSizeRules.Count > 0 Then
                    AddTag(oSB, "28829", Me.QuoteSizeRules.Count, False)
                    For Each oGroup As FIXQuoteSizeRule In Me.QuoteSizeRules
                        AddTag(oSB, "647", oGroup.MinBidSize)
                        AddTag(oSB, "648", oGroup.MinOfferSize)
                        AddTag(oSB, "28828", oGroup.FastMarketIndicator)
                    Next
                End If

                If Me.FlexRules.Count > 0 Then
                    AddTag(oSB, "28830", Me.FlexRules.Count, False)
                    For Each oGroup As FIXFlexRule In Me.FlexRules
                        AddTag(oSB, "28831", oGroup.FlexProductEligibilityComplex, False)
                        AddTag(oSB, "1242", oGroup.FlexProductEligibilityIndicator, False)
                    Next
                End If

                ' Every feed member is written in this fixed order. The time-interval and line-ID
                ' tags use the 28xxx numbers that later layouts replace.
                If Me.Feeds.Count > 0 Then
                    AddTag(oSB, "1141", Me.Feeds.Count, False)
                    For Each oGroup As FIXFeed In Me.Feeds
                        AddTag(oSB, "1022", oGroup.MDFeedType, False)
                        AddTag(oSB, "1021", oGroup.MDBookType, False)
                        AddTag(oSB, "264", oGroup.MarketDepth)
                        AddTag(oSB, "28850", oGroup.MarketDepthTimeInterval)
                        AddTag(oSB, "28851", oGroup.MDRecoveryTimeInterval)
                        AddTag(oSB, "28590", oGroup.MDPrimaryFeedLineID, False)
                        AddTag(oSB, "28591", oGroup.MDPrimaryFeedLineSubID, False)
                        AddTag(oSB, "28592", oGroup.MDSecondaryFeedLineID)
                        AddTag(oSB, "28593", oGroup.MDSecondaryFeedLineSubID)
                    Next
                End If
                ' Price range rules close this layout, using the 28805 count and 288xx member
                ' numbers.
                If Me.PriceRangeRules.Count > 0 Then
                    AddTag(oSB, "28805", Me.PriceRangeRules.Count, False)
                    For Each oGroup As FIXPriceRangeRule In Me.PriceRangeRules
                        AddTag(oSB, "28806", oGroup.PriceRangeRuleID, False)
                        AddTag(oSB, "28810", oGroup.PriceRangeProductComplex, False)
                        AddTag(oSB, "28812", oGroup.StartPriceRange, False)
                        AddTag(oSB, "28813", oGroup.EndPriceRange, False)
                        AddTag(oSB, "28808", oGroup.PriceRangeValue)
                        AddTag(oSB, "28809", oGroup.PriceRangePercentage)
                    Next
                End If

            ' The EurexRDI40 layout. It drops TradeDate, the UnderlyingSecurity trio,
            ' RefMarketSegmentID and MarketSegmentPoolType. It adds the two business dates,
            ' PartitionID, MarketSegmentType/SubType, the auction type group and
            ' SettlBusinessDays. QuoteSideIndicator and FastMarketPercentage now come after the
            ' price range rules, and match rules and feeds come last.
            Case FIXUtil.FixMessageVersion.EurexRDI40
                AddTag(oSB, "1301", Me.MarketID, False)
                AddTag(oSB, "1300", Me.MarketSegmentID, False)
                AddTag(oSB, "2400", Me.EffectiveBusinessDate, False)
                AddTag(oSB, "28871", Me.NextEffectiveBusinessDate, False)
                AddTag(oSB, "7703", Me.MarketSegment, False)
                AddTag(oSB, "15", Me.Currency, False)
                AddTag(oSB, "2542", Me.MarketSegmentStatus, False)
                ' PartitionID is not declared in this class and is written from the inherited
                ' member. ParseTag has no case for 5948, so reading it is left to the base
                ' ParseTag.
                AddTag(oSB, "5948", Me.PartitionID, False)
                AddTag(oSB, "1396", Me.MarketSegmentDesc, False)
                AddTag(oSB, "7177", Me.MarketSegmentSymbol, False)
                AddTag(oSB, "1325", Me.ParentMktSegmID, False)
                AddTag(oSB, "9543", Me.USFirmFlag, False)
                AddTag(oSB, "2543", Me.MarketSegmentType, False)
                AddTag(oSB, "2544", Me.MarketSegmentSubType, False)
                AddTag(oSB, "30308", Me.UnderlyingSecurityExchange)
                AddTag(oSB, "30311", Me.UnderlyingSymbol)
                AddTag(oSB, "30309", Me.UnderlyingSecurityID)
                AddTag(oSB, "30305", Me.UnderlyingSecurityIDSource)
                AddTag(oSB, "28843", Me.UnderlyingPrevClosePx)

                If Me.InstrumentScopes.Count > 0 Then
                    AddTag(oSB, "1656", Me.InstrumentScopes.Count, False)
                    For Each oGroup As FIXInstrumentScope In Me.InstrumentScopes
                        AddTag(oSB, "1535", oGroup.InstrumentScopeOperator, False)
                        AddTag(oSB, "1547", oGroup.InstrumentScopeSecurityType, False)
                        AddTag(oSB, "1548", oGroup.InstrumentScopeSecuritySubType, False)
                    Next
                End If

                If Me.RelatedMarketSegments.Count > 0 Then
                    ' Related market segments switch from the 28844-series to 2545/2546/2547 here,
                    ' and keep those numbers in every later layout.
                    AddTag(oSB, "2545", Me.RelatedMarketSegments.Count, False)
                    For Each oGroup As FIXRelatedMarketSegment In Me.RelatedMarketSegments
                        AddTag(oSB, "2546", oGroup.RelatedMarketSegmentID, False)
                        AddTag(oSB, "2547", oGroup.MarketSegmentRelationship, False)
                    Next
                End If

                If Me.TickRules.Count > 0 Then
                    AddTag(oSB, "1205", Me.TickRules.Count, False)
                    For Each oGroup As FIXTickRule In Me.TickRules
                        ' Tick rules now start with TickRuleID (28887), and the product complex is
                        ' written as 2571 on the rule.
                        AddTag(oSB, "28887", oGroup.TickRuleID, False)
                        AddTag(oSB, "2571", oGroup.TickRuleProductComplex, False)
                        AddTag(oSB, "1206", oGroup.StartTickPriceRange, False)
                        AddTag(oSB, "1207", oGroup.EndTickPriceRange, False)
                        AddTag(oSB, "1208", oGroup.TickIncrement, False)
                    Next
                End If

                If Me.PriceRangeRules.Count > 0 Then
                    AddTag(oSB, "2550", Me.PriceRangeRules.Count, False)
                    For Each oGroup As FIXPriceRangeRule In Me.PriceRangeRules
                        AddTag(oSB, "2556", oGroup.PriceRangeRuleID, False)
                        AddTag(oSB, "2555", oGroup.PriceRangeProductComplex, False)
                        AddTag(oSB, "2551", oGroup.StartPriceRange, False)
                        AddTag(oSB, "2552", oGroup.EndPriceRange, False)
                        AddTag(oSB, "2553", oGroup.PriceRangeValue)
                        AddTag(oSB, "2554", oGroup.PriceRangePercentage)
                    Next
                End If

                ' In this and every later layout the quote-side scalars sit between the price
                ' range group and the quote size group rather than among the leading scalars.
                AddTag(oSB, "2559", Me.QuoteSideIndicator, False)
                AddTag(oSB, "2557", Me.FastMarketPercentage)

                If Me.QuoteSizeRules.Count > 0 Then
                    AddTag(oSB, "2558", Me.QuoteSizeRules.Count, False)
                    For Each oGroup As FIXQuoteSizeRule In Me.QuoteSizeRules
                        AddTag(oSB, "647", oGroup.MinBidSize)
                        AddTag(oSB, "648", oGroup.MinOfferSize)
                        AddTag(oSB, "2447", oGroup.FastMarketIndicator)
                    Next
                End If

                If Me.FlexRules.Count > 0 Then
                    AddTag(oSB, "2560", Me.FlexRules.Count, False)
                    For Each oGroup As FIXFlexRule In Me.FlexRules
                        AddTag(oSB, "2561", oGroup.FlexProductEligibilityComplex, False)
                        AddTag(oSB, "1242", oGroup.FlexProductEligibilityIndicator, False)
                    Next
                End If

                If Me.AuctionTypeRules.Count > 0 Then
                    AddTag(oSB, "2548", Me.AuctionTypeRules.Count, False)
                    For Each oGroup As FIXAuctionTypeRule In Me.AuctionTypeRules
                        AddTag(oSB, "1803", oGroup.AuctionType, False)
                        AddTag(oSB, "28874", oGroup.ClosedBookIndicator, False)
                        AddTag(oSB, "28875", oGroup.MarketImbalanceIndicator, False)
                    Next
                End If
                ' SettlBusinessDays is written only in this layout. The EurexRDI50 and later
                ' branches have no call for it.
                AddTag(oSB, "28878", Me.SettlBusinessDays, False)

                If Me.MatchRules.Count > 0 Then
                    AddTag(oSB, "1235", Me.MatchRules.Count, False)
                    For Each oGroup As FIXMatchRule In Me.MatchRules
                        AddTag(oSB, "2569", oGroup.MatchRuleProductComplex, False)
                        AddTag(oSB, "1142", oGroup.MatchAlgorithm, False)
                        AddTag(oSB, "574", oGroup.MatchType)
                    Next
                End If

                If Me.Feeds.Count > 0 Then
                    AddTag(oSB, "1141", Me.Feeds.Count, False)
                    For Each oGroup As FIXFeed In Me.Feeds
                        AddTag(oSB, "1022", oGroup.MDFeedType, False)
                        AddTag(oSB, "1021", oGroup.MDBookType, False)
                        AddTag(oSB, "264", oGroup.MarketDepth)
                        AddTag(oSB, "2563", oGroup.MarketDepthTimeInterval)
                        AddTag(oSB, "2565", oGroup.MDRecoveryTimeInterval)
                        AddTag(oSB, "2567", oGroup.MDPrimaryFeedLineID, False)
                        AddTag(oSB, "28591", oGroup.MDPrimaryFeedLineSubID, False)
                        AddTag(oSB, "2568", oGroup.MDSecondaryFeedLineID)
                        AddTag(oSB, "28593", oGroup.MDSecondaryFeedLineSubID)
                    Next
                End If

            ' EurexRDI50 and EurexRDI60 share the EurexRDI40 tag set and order, except that
            ' SettlBusinessDays is not written.
            Case FIXUtil.FixMessageVersion.EurexRDI50, FIXUtil.FixMessageVersion.EurexRDI60
                AddTag(oSB, "1301", Me.MarketID, False)
                AddTag(oSB, "1300", Me.MarketSegmentID, False)
                AddTag(oSB, "2400", Me.EffectiveBusinessDate, False)
                AddTag(oSB, "28871", Me.NextEffectiveBusinessDate, False)
                AddTag(oSB, "7703", Me.MarketSegment, False)
                AddTag(oSB, "15", Me.Currency, False)
                AddTag(oSB, "2542", Me.MarketSegmentStatus, False)
                AddTag(oSB, "5948", Me.PartitionID, False)
                AddTag(oSB, "1396", Me.MarketSegmentDesc, False)
                AddTag(oSB, "7177", Me.MarketSegmentSymbol, False)
                AddTag(oSB, "1325", Me.ParentMktSegmID, False)
                AddTag(oSB, "9543", Me.USFirmFlag, False)
                AddTag(oSB, "2543", Me.MarketSegmentType, False)
                AddTag(oSB, "2544", Me.MarketSegmentSubType, False)
                AddTag(oSB, "30308", Me.UnderlyingSecurityExchange)
                AddTag(oSB, "30311", Me.UnderlyingSymbol)
                AddTag(oSB, "30309", Me.UnderlyingSecurityID)
                AddTag(oSB, "30305", Me.UnderlyingSecurityIDSource)
                AddTag(oSB, "28843", Me.UnderlyingPrevClosePx)

                If Me.InstrumentScopes.Count > 0 Then
                    AddTag(oSB, "1656", Me.InstrumentScopes.Count, False)
                    For Each oGroup As FIXInstrumentScope In Me.InstrumentScopes
                        AddTag(oSB, "1535", oGroup.InstrumentScopeOperator, False)
                        AddTag(oSB, "1547", oGroup.InstrumentScopeSecurityType, False)
                        AddTag(oSB, "1548", oGroup.InstrumentScopeSecuritySubType, False)
                    Next
                End If
                If Me.RelatedMarketSegments.Count > 0 Then
                    AddTag(oSB, "2545", Me.RelatedMarketSegments.Count, False)
                    For Each oGroup As FIXRelatedMarketSegment In Me.RelatedMarketSegments
                        AddTag(oSB, "2546", oGroup.RelatedMarketSegmentID, False)
                        AddTag(oSB, "2547", oGroup.MarketSegmentRelationship, False)
                    Next
                End If

                If Me.TickRules.Count > 0 Then
                    AddTag(oSB, "1205", Me.TickRules.Count, False)
                    For Each oGroup As FIXTickRule In Me.TickRules
                        AddTag(oSB, "28887", oGroup.TickRuleID, False)
                        AddTag(oSB, "2571", oGroup.TickRuleProductComplex, False)
                        AddTag(oSB, "1206", oGroup.StartTickPriceRange, False)
                        AddTag(oSB, "1207", oGroup.EndTickPriceRange, False)
                        AddTag(oSB, "1208", oGroup.TickIncrement, False)
                    Next
                End If

                If Me.PriceRangeRules.Count > 0 Then
                    AddTag(oSB, "2550", Me.PriceRangeRules.Count, False)
                    For Each oGroup As FIXPriceRangeRule In Me.PriceRangeRules
                        AddTag(oSB, "2556", oGroup.PriceRangeRuleID, False)
                        AddTag(oSB, "2555", oGroup.PriceRangeProductComplex, False)
                        AddTag(oSB, "2551", oGroup.StartPriceRange, False)
                        AddTag(oSB, "2552", oGroup.EndPriceRange, False)
                        AddTag(oSB, "2553", oGroup.PriceRangeValue)
                        AddTag(oSB, "2554", oGroup.PriceRangePercentage)
                    Next
                End If

                AddTag(oSB, "2559", Me.QuoteSideIndicator, False)
                AddTag(oSB, "2557", Me.FastMarketPercentage)

                If Me.QuoteSizeRules.Count > 0 Then
                    AddTag(oSB, "2558", Me.QuoteSizeRules.Count, False)
                    For Each oGroup As FIXQuoteSizeRule In Me.QuoteSizeRules
                        AddTag(oSB, "647", oGroup.MinBidSize)
                        AddTag(oSB, "648", oGroup.MinOfferSize)
                        AddTag(oSB, "2447", oGroup.FastMarketIndicator)
                    Next
                End If

                If Me.FlexRules.Count > 0 Then
                    AddTag(oSB, "2560", Me.FlexRules.Count, False)
                    For Each oGroup As FIXFlexRule In Me.FlexRules
                        AddTag(oSB, "2561", oGroup.FlexProductEligibilityComplex, False)
                        AddTag(oSB, "1242", oGroup.FlexProductEligibilityIndicator, False)
                    Next
                End If

                If Me.AuctionTypeRules.Count > 0 Then
                    AddTag(oSB, "2548", Me.AuctionTypeRules.Count, False)
                    For Each oGroup As FIXAuctionTypeRule In Me.AuctionTypeRules
                        AddTag(oSB, "1803", oGroup.AuctionType, False)
                        AddTag(oSB, "28874", oGroup.ClosedBookIndicator, False)
                        AddTag(oSB, "28875", oGroup.MarketImbalanceIndicator, False)
                    Next
                End If
                If Me.MatchRules.Count > 0 Then
                    AddTag(oSB, "1235", Me.MatchRules.Count, False)
                    For Each oGroup As FIXMatchRule In Me.MatchRules
                        AddTag(oSB, "2569", oGroup.MatchRuleProductComplex, False)
                        AddTag(oSB, "1142", oGroup.MatchAlgorithm, False)
                        AddTag(oSB, "574", oGroup.MatchType)
                    Next
                End If
                If Me.Feeds.Count > 0 Then
                    AddTag(oSB, "1141", Me.Feeds.Count, False)
                    For Each oGroup As FIXFeed In Me.Feeds
                        AddTag(oSB, "1022", oGroup.MDFeedType, False)
                        AddTag(oSB, "1021", oGroup.MDBookType, False)
                        AddTag(oSB, "264", oGroup.MarketDepth)
                        AddTag(oSB, "2563", oGroup.MarketDepthTimeInterval)
                        AddTag(oSB, "2565", oGroup.MDRecoveryTimeInterval)
                        AddTag(oSB, "2567", oGroup.MDPrimaryFeedLineID, False)
                        AddTag(oSB, "28591", oGroup.MDPrimaryFeedLineSubID, False)
                        AddTag(oSB, "2568", oGroup.MDSecondaryFeedLineID)
                        AddTag(oSB, "28593", oGroup.MDSecondaryFeedLineSubID)
                    Next
                End If

            ' EurexRDI61 and EurexRDI70 extend the EurexRDI50 layout with DecaySplit after
            ' MarketSegmentSubType and with QuoteSideModelType after QuoteSideIndicator.
            Case FIXUtil.FixMessageVersion.EurexRDI61, FIXUtil.FixMessageVersion.EurexRDI70
                AddTag(oSB, "1301", Me.MarketID, False)
                AddTag(oSB, "1300", Me.MarketSegmentID, False)
                AddTag(oSB, "2400", Me.EffectiveBusinessDate, False)
                AddTag(oSB, "28871", Me.NextEffectiveBusinessDate, False)
                AddTag(oSB, "7703", Me.MarketSegment, False)
                AddTag(oSB, "15", Me.Currency, False)
                AddTag(oSB, "2542", Me.MarketSegmentStatus, False)
                AddTag(oSB, "5948", Me.PartitionID, False)
                AddTag(oSB, "1396", Me.MarketSegmentDesc, False)
                AddTag(oSB, "7177", Me.MarketSegmentSymbol, False)
                AddTag(oSB, "1325", Me.ParentMktSegmID, False)
                AddTag(oSB, "9543", Me.USFirmFlag, False)
                AddTag(oSB, "2543", Me.MarketSegmentType, False)
                AddTag(oSB, "2544", Me.MarketSegmentSubType, False)
                AddTag(oSB, "25144", Me.DecaySplit, False)
                AddTag(oSB, "30308", Me.UnderlyingSecurityExchange)
                AddTag(oSB, "30311", Me.UnderlyingSymbol)
                AddTag(oSB, "30309", Me.UnderlyingSecurityID)
                AddTag(oSB, "30305", Me.UnderlyingSecurityIDSource)
                AddTag(oSB, "28843", Me.UnderlyingPrevClosePx)

                If Me.InstrumentScopes.Count > 0 Then
                    AddTag(oSB, "1656", Me.InstrumentScopes.Count, False)
                    For Each oGroup As FIXInstrumentScope In Me.InstrumentScopes
                        AddTag(oSB, "1535", oGroup.InstrumentScopeOperator, False)
                        AddTag(oSB, "1547", oGroup.InstrumentScopeSecurityType, False)
                        AddTag(oSB, "1548", oGroup.InstrumentScopeSecuritySubType, False)
                    Next
                End If

                If Me.RelatedMarketSegments.Count > 0 Then
                    AddTag(oSB, "2545", Me.RelatedMarketSegments.Count, False)
                    For Each oGroup As FIXRelatedMarketSegment In Me.RelatedMarketSegments
                        AddTag(oSB, "2546", oGroup.RelatedMarketSegmentID, False)
                        AddTag(oSB, "2547", oGroup.MarketSegmentRelationship, False)
                    Next
                End If

                If Me.TickRules.Count > 0 Then
                    AddTag(oSB, "1205", Me.TickRules.Count, False)
                    For Each oGroup As FIXTickRule In Me.TickRules
                        AddTag(oSB, "28887", oGroup.TickRuleID, False)
                        AddTag(oSB, "2571", oGroup.TickRuleProductComplex, False)
                        AddTag(oSB, "1206", oGroup.StartTickPriceRange, False)
                        AddTag(oSB, "1207", oGroup.EndTickPriceRange, False)
                        AddTag(oSB, "1208", oGroup.TickIncrement, False)
                    Next
                End If

                If Me.PriceRangeRules.Count > 0 Then
                    AddTag(oSB, "2550", Me.PriceRangeRules.Count, False)
                    For Each oGroup As FIXPriceRangeRule In Me.PriceRangeRules
                        AddTag(oSB, "2556", oGroup.PriceRangeRuleID, False)
                        AddTag(oSB, "2555", oGroup.PriceRangeProductComplex, False)
                        AddTag(oSB, "2551", oGroup.StartPriceRange, False)
                        AddTag(oSB, "2552", oGroup.EndPriceRange, False)
                        AddTag(oSB, "2553", oGroup.PriceRangeValue)
                        AddTag(oSB, "2554", oGroup.PriceRangePercentage)
                    Next
                End If

                AddTag(oSB, "2559", Me.QuoteSideIndicator, False)
                ' QuoteSideModelType first appears in this layout and sits between the two
                ' quote-side scalars from here on.
                AddTag(oSB, "28898", Me.QuoteSideModelType)
                AddTag(oSB, "2557", Me.FastMarketPercentage)

                If Me.QuoteSizeRules.Count > 0 Then
                    AddTag(oSB, "2558", Me.QuoteSizeRules.Count, False)
                    For Each oGroup As FIXQuoteSizeRule In Me.QuoteSizeRules
                        AddTag(oSB, "647", oGroup.MinBidSize)
                        AddTag(oSB, "648", oGroup.MinOfferSize)
                        AddTag(oSB, "2447", oGroup.FastMarketIndicator)
                    Next
                End If

                If Me.FlexRules.Count > 0 Then
                    AddTag(oSB, "2560", Me.FlexRules.Count, False)
                    For Each oGroup As FIXFlexRule In Me.FlexRules
                        AddTag(oSB, "2561", oGroup.FlexProductEligibilityComplex, False)
                        AddTag(oSB, "1242", oGroup.FlexProductEligibilityIndicator, False)
                    Next
                End If

                If Me.AuctionTypeRules.Count > 0 Then
                    AddTag(oSB, "2548", Me.AuctionTypeRules.Count, False)
                    For Each oGroup As FIXAuctionTypeRule In Me.AuctionTypeRules
                        AddTag(oSB, "1803", oGroup.AuctionType, False)
                        AddTag(oSB, "28874", oGroup.ClosedBookIndicator, False)
                        AddTag(oSB, "28875", oGroup.MarketImbalanceIndicator, False)
                    Next
                End If
                If Me.MatchRules.Count > 0 Then
                    AddTag(oSB, "1235", Me.MatchRules.Count, False)
                    For Each oGroup As FIXMatchRule In Me.MatchRules
                        AddTag(oSB, "2569", oGroup.MatchRuleProductComplex, False)
                        AddTag(oSB, "1142", oGroup.MatchAlgorithm, False)
                        AddTag(oSB, "574", oGroup.MatchType)
                    Next
                End If
                If Me.Feeds.Count > 0 Then
                    AddTag(oSB, "1141", Me.Feeds.Count, False)
                    For Each oGroup As FIXFeed In Me.Feeds
                        AddTag(oSB, "1022", oGroup.MDFeedType, False)
                        AddTag(oSB, "1021", oGroup.MDBookType, False)
                        AddTag(oSB, "264", oGroup.MarketDepth)
                        AddTag(oSB, "2563", oGroup.MarketDepthTimeInterval)
                        AddTag(oSB, "2565", oGroup.MDRecoveryTimeInterval)
                        AddTag(oSB, "2567", oGroup.MDPrimaryFeedLineID, False)
                        AddTag(oSB, "28591", oGroup.MDPrimaryFeedLineSubID, False)
                        AddTag(oSB, "2568", oGroup.MDSecondaryFeedLineID)
                        AddTag(oSB, "28593", oGroup.MDSecondaryFeedLineSubID)
                    Next
                End If

            ' EurexRDI71 keeps the EurexRDI61 scalars but restructures tick rules.
            ' TickRuleProductComplex no longer sits on the rule; each rule writes a nested
            ' TickRuleScopes group carrying the product complex and TrdType.
            Case FIXUtil.FixMessageVersion.EurexRDI71
                AddTag(oSB, "1301", Me.MarketID, False)
                AddTag(oSB, "1300", Me.MarketSegmentID, False)
                AddTag(oSB, "2400", Me.EffectiveBusinessDate, False)
                AddTag(oSB, "28871", Me.NextEffectiveBusinessDate, False)
                AddTag(oSB, "7703", Me.MarketSegment, False)
                AddTag(oSB, "15", Me.Currency, False)
                AddTag(oSB, "2542", Me.MarketSegmentStatus, False)
                AddTag(oSB, "5948", Me.PartitionID, False)
                AddTag(oSB, "1396", Me.MarketSegmentDesc, False)
                AddTag(oSB, "7177", Me.MarketSegmentSymbol, False)
                AddTag(oSB, "1325", Me.ParentMktSegmID, False)
                AddTag(oSB, "9543", Me.USFirmFlag, False)
                AddTag(oSB, "2543", Me.MarketSegmentType, False)
                AddTag(oSB, "2544", Me.MarketSegmentSubType, False)
                AddTag(oSB, "25144", Me.DecaySplit, False)
                AddTag(oSB, "30308", Me.UnderlyingSecurityExchange)
                AddTag(oSB, "30311", Me.UnderlyingSymbol)
                AddTag(oSB, "30309", Me.UnderlyingSecurityID)
                AddTag(oSB, "30305", Me.UnderlyingSecurityIDSource)
                AddTag(oSB, "28843", Me.UnderlyingPrevClosePx)

                If Me.InstrumentScopes.Count > 0 Then
                    AddTag(oSB, "1656", Me.InstrumentScopes.Count, False)
                    For Each oGroup As FIXInstrumentScope In Me.InstrumentScopes
                        AddTag(oSB, "1535", oGroup.InstrumentScopeOperator, False)
                        AddTag(oSB, "1547", oGroup.InstrumentScopeSecurityType, False)
                        AddTag(oSB, "1548", oGroup.InstrumentScopeSecuritySubType, False)
                    Next
                End If

                If Me.RelatedMarketSegments.Count > 0 Then
                    AddTag(oSB, "2545", Me.RelatedMarketSegments.Count, False)
                    For Each oGroup As FIXRelatedMarketSegment In Me.RelatedMarketSegments
                        AddTag(oSB, "2546", oGroup.RelatedMarketSegmentID, False)
                        AddTag(oSB, "2547", oGroup.MarketSegmentRelationship, False)
                    Next
                End If

                If Me.TickRules.Count > 0 Then
                    AddTag(oSB, "1205", Me.TickRules.Count, False)
                    For Each oGroup As FIXTickRule In Me.TickRules
                        AddTag(oSB, "28887", oGroup.TickRuleID, False)
                        AddTag(oSB, "1206", oGroup.StartTickPriceRange, False)
                        AddTag(oSB, "1207", oGroup.EndTickPriceRange, False)
                        AddTag(oSB, "1208", oGroup.TickIncrement, False)

                        ' Unlike the outer groups, the nested count is written unconditionally. A
                        ' rule with no scopes still emits 32571=0, followed by no scope entries.
                        ' For example, a rule with two scopes writes 28887, 1206, 1207, 1208, then
                        ' 32571=2, then 2571 and 828 twice.
                        AddTag(oSB, "32571", oGroup.TickRuleScopes.Count, False)
                        For Each oTickRuleScope As FIXTickRuleScope In oGroup.TickRuleScopes
                            AddTag(oSB, "2571", oTickRuleScope.TickRuleProductComplex, False)
                            AddTag(oSB, "828", oTickRuleScope.TrdType, False)
                        Next
                    Next
                End If

                If Me.PriceRangeRules.Count > 0 Then
                    AddTag(oSB, "2550", Me.PriceRangeRules.Count, False)
                    For Each oGroup As FIXPriceRangeRule In Me.PriceRangeRules
                        AddTag(oSB, "2556", oGroup.PriceRangeRuleID, False)
                        AddTag(oSB, "2555", oGroup.PriceRangeProductComplex, False)
                        AddTag(oSB, "2551", oGroup.StartPriceRange, False)
                        AddTag(oSB, "2552", oGroup.EndPriceRange, False)
                        AddTag(oSB, "2553", oGroup.PriceRangeValue)
                        AddTag(oSB, "2554", oGroup.PriceRangePercentage)
                    Next
                End If

                AddTag(oSB, "2559", Me.QuoteSideIndicator, False)
                AddTag(oSB, "28898", Me.QuoteSideModelType)
                AddTag(oSB, "2557", Me.FastMarketPercentage)

                If Me.QuoteSizeRules.Count > 0 Then
                    AddTag(oSB, "2558", Me.QuoteSizeRules.Count, False)
                    For Each oGroup As FIXQuoteSizeRule In Me.QuoteSizeRules
                        AddTag(oSB, "647", oGroup.MinBidSize)
                        AddTag(oSB, "648", oGroup.MinOfferSize)
                        AddTag(oSB, "2447", oGroup.FastMarketIndicator)
                    Next
                End If

                If Me.FlexRules.Count > 0 Then
                    AddTag(oSB, "2560", Me.FlexRules.Count, False)
                    For Each oGroup As FIXFlexRule In Me.FlexRules
                        AddTag(oSB, "2561", oGroup.FlexProductEligibilityComplex, False)
                        AddTag(oSB, "1242", oGroup.FlexProductEligibilityIndicator, False)
                    Next
                End If

                If Me.AuctionTypeRules.Count > 0 Then
                    AddTag(oSB, "2548", Me.AuctionTypeRules.Count, False)
                    For Each oGroup As FIXAuctionTypeRule In Me.AuctionTypeRules
                        AddTag(oSB, "1803", oGroup.AuctionType, False)
                        AddTag(oSB, "28874", oGroup.ClosedBookIndicator, False)
                        AddTag(oSB, "28875", oGroup.MarketImbalanceIndicator, False)
                    Next
                End If
                If Me.MatchRules.Count > 0 Then
                    AddTag(oSB, "1235", Me.MatchRules.Count, False)
                    For Each oGroup As FIXMatchRule In Me.MatchRules
                        AddTag(oSB, "2569", oGroup.MatchRuleProductComplex, False)
                        AddTag(oSB, "1142", oGroup.MatchAlgorithm, False)
                        AddTag(oSB, "574", oGroup.MatchType)
                    Next
                End If
                If Me.Feeds.Count > 0 Then
                    AddTag(oSB, "1141", Me.Feeds.Count, False)
                    For Each oGroup As FIXFeed In Me.Feeds
                        AddTag(oSB, "1022", oGroup.MDFeedType, False)
                        AddTag(oSB, "1021", oGroup.MDBookType, False)
                        AddTag(oSB, "264", oGroup.MarketDepth)
                        AddTag(oSB, "2563", oGroup.MarketDepthTimeInterval)
                        AddTag(oSB, "2565", oGroup.MDRecoveryTimeInterval)
                        AddTag(oSB, "2567", oGroup.MDPrimaryFeedLineID, False)
                        AddTag(oSB, "28591", oGroup.MDPrimaryFeedLineSubID, False)
                        AddTag(oSB, "2568", oGroup.MDSecondaryFeedLineID)
                        AddTag(oSB, "28593", oGroup.MDSecondaryFeedLineSubID)
                    Next
                End If

            ' EurexRDI80 and EurexRDI81 add NegotiationDuration after PartitionID, write
            ' USApproval (39543) instead of USFirmFlag, and add MaxOffsetRFQExpireTime and
            ' OffsetSTPEffectiveTime after DecaySplit. The groups match EurexRDI71.
            Case FIXUtil.FixMessageVersion.EurexRDI80, FIXUtil.FixMessageVersion.EurexRDI81
                AddTag(oSB, "1301", Me.MarketID, False)
                AddTag(oSB, "1300", Me.MarketSegmentID, False)
                AddTag(oSB, "2400", Me.EffectiveBusinessDate, False)
                AddTag(oSB, "28871", Me.NextEffectiveBusinessDate, False)
                AddTag(oSB, "7703", Me.MarketSegment, False)
                AddTag(oSB, "15", Me.Currency, False)
                AddTag(oSB, "2542", Me.MarketSegmentStatus, False)
                AddTag(oSB, "5948", Me.PartitionID, False)
                AddTag(oSB, "31629", Me.NegotiationDuration, False)
                AddTag(oSB, "1396", Me.MarketSegmentDesc, False)
                AddTag(oSB, "7177", Me.MarketSegmentSymbol, False)
                AddTag(oSB, "1325", Me.ParentMktSegmID, False)
                AddTag(oSB, "39543", Me.USApproval, False)
                AddTag(oSB, "2543", Me.MarketSegmentType, False)
                AddTag(oSB, "2544", Me.MarketSegmentSubType, False)
                AddTag(oSB, "25144", Me.DecaySplit, False)
                AddTag(oSB, "30126", Me.MaxOffsetRFQExpireTime, False)
                AddTag(oSB, "30168", Me.OffsetSTPEffectiveTime, False)
                AddTag(oSB, "30308", Me.UnderlyingSecurityExchange)
                AddTag(oSB, "30311", Me.UnderlyingSymbol)
                AddTag(oSB, "30309", Me.UnderlyingSecurityID)
                AddTag(oSB, "30305", Me.UnderlyingSecurityIDSource)
                AddTag(oSB, "28843", Me.UnderlyingPrevClosePx)

                If Me.InstrumentScopes.Count > 0 Then
                    AddTag(oSB, "1656", Me.InstrumentScopes.Count, False)
                    For Each oGroup As FIXInstrumentScope In Me.InstrumentScopes
                        AddTag(oSB, "1535", oGroup.InstrumentScopeOperator, False)
                        AddTag(oSB, "1547", oGroup.InstrumentScopeSecurityType, False)
                        AddTag(oSB, "1548", oGroup.InstrumentScopeSecuritySubType, False)
                    Next
                End If

                If Me.RelatedMarketSegments.Count > 0 Then
                    AddTag(oSB, "2545", Me.RelatedMarketSegments.Count, False)
                    For Each oGroup As FIXRelatedMarketSegment In Me.RelatedMarketSegments
                        AddTag(oSB, "2546", oGroup.RelatedMarketSegmentID, False)
                        AddTag(oSB, "2547", oGroup.MarketSegmentRelationship, False)
                    Next
                End If

                If Me.TickRules.Count > 0 Then
                    AddTag(oSB, "1205", Me.TickRules.Count, False)
                    For Each oGroup As FIXTickRule In Me.TickRules
                        AddTag(oSB, "28887", oGroup.TickRuleID, False)
                        AddTag(oSB, "1206", oGroup.StartTickPriceRange, False)
                        AddTag(oSB, "1207", oGroup.EndTickPriceRange, False)
                        AddTag(oSB, "1208", oGroup.TickIncrement, False)

                        AddTag(oSB, "32571", oGroup.TickRuleScopes.Count, False)
                        For Each oTickRuleScope As FIXTickRuleScope In oGroup.TickRuleScopes
                            AddTag(oSB, "2571", oTickRuleScope.TickRuleProductComplex, False)
                            AddTag(oSB, "828", oTickRuleScope.TrdType, False)
                        Next
                    Next
                End If

                If Me.PriceRangeRules.Count > 0 Then
                    AddTag(oSB, "2550", Me.PriceRangeRules.Count, False)
                    For Each oGroup As FIXPriceRangeRule In Me.PriceRangeRules
                        AddTag(oSB, "2556", oGroup.PriceRangeRuleID, False)
                        AddTag(oSB, "2555", oGroup.PriceRangeProductComplex, False)
                        AddTag(oSB, "2551", oGroup.StartPriceRange, False)
                        AddTag(oSB, "2552", oGroup.EndPriceRange, False)
                        AddTag(oSB, "2553", oGroup.PriceRangeValue)
                        AddTag(oSB, "2554", oGroup.PriceRangePercentage)
                    Next
                End If

                AddTag(oSB, "2559", Me.QuoteSideIndicator, False)
                AddTag(oSB, "28898", Me.QuoteSideModelType)
                AddTag(oSB, "2557", Me.FastMarketPercentage)

                If Me.QuoteSizeRules.Count > 0 Then
                    AddTag(oSB, "2558", Me.QuoteSizeRules.Count, False)
                    For Each oGroup As FIXQuoteSizeRule In Me.QuoteSizeRules
                        AddTag(oSB, "647", oGroup.MinBidSize)
                        AddTag(oSB, "648", oGroup.MinOfferSize)
                        AddTag(oSB, "2447", oGroup.FastMarketIndicator)
                    Next
                End If

                If Me.FlexRules.Count > 0 Then
                    AddTag(oSB, "2560", Me.FlexRules.Count, False)
                    For Each oGroup As FIXFlexRule In Me.FlexRules
                        AddTag(oSB, "2561", oGroup.FlexProductEligibilityComplex, False)
                        AddTag(oSB, "1242", oGroup.FlexProductEligibilityIndicator, False)
                    Next
                End If

                If Me.AuctionTypeRules.Count > 0 Then
                    AddTag(oSB, "2548", Me.AuctionTypeRules.Count, False)
                    For Each oGroup As FIXAuctionTypeRule In Me.AuctionTypeRules
                        AddTag(oSB, "1803", oGroup.AuctionType, False)
                        AddTag(oSB, "28874", oGroup.ClosedBookIndicator, False)
                        AddTag(oSB, "28875", oGroup.MarketImbalanceIndicator, False)
                    Next
                End If
                If Me.MatchRules.Count > 0 Then
                    AddTag(oSB, "1235", Me.MatchRules.Count, False)
                    For Each oGroup As FIXMatchRule In Me.MatchRules
                        AddTag(oSB, "2569", oGroup.MatchRuleProductComplex, False)
                        AddTag(oSB, "1142", oGroup.MatchAlgorithm, False)
                        AddTag(oSB, "574", oGroup.MatchType)
                    Next
                End If
                If Me.Feeds.Count > 0 Then
                    AddTag(oSB, "1141", Me.Feeds.Count, False)
                    For Each oGroup As FIXFeed In Me.Feeds
                        AddTag(oSB, "1022", oGroup.MDFeedType, False)
                        AddTag(oSB, "1021", oGroup.MDBookType, False)
                        AddTag(oSB, "264", oGroup.MarketDepth)
                        AddTag(oSB, "2563", oGroup.MarketDepthTimeInterval)
                        AddTag(oSB, "2565", oGroup.MDRecoveryTimeInterval)
                        AddTag(oSB, "2567", oGroup.MDPrimaryFeedLineID, False)
                        AddTag(oSB, "28591", oGroup.MDPrimaryFeedLineSubID, False)
                        AddTag(oSB, "2568", oGroup.MDSecondaryFeedLineID)
                        AddTag(oSB, "28593", oGroup.MDSecondaryFeedLineSubID)
                    Next
                End If

            ' EurexRDI90 and EurexRDI91 insert UnderlyingMarketSegmentID (31300), switch the
            ' underlying ID and source tags to 309 and 305, and append RoundLot (561) before the
            ' groups. Everything else follows EurexRDI80/81.
            Case FIXUtil.FixMessageVersion.EurexRDI90, FIXUtil.FixMessageVersion.EurexRDI91
                AddTag(oSB, "1301", Me.MarketID, False)
                AddTag(oSB, "1300", Me.MarketSegmentID, False)
                AddTag(oSB, "2400", Me.EffectiveBusinessDate, False)
                AddTag(oSB, "28871", Me.NextEffectiveBusinessDate, False)
                AddTag(oSB, "7703", Me.MarketSegment, False)
                AddTag(oSB, "15", Me.Currency, False)
                AddTag(oSB, "2542", Me.MarketSegmentStatus, False)
                AddTag(oSB, "5948", Me.PartitionID, False)
                AddTag(oSB, "31629", Me.NegotiationDuration, False)
                AddTag(oSB, "1396", Me.MarketSegmentDesc, False)
                AddTag(oSB, "7177", Me.MarketSegmentSymbol, False)
                AddTag(oSB, "1325", Me.ParentMktSegmID, False)
                AddTag(oSB, "39543", Me.USApproval, False)
                AddTag(oSB, "2543", Me.MarketSegmentType, False)
                AddTag(oSB, "2544", Me.MarketSegmentSubType, False)
                AddTag(oSB, "25144", Me.DecaySplit, False)
                AddTag(oSB, "30126", Me.MaxOffsetRFQExpireTime, False)
                AddTag(oSB, "30168", Me.OffsetSTPEffectiveTime, False)
                AddTag(oSB, "30308", Me.UnderlyingSecurityExchange)
                AddTag(oSB, "30311", Me.UnderlyingSymbol)
                AddTag(oSB, "31300", Me.UnderlyingMarketSegmentID)
                AddTag(oSB, "309", Me.UnderlyingSecurityID)
                AddTag(oSB, "305", Me.UnderlyingSecurityIDSource)
                AddTag(oSB, "28843", Me.UnderlyingPrevClosePx)
                AddTag(oSB, "561", Me.RoundLot)

                If Me.InstrumentScopes.Count > 0 Then
                    AddTag(oSB, "1656", Me.InstrumentScopes.Count, False)
                    For Each oGroup As FIXInstrumentScope In Me.InstrumentScopes
                        AddTag(oSB, "1535", oGroup.InstrumentScopeOperator, False)
                        AddTag(oSB, "1547", oGroup.InstrumentScopeSecurityType, False)
                        AddTag(oSB, "1548", oGroup.InstrumentScopeSecuritySubType, False)
                    Next
                End If

                If Me.RelatedMarketSegments.Count > 0 Then
                    AddTag(oSB, "2545", Me.RelatedMarketSegments.Count, False)
                    For Each oGroup As FIXRelatedMarketSegment In Me.RelatedMarketSegments
                        AddTag(oSB, "2546", oGroup.RelatedMarketSegmentID, False)
                        AddTag(oSB, "2547", oGroup.MarketSegmentRelationship, False)
                    Next
                End If

                If Me.TickRules.Count > 0 Then
                    AddTag(oSB, "1205", Me.TickRules.Count, False)
                    For Each oGroup As FIXTickRule In Me.TickRules
                        AddTag(oSB, "28887", oGroup.TickRuleID, False)
                        AddTag(oSB, "1206", oGroup.StartTickPriceRange, False)
                        AddTag(oSB, "1207", oGroup.EndTickPriceRange, False)
                        AddTag(oSB, "1208", oGroup.TickIncrement, False)

                        AddTag(oSB, "32571", oGroup.TickRuleScopes.Count, False)
                        For Each oTickRuleScope As FIXTickRuleScope In oGroup.TickRuleScopes
                            AddTag(oSB, "2571", oTickRuleScope.TickRuleProductComplex, False)
                            AddTag(oSB, "828", oTickRuleScope.TrdType, False)
                        Next
                    Next
                End If

                If Me.PriceRangeRules.Count > 0 Then
                    AddTag(oSB, "2550", Me.PriceRangeRules.Count, False)
                    For Each oGroup As FIXPriceRangeRule In Me.PriceRangeRules
                        AddTag(oSB, "2556", oGroup.PriceRangeRuleID, False)
                        AddTag(oSB, "2555", oGroup.PriceRangeProductComplex, False)
                        AddTag(oSB, "2551", oGroup.StartPriceRange, False)
                        AddTag(oSB, "2552", oGroup.EndPriceRange, False)
                        AddTag(oSB, "2553", oGroup.PriceRangeValue)
                        AddTag(oSB, "2554", oGroup.PriceRangePercentage)
                    Next
                End If

                AddTag(oSB, "2559", Me.QuoteSideIndicator, False)
                AddTag(oSB, "28898", Me.QuoteSideModelType)
                AddTag(oSB, "2557", Me.FastMarketPercentage)

                If Me.QuoteSizeRules.Count > 0 Then
                    AddTag(oSB, "2558", Me.QuoteSizeRules.Count, False)
                    For Each oGroup As FIXQuoteSizeRule In Me.QuoteSizeRules
                        AddTag(oSB, "647", oGroup.MinBidSize)
                        AddTag(oSB, "648", oGroup.MinOfferSize)
                        AddTag(oSB, "2447", oGroup.FastMarketIndicator)
                    Next
                End If

                If Me.FlexRules.Count > 0 Then
                    AddTag(oSB, "2560", Me.FlexRules.Count, False)
                    For Each oGroup As FIXFlexRule In Me.FlexRules
                        AddTag(oSB, "2561", oGroup.FlexProductEligibilityComplex, False)
                        AddTag(oSB, "1242", oGroup.FlexProductEligibilityIndicator, False)
                    Next
                End If

                If Me.AuctionTypeRules.Count > 0 Then
                    AddTag(oSB, "2548", Me.AuctionTypeRules.Count, False)
                    For Each oGroup As FIXAuctionTypeRule In Me.AuctionTypeRules
                        AddTag(oSB, "1803", oGroup.AuctionType, False)
                        AddTag(oSB, "28874", oGroup.ClosedBookIndicator, False)
                        AddTag(oSB, "28875", oGroup.MarketImbalanceIndicator, False)
                    Next
                End If
                If Me.MatchRules.Count > 0 Then
                    AddTag(oSB, "1235", Me.MatchRules.Count, False)
                    For Each oGroup As FIXMatchRule In Me.MatchRules
                        AddTag(oSB, "2569", oGroup.MatchRuleProductComplex, False)
                        AddTag(oSB, "1142", oGroup.MatchAlgorithm, False)
                        AddTag(oSB, "574", oGroup.MatchType)
                    Next
                End If
                If Me.Feeds.Count > 0 Then
                    AddTag(oSB, "1141", Me.Feeds.Count, False)
                    For Each oGroup As FIXFeed In Me.Feeds
                        AddTag(oSB, "1022", oGroup.MDFeedType, False)
                        AddTag(oSB, "1021", oGroup.MDBookType, False)
                        AddTag(oSB, "264", oGroup.MarketDepth)
                        AddTag(oSB, "2563", oGroup.MarketDepthTimeInterval)
                        AddTag(oSB, "2565", oGroup.MDRecoveryTimeInterval)
                        AddTag(oSB, "2567", oGroup.MDPrimaryFeedLineID, False)
                        AddTag(oSB, "28591", oGroup.MDPrimaryFeedLineSubID, False)
                        AddTag(oSB, "2568", oGroup.MDSecondaryFeedLineID)
                        AddTag(oSB, "28593", oGroup.MDSecondaryFeedLineSubID)
                    Next
                End If

            ' EurexRDI100 matches EurexRDI90/91 except for CheckMarketOrder, written between
            ' QuoteSideModelType and FastMarketPercentage.
            Case FIXUtil.FixMessageVersion.EurexRDI100
                AddTag(oSB, "1301", Me.MarketID, False)
                AddTag(oSB, "1300", Me.MarketSegmentID, False)
                AddTag(oSB, "2400", Me.EffectiveBusinessDate, False)
                AddTag(oSB, "28871", Me.NextEffectiveBusinessDate, False)
                AddTag(oSB, "7703", Me.MarketSegment, False)
                AddTag(oSB, "15", Me.Currency, False)
                AddTag(oSB, "2542", Me.MarketSegmentStatus, False)
                AddTag(oSB, "5948", Me.PartitionID, False)
                AddTag(oSB, "31629", Me.NegotiationDuration, False)
                AddTag(oSB, "1396", Me.MarketSegmentDesc, False)
                AddTag(oSB, "7177", Me.MarketSegmentSymbol, False)
                AddTag(oSB, "1325", Me.ParentMktSegmID, False)
                AddTag(oSB, "39543", Me.USApproval, False)
                AddTag(oSB, "2543", Me.MarketSegmentType, False)
                AddTag(oSB, "2544", Me.MarketSegmentSubType, False)
                AddTag(oSB, "25144", Me.DecaySplit, False)
                AddTag(oSB, "30126", Me.MaxOffsetRFQExpireTime, False)
                AddTag(oSB, "30168", Me.OffsetSTPEffectiveTime, False)
                AddTag(oSB, "30308", Me.UnderlyingSecurityExchange)
                AddTag(oSB, "30311", Me.UnderlyingSymbol)
                AddTag(oSB, "31300", Me.UnderlyingMarketSegmentID)
                AddTag(oSB, "309", Me.UnderlyingSecurityID)
                AddTag(oSB, "305", Me.UnderlyingSecurityIDSource)
                AddTag(oSB, "28843", Me.UnderlyingPrevClosePx)
                AddTag(oSB, "561", Me.RoundLot)

                If Me.InstrumentScopes.Count > 0 Then
                    AddTag(oSB, "1656", Me.InstrumentScopes.Count, False)
                    For Each oGroup As FIXInstrumentScope In Me.InstrumentScopes
                        AddTag(oSB, "1535", oGroup.InstrumentScopeOperator, False)
                        AddTag(oSB, "1547", oGroup.InstrumentScopeSecurityType, False)
                        AddTag(oSB, "1548", oGroup.InstrumentScopeSecuritySubType, False)
                    Next
                End If

                If Me.RelatedMarketSegments.Count > 0 Then
                    AddTag(oSB, "2545", Me.RelatedMarketSegments.Count, False)
                    For Each oGroup As FIXRelatedMarketSegment In Me.RelatedMarketSegments
                        AddTag(oSB, "2546", oGroup.RelatedMarketSegmentID, False)
                        AddTag(oSB, "2547", oGroup.MarketSegmentRelationship, False)
                    Next
                End If

                If Me.TickRules.Count > 0 Then
                    AddTag(oSB, "1205", Me.TickRules.Count, False)
                    For Each oGroup As FIXTickRule In Me.TickRules
                        AddTag(oSB, "28887", oGroup.TickRuleID, False)
                        AddTag(oSB, "1206", oGroup.StartTickPriceRange, False)
                        AddTag(oSB, "1207", oGroup.EndTickPriceRange, False)
                        AddTag(oSB, "1208", oGroup.TickIncrement, False)

                        AddTag(oSB, "32571", oGroup.TickRuleScopes.Count, False)
                        For Each oTickRuleScope As FIXTickRuleScope In oGroup.TickRuleScopes
                            AddTag(oSB, "2571", oTickRuleScope.TickRuleProductComplex, False)
                            AddTag(oSB, "828", oTickRuleScope.TrdType, False)
                        Next
                    Next
                End If

                If Me.PriceRangeRules.Count > 0 Then
                    AddTag(oSB, "2550", Me.PriceRangeRules.Count, False)
                    For Each oGroup As FIXPriceRangeRule In Me.PriceRangeRules
                        AddTag(oSB, "2556", oGroup.PriceRangeRuleID, False)
                        AddTag(oSB, "2555", oGroup.PriceRangeProductComplex, False)
                        AddTag(oSB, "2551", oGroup.StartPriceRange, False)
                        AddTag(oSB, "2552", oGroup.EndPriceRange, False)
                        AddTag(oSB, "2553", oGroup.PriceRangeValue)
                        AddTag(oSB, "2554", oGroup.PriceRangePercentage)
                    Next
                End If

                AddTag(oSB, "2559", Me.QuoteSideIndicator, False)
                AddTag(oSB, "28898", Me.QuoteSideModelType)
                ' This is the only layout that writes CheckMarketOrder.
                AddTag(oSB, "25217", Me.CheckMarketOrder)
                AddTag(oSB, "2557", Me.FastMarketPercentage)

                If Me.QuoteSizeRules.Count > 0 Then
                    AddTag(oSB, "2558", Me.QuoteSizeRules.Count, False)
                    For Each oGroup As FIXQuoteSizeRule In Me.QuoteSizeRules
                        AddTag(oSB, "647", oGroup.MinBidSize)
                        AddTag(oSB, "648", oGroup.MinOfferSize)
                        AddTag(oSB, "2447", oGroup.FastMarketIndicator)
                    Next
                End If

                If Me.FlexRules.Count > 0 Then
                    AddTag(oSB, "2560", Me.FlexRules.Count, False)
                    For Each oGroup As FIXFlexRule In Me.FlexRules
                        AddTag(oSB, "2561", oGroup.FlexProductEligibilityComplex, False)
                        AddTag(oSB, "1242", oGroup.FlexProductEligibilityIndicator, False)
                    Next
                End If

                If Me.AuctionTypeRules.Count > 0 Then
                    AddTag(oSB, "2548", Me.AuctionTypeRules.Count, False)
                    For Each oGroup As FIXAuctionTypeRule In Me.AuctionTypeRules
                        AddTag(oSB, "1803", oGroup.AuctionType, False)
                        AddTag(oSB, "28874", oGroup.ClosedBookIndicator, False)
                        AddTag(oSB, "28875", oGroup.MarketImbalanceIndicator, False)
                    Next
                End If
                If Me.MatchRules.Count > 0 Then
                    AddTag(oSB, "1235", Me.MatchRules.Count, False)
                    For Each oGroup As FIXMatchRule In Me.MatchRules
                        AddTag(oSB, "2569", oGroup.MatchRuleProductComplex, False)
                        AddTag(oSB, "1142", oGroup.MatchAlgorithm, False)
                        AddTag(oSB, "574", oGroup.MatchType)
                    Next
                End If
                If Me.Feeds.Count > 0 Then
                    AddTag(oSB, "1141", Me.Feeds.Count, False)
                    For Each oGroup As FIXFeed In Me.Feeds
                        AddTag(oSB, "1022", oGroup.MDFeedType, False)
                        AddTag(oSB, "1021", oGroup.MDBookType, False)
                        AddTag(oSB, "264", oGroup.MarketDepth)
                        AddTag(oSB, "2563", oGroup.MarketDepthTimeInterval)
                        AddTag(oSB, "2565", oGroup.MDRecoveryTimeInterval)
                        AddTag(oSB, "2567", oGroup.MDPrimaryFeedLineID, False)
                        AddTag(oSB, "28591", oGroup.MDPrimaryFeedLineSubID, False)
                        AddTag(oSB, "2568", oGroup.MDSecondaryFeedLineID)
                        AddTag(oSB, "28593", oGroup.MDSecondaryFeedLineSubID)
                    Next
                End If

        End Select
        ' The whole text is converted with ASCII encoding. Any character outside 7-bit ASCII in a
        ' field value is written as '?', so non-ASCII descriptions or symbols do not come back
        ' unchanged.
        Return System.Text.ASCIIEncoding.ASCII.GetBytes(oSB.ToString())
    End Function

    ''' <summary>
    ''' Stores one incoming tag=value pair and returns True when the tag was recognized. Scalars are
    ''' assigned directly. Group members are assigned to the element GetActive returns for the tag,
    ''' which is how the lists fill without using the count tags. Where a value has both an older
    ''' 28xxx or 30xxx number and a newer one, both case labels point to the same member, so
    ''' messages from any layout fill the same fields.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Dim bReturn As Boolean = True
        ' The base class gets the first chance at every tag. When it accepts one, this method
        ' returns at once and none of the cases below run. So a tag number handled by the base
        ' never reaches this class's fields.
        Dim bParsed As Boolean = MyBase.ParseTag(piTag, psValue)
        If bParsed Then
            Return True
        End If

        Select Case piTag
            Case 1301 '1301	MarketID	char / MarketID
                Me.MarketID = psValue
            Case 1300
                Me.MarketSegmentID = psValue
            Case 75
                Me.TradeDate = psValue
            Case 7703
                Me.MarketSegment = psValue
            Case 1396
                Me.MarketSegmentDesc = psValue
            Case 7177
                Me.MarketSegmentSymbol = psValue
            Case 1325
                Me.ParentMktSegmID = psValue
            Case 15
                Me.Currency = psValue
            ' For example, an old message with 28599=1 and a new one with 2542=1 both leave
            ' MarketSegmentStatus as "1". BuildMessageBytes then writes it back under whichever
            ' number the chosen layout uses.
            Case 2542, 28599 '28599 = deprecated
                Me.MarketSegmentStatus = psValue
            Case 2400
                Me.EffectiveBusinessDate = psValue
            Case 28871
                Me.NextEffectiveBusinessDate = psValue
            Case 9543
                Me.USFirmFlag = psValue
            Case 6426
                Me.UnderlyingSecurity = psValue
            Case 5336
                Me.UnderlyingID = psValue
            Case 9939
                Me.UnderlyingLastPx = psValue

            Case 28700
                Me.RefMarketSegmentID = psValue
            Case 2559, 28814 '= deprecated
                Me.QuoteSideIndicator = psValue
            Case 2557, 28833 '= deprecated
                Me.FastMarketPercentage = psValue
            Case 28898
                Me.QuoteSideModelType = psValue
            Case 561
                Me.RoundLot = psValue
            Case 30308
                Me.UnderlyingSecurityExchange = psValue
            Case 30311
                Me.UnderlyingSymbol = psValue
            Case 31300
                Me.UnderlyingMarketSegmentID = psValue
            ' Both numbers end in the same field. A value read as 30309 is written as 309 by the
            ' EurexRDI90 and later layouts, and as 30309 by the earlier ones.
            Case 309, 30309
                Me.UnderlyingSecurityID = psValue
            Case 305, 30305
                Me.UnderlyingSecurityIDSource = psValue
            Case 28843
                Me.UnderlyingPrevClosePx = psValue

            ' The tick-rule product complex arrives as 28823 in the oldest layout and as 2571 in
            ' later ones. It is always stored on the active tick rule. MessageVersion is compared
            ' as a raw number with 36 rather than with an enum member. At or above it, the value
            ' is also stored on the active scope of that rule, and the EurexRDI71 and later byte
            ' layouts read the product complex only from those scopes.
            Case 2571, 28823
                Me.TickRules.GetActive(piTag).TickRuleProductComplex = psValue
                If Me.MessageVersion >= 36 Then
                    Me.TickRules.GetActive(piTag).TickRuleScopes.GetActive(piTag).TickRuleProductComplex = psValue
                End If
            Case 828
                ' TrdType has no rule-level field. It always goes to the active scope inside the
                ' active tick rule, with the same tag passed to both GetActive calls.
                Me.TickRules.GetActive(piTag).TickRuleScopes.GetActive(piTag).TrdType = psValue
            Case 28887
                Me.TickRules.GetActive(piTag).TickRuleID = psValue
            Case 1206
                Me.TickRules.GetActive(piTag).StartTickPriceRange = psValue
            Case 1207
                Me.TickRules.GetActive(piTag).EndTickPriceRange = psValue
            Case 1208
                Me.TickRules.GetActive(piTag).TickIncrement = psValue
            Case 2569, 28824
                ' Match rule values go to the active match rule. Both product-complex numbers feed
                ' one member, while 1142 and 574 are shared by every layout.
                Me.MatchRules.GetActive(piTag).MatchRuleProductComplex = psValue
            Case 1142
                Me.MatchRules.GetActive(piTag).MatchAlgorithm = psValue
            Case 574
                Me.MatchRules.GetActive(piTag).MatchType = psValue
            Case 647
                ' The quote size minimums and FastMarketIndicator, under either 2447 or 28828, go
                ' to the active element of QuoteSizeRules.
                Me.QuoteSizeRules.GetActive(piTag).MinBidSize = psValue
            Case 648
                Me.QuoteSizeRules.GetActive(piTag).MinOfferSize = psValue
            Case 2447, 28828 '= deprecated
                Me.QuoteSizeRules.GetActive(piTag).FastMarketIndicator = psValue
            Case 2561, 28831
                Me.FlexRules.GetActive(piTag).FlexProductEligibilityComplex = psValue
            Case 1242
                Me.FlexRules.GetActive(piTag).FlexProductEligibilityIndicator = psValue
            Case 1022
                ' Feed members go to the active feed. Four of them accept an old and a new number,
                ' and the two sub-ID tags have only one number each.
                Me.Feeds.GetActive(piTag).MDFeedType = psValue
            Case 1021
                Me.Feeds.GetActive(piTag).MDBookType = psValue
            Case 264
                Me.Feeds.GetActive(piTag).MarketDepth = psValue
            Case 2563, 28850
                Me.Feeds.GetActive(piTag).MarketDepthTimeInterval = psValue
            Case 2565, 28851
                Me.Feeds.GetActive(piTag).MDRecoveryTimeInterval = psValue
            Case 2567, 28590
                Me.Feeds.GetActive(piTag).MDPrimaryFeedLineID = psValue
            Case 28591
                Me.Feeds.GetActive(piTag).MDPrimaryFeedLineSubID = psValue
            Case 2568, 28592
                Me.Feeds.GetActive(piTag).MDSecondaryFeedLineID = psValue
            Case 28593
                Me.Feeds.GetActive(piTag).MDSecondaryFeedLineSubID = psValue
            Case 2556, 28806
                ' Every price range member accepts its 255x number and its 288xx counterpart, so
                ' the active price range rule is filled the same way in old and new layouts.
                Me.PriceRangeRules.GetActive(piTag).PriceRangeRuleID = psValue
            Case 2555, 28810
                Me.PriceRangeRules.GetActive(piTag).PriceRangeProductComplex = psValue
            Case 2551, 28812
                Me.PriceRangeRules.GetActive(piTag).StartPriceRange = psValue
            Case 2552, 28813
                Me.PriceRangeRules.GetActive(piTag).EndPriceRange = psValue
            Case 2553, 28808
                Me.PriceRangeRules.GetActive(piTag).PriceRangeValue = psValue
            Case 2554, 28809
                Me.PriceRangeRules.GetActive(piTag).PriceRangePercentage = psValue
            Case 28847
                Me.MarketSegmentPoolType = psValue
            Case 1535
                ' The three instrument scope members have one number each, shared by all layouts.
                Me.InstrumentScopes.GetActive(piTag).InstrumentScopeOperator = psValue
            Case 1547
                Me.InstrumentScopes.GetActive(piTag).InstrumentScopeSecurityType = psValue
            Case 1548
                Me.InstrumentScopes.GetActive(piTag).InstrumentScopeSecuritySubType = psValue


            Case 2546, 28845
                ' Both number pairs for related segments go to the active element of
                ' RelatedMarketSegments.
                Me.RelatedMarketSegments.GetActive(piTag).RelatedMarketSegmentID = psValue
            Case 2547, 28846
                Me.RelatedMarketSegments.GetActive(piTag).MarketSegmentRelationship = psValue
            Case 2543
                Me.MarketSegmentType = psValue
            Case 2544
                Me.MarketSegmentSubType = psValue
            Case 25144
                Me.DecaySplit = psValue
            Case 1803
                ' Auction type values go to the active element of AuctionTypeRules, which only the
                ' EurexRDI40 and later byte layouts write back out.
                Me.AuctionTypeRules.GetActive(piTag).AuctionType = psValue
            Case 28874
                Me.AuctionTypeRules.GetActive(piTag).ClosedBookIndicator = psValue
            Case 28875
                Me.AuctionTypeRules.GetActive(piTag).MarketImbalanceIndicator = psValue
            Case 28878
                Me.SettlBusinessDays = psValue
            Case 31629
                Me.NegotiationDuration = psValue
            Case 39543
                Me.USApproval = psValue
            Case 30126
                Me.MaxOffsetRFQExpireTime = psValue
            Case 30168
                Me.OffsetSTPEffectiveTime = psValue
            Case 25217
                Me.CheckMarketOrder = psValue
            ' Group count tags are accepted so that they count as recognized, but their values are
            ' not stored. On output each count is recomputed from the list's Count, not from what
            ' was declared on input.
            Case 1141 'NoFeeds
            Case 1205 'NoTickRules
            Case 1235 'NoMatchRules
            Case 1656 'NoInstrumentScopes
            Case 2545 'NoRelatedMarketSegments
            Case 2548 'NoAuctionTypes
            Case 2550 'NoPriceRangeRules
            Case 2558 'NoQuoteSizes
            Case 2560 'NoFlexProductEligibilities
            Case 28805 'NoPriceRanges, deprecated.
            Case 28829 ' No Quote Size Rules' deprecated.
            Case 28830 'NoFlexRules', deprectaed.
            Case 28844 'NoRelatedMarket Segments, deprectaed
            Case 32571 ' No Tick Rule Scopes

            ' Any tag not handled by the base class or by a case above makes the method return
            ' False, and the value is not stored anywhere.
            Case Else
                bReturn = False
        End Select
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds an XML element for the message and returns its markup. Unlike BuildMessageBytes, it
    ''' ignores MessageVersion: every scalar is saved as an attribute, and every group element then
    ''' appends its own XML under the same root.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim otSaveXML As New Xml.XmlDocument()
        ' The root element is named after the MessageType enum value as text and has no namespace.
        Dim oRootNode As Xml.XmlNode = otSaveXML.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        otSaveXML.AppendChild(oRootNode)
        ' Base attributes are written first, so this class's attributes follow them on the same
        ' root node.
        MyBase.SaveBaseAttributes(oRootNode)
        ' As in BuildMessageBytes, some SaveAttribute calls pass False as a final argument and the
        ' later ones omit it. What that changes is decided inside XMLUtil, so keep each call's
        ' form when editing.
        XMLUtil.SaveAttribute(oRootNode, "MarketID", Me.MarketID, False)
        XMLUtil.SaveAttribute(oRootNode, "MarketSegmentID", Me.MarketSegmentID, False)
        XMLUtil.SaveAttribute(oRootNode, "TradeDate", Me.TradeDate, False)
        XMLUtil.SaveAttribute(oRootNode, "MarketSegment", Me.MarketSegment, False)
        XMLUtil.SaveAttribute(oRootNode, "MarketSegmentDesc", Me.MarketSegmentDesc, False)
        XMLUtil.SaveAttribute(oRootNode, "MarketSegmentSymbol", Me.MarketSegmentSymbol, False)
        XMLUtil.SaveAttribute(oRootNode, "ParentMktSegmID", Me.ParentMktSegmID, False)
        XMLUtil.SaveAttribute(oRootNode, "Currency", Me.Currency, False)
        XMLUtil.SaveAttribute(oRootNode, "MarketSegmentStatus", Me.MarketSegmentStatus, False)
        XMLUtil.SaveAttribute(oRootNode, "USFirmFlag", Me.USFirmFlag, False)
        XMLUtil.SaveAttribute(oRootNode, "UnderlyingSecurity", Me.UnderlyingSecurity, False)
        XMLUtil.SaveAttribute(oRootNode, "UnderlyingID", Me.UnderlyingID, False)
        XMLUtil.SaveAttribute(oRootNode, "UnderlyingLastPx", Me.UnderlyingLastPx, False)
        XMLUtil.SaveAttribute(oRootNode, "RefMarketSegmentID", Me.RefMarketSegmentID, False)
        XMLUtil.SaveAttribute(oRootNode, "QuoteSideIndicator", Me.QuoteSideIndicator, False)
        XMLUtil.SaveAttribute(oRootNode, "FastMarketPercentage", Me.FastMarketPercentage, False)
        XMLUtil.SaveAttribute(oRootNode, "QuoteSideModelType", Me.QuoteSideModelType, False)
        XMLUtil.SaveAttribute(oRootNode, "RoundLot", Me.RoundLot, False)
        XMLUtil.SaveAttribute(oRootNode, "UnderlyingSecurityExchange", Me.UnderlyingSecurityExchange, False)
        XMLUtil.SaveAttribute(oRootNode, "UnderlyingSymbol", Me.UnderlyingSymbol, False)
        XMLUtil.SaveAttribute(oRootNode, "UnderlyingMarketSegmentID", Me.UnderlyingMarketSegmentID, False)
        XMLUtil.SaveAttribute(oRootNode, "UnderlyingSecurityID", Me.UnderlyingSecurityID, False)
        XMLUtil.SaveAttribute(oRootNode, "UnderlyingSecurityIDSource", Me.UnderlyingSecurityIDSource, False)
        XMLUtil.SaveAttribute(oRootNode, "UnderlyingPrevClosePx", Me.UnderlyingPrevClosePx, False)
        XMLUtil.SaveAttribute(oRootNode, "MarketSegmentPoolType", Me.MarketSegmentPoolType, False)
        ' From here the attributes are saved without the trailing False argument, covering the
        ' business dates, segment type fields, settlement days, DecaySplit and the newer scalars.
        XMLUtil.SaveAttribute(oRootNode, "EffectiveBusinessDate", Me.EffectiveBusinessDate)
        XMLUtil.SaveAttribute(oRootNode, "NextEffectiveBusinessDate", Me.NextEffectiveBusinessDate)
        XMLUtil.SaveAttribute(oRootNode, "MarketSegmentType", Me.MarketSegmentType)
        XMLUtil.SaveAttribute(oRootNode, "MarketSegmentSubType", Me.MarketSegmentSubType)
        XMLUtil.SaveAttribute(oRootNode, "SettlBusinessDays", Me.SettlBusinessDays)
        XMLUtil.SaveAttribute(oRootNode, "DecaySplit", Me.DecaySplit)

        XMLUtil.SaveAttribute(oRootNode, "NegotiationDuration", Me.NegotiationDuration)
        XMLUtil.SaveAttribute(oRootNode, "USApproval", Me.USApproval)
        XMLUtil.SaveAttribute(oRootNode, "MaxOffsetRFQExpireTime", Me.MaxOffsetRFQExpireTime)
        XMLUtil.SaveAttribute(oRootNode, "OffsetSTPEffectiveTime", Me.OffsetSTPEffectiveTime)
        XMLUtil.SaveAttribute(oRootNode, "RoundLot", Me.RoundLot)
        XMLUtil.SaveAttribute(oRootNode, "CheckMarketOrder", Me.CheckMarketOrder)

        ' Group elements are added in this fixed order, which is not the tag order of any byte
        ' layout. Each element writes its own XML through AddMessageXML, and empty lists add
        ' nothing.
        For Each oGroup As FIXInstrumentScope In Me.InstrumentScopes
            oGroup.AddMessageXML(oRootNode)
        Next

        For Each oGroup As FIXRelatedMarketSegment In Me.RelatedMarketSegments
            oGroup.AddMessageXML(oRootNode)
        Next

        For Each oGroup As FIXTickRule In Me.TickRules
            oGroup.AddMessageXML(oRootNode)
        Next

        For Each oGroup As FIXMatchRule In Me.MatchRules
            oGroup.AddMessageXML(oRootNode)
        Next

        For Each oGroup As FIXQuoteSizeRule In Me.QuoteSizeRules
            oGroup.AddMessageXML(oRootNode)
        Next

        For Each oGroup As FIXFlexRule In Me.FlexRules
            oGroup.AddMessageXML(oRootNode)
        Next
        For Each oGroup As FIXFeed In Me.Feeds
            oGroup.AddMessageXML(oRootNode)
        Next
        For Each oGroup As FIXPriceRangeRule In Me.PriceRangeRules
            oGroup.AddMessageXML(oRootNode)
        Next
        For Each oGroup As FIXAuctionTypeRule In Me.AuctionTypeRules
            oGroup.AddMessageXML(oRootNode)
        Next
        ' Only the root element's markup is returned. The XmlDocument built around it is not
        ' passed on.
        Return oRootNode.OuterXml
    End Function

End Class
