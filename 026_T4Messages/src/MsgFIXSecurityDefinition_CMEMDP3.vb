' Holds one security definition message, made of scalar fields and seven repeating groups, and
' converts it between tag/value text, typed values and XML. BuildMessageBytes writes the base
' header and then every field as a numbered tag in a fixed order, with each group written as a
' count tag followed by its entries. The three ParseTag overloads take one incoming tag at a time,
' as a string, a DateTime or a Decimal. Each stores the value in the matching field, or in the
' group entry that GetActive returns for that tag. BuildMessageXML renders the same state as one
' element with attributes and one child element per group entry. The group lists stay Nothing
' until InitMessageData creates them, so any parse or build that reaches a group before that call
' fails.
Imports System.Text
Imports System.Xml

''' <summary>
''' Both constructors pass the same message type and the Depth category to the base, so every
''' instance of this class reports that pair.
''' </summary>
Public Class MsgFIXSecurityDefinition_CMEMDP3
    Inherits MsgFIXBase_CMEMDP3

    ''' <summary>
    ''' Entry of the underlying group; BuildMessageBytes writes it as tags 311, 309 and 305 after
    ''' the 711 count, and ParseTag fills it through GetActive.
    ''' </summary>
    Public Class Underlying
        ''' <summary>
        ''' String fields start empty and Nullable fields start as Nothing, so a new entry carries
        ''' no values until parsing or the caller sets them.
        ''' </summary>
        Public UnderlyingSymbol As String = ""
        Public UnderlyingSecurityID As Nullable(Of Decimal)
        Public UnderlyingSecurityIDSource As String = ""

        ''' <summary>
        ''' Adds this entry as a child element named Underlying under poNode. poNode must sit inside
        ''' a document, because a bare XmlDocument has OwnerDocument Nothing and CreateNode would
        ''' then be called on Nothing.
        ''' </summary>
        Public Sub AddMessageXML(poNode As XmlNode)
            ' An empty namespace URI gives an unqualified element name, matching the message
            ' element built in BuildMessageXML.
            Dim poEntryNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Underlying", "")
            ' The element is attached before its attributes are set, so children appear in the
            ' parent in the order the caller iterates the group.
            poNode.AppendChild(poEntryNode)

            ' Nullable values are handed to SaveAttribute as they are; how Nothing is written is
            ' decided inside XMLUtil.
            XMLUtil.SaveAttribute(poEntryNode, "UnderlyingSymbol", Me.UnderlyingSymbol)
            XMLUtil.SaveAttribute(poEntryNode, "UnderlyingSecurityID", Me.UnderlyingSecurityID)
            XMLUtil.SaveAttribute(poEntryNode, "UnderlyingSecurityIDSource", Me.UnderlyingSecurityIDSource)
        End Sub
    End Class

    ''' <summary>
    ''' Entry of the related-instrument group, written as 1650, 1651 and 1649 after the 1647 count.
    ''' </summary>
    Public Class RelatedInstrument
        Public RelatedSecurityID As Nullable(Of Decimal)
        Public RelatedSecurityIDSource As String = ""
        Public RelatedSymbol As String = ""

        ''' <summary>
        ''' Follows the same pattern as Underlying.AddMessageXML and uses the element name
        ''' RelatedInstrument.
        ''' </summary>
        Public Sub AddMessageXML(poNode As XmlNode)
            Dim poEntryNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "RelatedInstrument", "")
            poNode.AppendChild(poEntryNode)

            XMLUtil.SaveAttribute(poEntryNode, "RelatedSecurityID", Me.RelatedSecurityID)
            XMLUtil.SaveAttribute(poEntryNode, "RelatedSecurityIDSource", Me.RelatedSecurityIDSource)
            XMLUtil.SaveAttribute(poEntryNode, "RelatedSymbol", Me.RelatedSymbol)
        End Sub
    End Class

    ''' <summary>
    ''' Entry of the leg group, written as six tags per leg after the 555 count. Side, ratio, price
    ''' and delta are all held as Decimal, so LegSide is numeric rather than text.
    ''' </summary>
    Public Class Leg
        Public LegSecurityID As Nullable(Of Decimal)
        Public LegSecurityIDSource As String = ""
        Public LegSide As Nullable(Of Decimal)
        Public LegRatioQty As Nullable(Of Decimal)
        Public LegPrice As Nullable(Of Decimal)
        Public LegOptionDelta As Nullable(Of Decimal)

        ''' <summary>
        ''' Writes one Leg child with all six fields as attributes, in the same order as the FIX
        ''' tags.
        ''' </summary>
        Public Sub AddMessageXML(poNode As XmlNode)
            Dim poEntryNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Leg", "")
            poNode.AppendChild(poEntryNode)

            XMLUtil.SaveAttribute(poEntryNode, "LegSecurityID", Me.LegSecurityID)
            XMLUtil.SaveAttribute(poEntryNode, "LegSecurityIDSource", Me.LegSecurityIDSource)
            XMLUtil.SaveAttribute(poEntryNode, "LegSide", Me.LegSide)
            XMLUtil.SaveAttribute(poEntryNode, "LegRatioQty", Me.LegRatioQty)
            XMLUtil.SaveAttribute(poEntryNode, "LegPrice", Me.LegPrice)
            XMLUtil.SaveAttribute(poEntryNode, "LegOptionDelta", Me.LegOptionDelta)
        End Sub
    End Class

    ''' <summary>
    ''' Entry of the feed-type group under count tag 1141; it pairs a feed type string (1022) with a
    ''' depth (264).
    ''' </summary>
    Public Class MDFeedType
        Public MDFeedType As String = ""
        Public MarketDepth As Nullable(Of Decimal)

        ''' <summary>
        ''' Element and attribute names are both MDFeedType, because the class and its field share
        ''' that name.
        ''' </summary>
        Public Sub AddMessageXML(poNode As XmlNode)
            Dim poEntryNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "MDFeedType", "")
            poNode.AppendChild(poEntryNode)

            XMLUtil.SaveAttribute(poEntryNode, "MDFeedType", Me.MDFeedType)
            XMLUtil.SaveAttribute(poEntryNode, "MarketDepth", Me.MarketDepth)
        End Sub
    End Class

    ''' <summary>
    ''' The brackets escape Event, which is a Visual Basic keyword, so the nested class can use that
    ''' name. The brackets are needed wherever the type is named, as in GroupList(Of [Event]).
    ''' </summary>
    Public Class [Event]
        Public EventType As Nullable(Of Decimal)
        ''' <summary>
        ''' EventTime is the only group field held as DateTime. It is written with DateTimeToString
        ''' and arrives either through StringToDateTime or through the DateTime overload of
        ''' ParseTag.
        ''' </summary>
        Public EventTime As Nullable(Of DateTime)

        Public Sub AddMessageXML(poNode As XmlNode)
            Dim poEntryNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Event", "")
            poNode.AppendChild(poEntryNode)

            XMLUtil.SaveAttribute(poEntryNode, "EventType", Me.EventType)
            XMLUtil.SaveAttribute(poEntryNode, "EventTime", Me.EventTime)
        End Sub
    End Class

    ''' <summary>
    ''' Entry of the instrument-attribute group under count tag 870; both its type and its value are
    ''' numeric.
    ''' </summary>
    Public Class InstAttrib
        Public InstAttribType As Nullable(Of Decimal)
        Public InstAttribValue As Nullable(Of Decimal)

        Public Sub AddMessageXML(poNode As XmlNode)
            Dim poEntryNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "InstAttrib", "")
            poNode.AppendChild(poEntryNode)

            XMLUtil.SaveAttribute(poEntryNode, "InstAttribType", Me.InstAttribType)
            XMLUtil.SaveAttribute(poEntryNode, "InstAttribValue", Me.InstAttribValue)
        End Sub
    End Class

    ''' <summary>
    ''' Entry of the lot-type-rule group under count tag 1234, pairing a lot type (1093) with a
    ''' minimum lot size (1231).
    ''' </summary>
    Public Class LotTypeRule
        Public LotType As Nullable(Of Decimal)
        Public MinLotSize As Nullable(Of Decimal)

        Public Sub AddMessageXML(poNode As XmlNode)
            Dim poEntryNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "LotTypeRule", "")
            poNode.AppendChild(poEntryNode)

            XMLUtil.SaveAttribute(poEntryNode, "LotType", Me.LotType)
            XMLUtil.SaveAttribute(poEntryNode, "MinLotSize", Me.MinLotSize)
        End Sub
    End Class

    ''' <summary>
    ''' The number after each scalar field is the tag under which BuildMessageBytes writes it and
    ''' ParseTag reads it. InitMessageData sets the strings to empty, while the Nullable fields
    ''' begin as Nothing.
    ''' </summary>
    Public TotNumReports As Nullable(Of Decimal) ' (911)
    Public SecurityUpdateAction As String ' (980)
    Public LastUpdateTime As Nullable(Of DateTime) ' (779)
    Public ApplID As Nullable(Of Decimal) ' (1180)
    Public MarketSegmentID As Nullable(Of Decimal) ' (1300)
    Public Symbol As String ' (55)
    Public SecurityID As Nullable(Of Decimal) ' (48)
    Public SecurityIDSource As String ' (22)
    Public MaturityMonthYear As String ' (200)
    Public SecurityGroup As String ' (1151)
    Public Asset As String ' (6937)
    Public SecurityType As String ' (167)
    Public CFICode As String ' (461)
    Public PutOrCall As Nullable(Of Decimal) ' (201)
    Public SecuritySubType As String ' (762)
    Public UserDefinedInstrument As String ' (9779)
    Public UnderlyingProduct As Nullable(Of Decimal) ' (462)
    Public SecurityExchange As String ' (207)
    Public MDSecurityTradingStatus As Nullable(Of Decimal) ' (1682)
    Public StrikePrice As Nullable(Of Decimal) ' (202)
    Public StrikeCurrency As String ' (947)
    Public Currency As String ' (15)
    Public SettlCurrency As String ' (120)
    Public MinCabPrice As Nullable(Of Decimal) ' (9850)
    Public PriceRatio As Nullable(Of Decimal) ' (5770)
    Public MatchAlgorithm As String ' (1142)
    Public MinTradeVol As Nullable(Of Decimal) ' (562)
    Public MaxTradeVol As Nullable(Of Decimal) ' (1140)
    Public MinPriceIncrement As Nullable(Of Decimal) ' (969)
    Public MinPriceIncrementAmount As Nullable(Of Decimal) ' (1146)
    Public DisplayFactor As Nullable(Of Decimal) ' (9787)
    Public TickRule As Nullable(Of Decimal) ' (6350)
    Public MainFraction As Nullable(Of Decimal) ' (37702)
    Public SubFraction As Nullable(Of Decimal) ' (37703)
    Public PriceDisplayFormat As Nullable(Of Decimal) ' (9800)
    ''' <summary>
    ''' Each repeating group stays Nothing until InitMessageData assigns an empty list. Their count
    ''' tags are written from Count, not from a stored field.
    ''' </summary>
    Public Underlyings As GroupList(Of Underlying)
    Public RelatedInstruments As GroupList(Of RelatedInstrument)
    Public Legs As GroupList(Of Leg)
    Public MDFeedTypes As GroupList(Of MDFeedType)
    Public Events As GroupList(Of [Event])
    Public InstAttribs As GroupList(Of InstAttrib)
    Public LotTypeRules As GroupList(Of LotTypeRule)
    Public ContractMultiplierUnit As Nullable(Of Decimal) ' (1435)
    Public FlowScheduleType As Nullable(Of Decimal) ' (1439)
    Public ContractMultiplier As Nullable(Of Decimal) ' (231)
    Public UnitOfMeasure As String ' (996)
    Public UnitOfMeasureQty As Nullable(Of Decimal) ' (1147)
    Public DecayQty As Nullable(Of Decimal) ' (5818)
    Public DecayStartDate As Nullable(Of DateTime) ' (5819)
    Public OriginalContractSize As Nullable(Of Decimal) ' (5849)
    Public HighLimitPrice As Nullable(Of Decimal) ' (1149)
    Public LowLimitPrice As Nullable(Of Decimal) ' (1148)
    Public MaxPriceVariation As Nullable(Of Decimal) ' (1143)
    Public TradingReferencePrice As Nullable(Of Decimal) ' (1150)
    Public SettlPriceType As Nullable(Of Decimal) ' (731)
    Public OpenInterestQty As Nullable(Of Decimal) ' (5792)
    Public ClearedVolume As Nullable(Of Decimal) ' (5791)
    Public TradingReferenceDate As Nullable(Of DateTime) ' (5796)
    Public InstrumentGUID As Nullable(Of Decimal) ' (37513)

    ''' <summary>
    ''' Creates an empty message for the caller to fill and serialize; only the type and category go
    ''' to the base.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXSecurityDefinition_CMEMDP3, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Creates a message from received data: the version and raw bytes go to the base constructor
    ''' with the same type and category as the parameterless constructor.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.FIXSecurityDefinition_CMEMDP3, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the message state: base data first, then new group lists and empty strings. The
    ''' Nullable fields declared in this class are not assigned here.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.BaseInitMessageData()
        ' New lists replace any earlier ones, so entries from a previous parse are dropped rather
        ' than added to.
        Me.Underlyings = New GroupList(Of Underlying)
        Me.RelatedInstruments = New GroupList(Of RelatedInstrument)
        Me.Legs = New GroupList(Of Leg)
        Me.MDFeedTypes = New GroupList(Of MDFeedType)
        Me.Events = New GroupList(Of [Event])
        Me.InstAttribs = New GroupList(Of InstAttrib)
        Me.LotTypeRules = New GroupList(Of LotTypeRule)
        ' After this, the build and XML code receive empty strings, not Nothing, for these fields
        ' unless a caller reassigns them.
        Me.SecurityUpdateAction = ""
        Me.Symbol = ""
        Me.SecurityIDSource = ""
        Me.MaturityMonthYear = ""
        Me.SecurityGroup = ""
        Me.Asset = ""
        Me.SecurityType = ""
        Me.CFICode = ""
        Me.SecuritySubType = ""
        Me.UserDefinedInstrument = ""
        Me.SecurityExchange = ""
        Me.StrikeCurrency = ""
        Me.Currency = ""
        Me.SettlCurrency = ""
        Me.MatchAlgorithm = ""
        Me.UnitOfMeasure = ""
    End Sub

    ''' <summary>
    ''' Builds the outgoing text from the base header and then every field through AddTag, with
    ''' False as the last argument each time. Tag order is fixed: a group's count tag comes directly
    ''' before its entries, and each entry repeats its tags in the same order. For example, two legs
    ''' produce 555 with "2", then 602, 603, 624, 623, 566 and 1017 for the first leg, and the same
    ''' six again for the second.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim poMsg As New StringBuilder

        ' The base header text goes first, so this message's own tags always follow it.
        poMsg.Append(BaseBuildMessage())

        ' MatchEventIndicator is not declared in this class but is written here, first after the
        ' header. Numeric and date values pass through DecimalToString and DateTimeToString before
        ' AddTag.
        AddTag(poMsg, "5799", DecimalToString(Me.MatchEventIndicator), False)
        AddTag(poMsg, "911", DecimalToString(Me.TotNumReports), False)
        ' String fields reach AddTag unchanged and are empty when unset after InitMessageData.
        AddTag(poMsg, "980", Me.SecurityUpdateAction, False)
        AddTag(poMsg, "779", DateTimeToString(Me.LastUpdateTime), False)
        AddTag(poMsg, "1180", DecimalToString(Me.ApplID), False)
        AddTag(poMsg, "1300", DecimalToString(Me.MarketSegmentID), False)
        AddTag(poMsg, "55", Me.Symbol, False)
        AddTag(poMsg, "48", DecimalToString(Me.SecurityID), False)
        AddTag(poMsg, "22", Me.SecurityIDSource, False)
        AddTag(poMsg, "200", Me.MaturityMonthYear, False)
        AddTag(poMsg, "1151", Me.SecurityGroup, False)
        AddTag(poMsg, "6937", Me.Asset, False)
        AddTag(poMsg, "167", Me.SecurityType, False)
        AddTag(poMsg, "461", Me.CFICode, False)
        AddTag(poMsg, "201", DecimalToString(Me.PutOrCall), False)
        AddTag(poMsg, "762", Me.SecuritySubType, False)
        AddTag(poMsg, "9779", Me.UserDefinedInstrument, False)
        AddTag(poMsg, "462", DecimalToString(Me.UnderlyingProduct), False)
        AddTag(poMsg, "207", Me.SecurityExchange, False)
        AddTag(poMsg, "1682", DecimalToString(Me.MDSecurityTradingStatus), False)
        AddTag(poMsg, "202", DecimalToString(Me.StrikePrice), False)
        AddTag(poMsg, "947", Me.StrikeCurrency, False)
        AddTag(poMsg, "15", Me.Currency, False)
        AddTag(poMsg, "120", Me.SettlCurrency, False)
        AddTag(poMsg, "9850", DecimalToString(Me.MinCabPrice), False)
        AddTag(poMsg, "5770", DecimalToString(Me.PriceRatio), False)
        AddTag(poMsg, "1142", Me.MatchAlgorithm, False)
        AddTag(poMsg, "562", DecimalToString(Me.MinTradeVol), False)
        AddTag(poMsg, "1140", DecimalToString(Me.MaxTradeVol), False)
        AddTag(poMsg, "969", DecimalToString(Me.MinPriceIncrement), False)
        AddTag(poMsg, "1146", DecimalToString(Me.MinPriceIncrementAmount), False)
        AddTag(poMsg, "9787", DecimalToString(Me.DisplayFactor), False)
        AddTag(poMsg, "6350", DecimalToString(Me.TickRule), False)
        AddTag(poMsg, "37702", DecimalToString(Me.MainFraction), False)
        AddTag(poMsg, "37703", DecimalToString(Me.SubFraction), False)
        AddTag(poMsg, "9800", DecimalToString(Me.PriceDisplayFormat), False)
        ' CStr of Count is written even for an empty list, so an empty group passes "0" to AddTag
        ' and the loop adds nothing.
        AddTag(poMsg, "711", CStr(Me.Underlyings.Count), False)
        ' Entries are written in list order, which is the order a reader of the bytes receives
        ' them.
        For Each item In Me.Underlyings
            AddTag(poMsg, "311", item.UnderlyingSymbol, False)
            AddTag(poMsg, "309", DecimalToString(item.UnderlyingSecurityID), False)
            AddTag(poMsg, "305", item.UnderlyingSecurityIDSource, False)
        Next
        ' Same layout as the underlyings: the count comes first, then three tags per related
        ' instrument.
        AddTag(poMsg, "1647", CStr(Me.RelatedInstruments.Count), False)
        For Each item In Me.RelatedInstruments
            AddTag(poMsg, "1650", DecimalToString(item.RelatedSecurityID), False)
            AddTag(poMsg, "1651", item.RelatedSecurityIDSource, False)
            AddTag(poMsg, "1649", item.RelatedSymbol, False)
        Next
        AddTag(poMsg, "555", CStr(Me.Legs.Count), False)
        For Each item In Me.Legs
            AddTag(poMsg, "602", DecimalToString(item.LegSecurityID), False)
            AddTag(poMsg, "603", item.LegSecurityIDSource, False)
            AddTag(poMsg, "624", DecimalToString(item.LegSide), False)
            AddTag(poMsg, "623", DecimalToString(item.LegRatioQty), False)
            AddTag(poMsg, "566", DecimalToString(item.LegPrice), False)
            AddTag(poMsg, "1017", DecimalToString(item.LegOptionDelta), False)
        Next
        ' The remaining groups use the same count-then-entries layout: 1141 for feed types, 864
        ' for events, 870 for attributes and 1234 for lot-type rules.
        AddTag(poMsg, "1141", CStr(Me.MDFeedTypes.Count), False)
        For Each item In Me.MDFeedTypes
            AddTag(poMsg, "1022", item.MDFeedType, False)
            AddTag(poMsg, "264", DecimalToString(item.MarketDepth), False)
        Next
        AddTag(poMsg, "864", CStr(Me.Events.Count), False)
        For Each item In Me.Events
            AddTag(poMsg, "865", DecimalToString(item.EventType), False)
            ' Event time is the only group value formatted with DateTimeToString.
            AddTag(poMsg, "1145", DateTimeToString(item.EventTime), False)
        Next
        AddTag(poMsg, "870", CStr(Me.InstAttribs.Count), False)
        For Each item In Me.InstAttribs
            AddTag(poMsg, "871", DecimalToString(item.InstAttribType), False)
            AddTag(poMsg, "872", DecimalToString(item.InstAttribValue), False)
        Next
        AddTag(poMsg, "1234", CStr(Me.LotTypeRules.Count), False)
        For Each item In Me.LotTypeRules
            AddTag(poMsg, "1093", DecimalToString(item.LotType), False)
            AddTag(poMsg, "1231", DecimalToString(item.MinLotSize), False)
        Next
        ' The remaining scalar fields come after all the groups, so moving a group or a field
        ' changes the tag order that readers of these bytes see.
        AddTag(poMsg, "1435", DecimalToString(Me.ContractMultiplierUnit), False)
        AddTag(poMsg, "1439", DecimalToString(Me.FlowScheduleType), False)
        AddTag(poMsg, "231", DecimalToString(Me.ContractMultiplier), False)
        AddTag(poMsg, "996", Me.UnitOfMeasure, False)
        AddTag(poMsg, "1147", DecimalToString(Me.UnitOfMeasureQty), False)
        AddTag(poMsg, "5818", DecimalToString(Me.DecayQty), False)
        AddTag(poMsg, "5819", DateTimeToString(Me.DecayStartDate), False)
        AddTag(poMsg, "5849", DecimalToString(Me.OriginalContractSize), False)
        AddTag(poMsg, "1149", DecimalToString(Me.HighLimitPrice), False)
        AddTag(poMsg, "1148", DecimalToString(Me.LowLimitPrice), False)
        AddTag(poMsg, "1143", DecimalToString(Me.MaxPriceVariation), False)
        AddTag(poMsg, "1150", DecimalToString(Me.TradingReferencePrice), False)
        AddTag(poMsg, "731", DecimalToString(Me.SettlPriceType), False)
        AddTag(poMsg, "5792", DecimalToString(Me.OpenInterestQty), False)
        AddTag(poMsg, "5791", DecimalToString(Me.ClearedVolume), False)
        AddTag(poMsg, "5796", DateTimeToString(Me.TradingReferenceDate), False)
        AddTag(poMsg, "37513", DecimalToString(Me.InstrumentGUID), False)

        ' Encoding.ASCII replaces every character outside the ASCII range with a question mark, so
        ' non-ASCII text in string fields does not survive this step.
        Return Encoding.ASCII.GetBytes(poMsg.ToString)
    End Function

    ''' <summary>
    ''' String overload of tag parsing. It converts numeric tags with StringToDecimal and date tags
    ''' with StringToDateTime, and stores string tags as given. It returns True when the tag belongs
    ''' to this message and False otherwise, leaving all fields untouched. A repeated scalar tag
    ''' overwrites the earlier value.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        Select Case piTag
            Case 5799
                Me.MatchEventIndicator = StringToDecimal(psValue)
            Case 911
                Me.TotNumReports = StringToDecimal(psValue)
            Case 980
                Me.SecurityUpdateAction = psValue
            Case 779
                Me.LastUpdateTime = StringToDateTime(psValue)
            Case 1180
                Me.ApplID = StringToDecimal(psValue)
            Case 1300
                Me.MarketSegmentID = StringToDecimal(psValue)
            Case 55
                Me.Symbol = psValue
            Case 48
                Me.SecurityID = StringToDecimal(psValue)
            Case 22
                Me.SecurityIDSource = psValue
            Case 200
                Me.MaturityMonthYear = psValue
            Case 1151
                Me.SecurityGroup = psValue
            Case 6937
                Me.Asset = psValue
            Case 167
                Me.SecurityType = psValue
            Case 461
                Me.CFICode = psValue
            Case 201
                Me.PutOrCall = StringToDecimal(psValue)
            Case 762
                Me.SecuritySubType = psValue
            Case 9779
                Me.UserDefinedInstrument = psValue
            Case 462
                Me.UnderlyingProduct = StringToDecimal(psValue)
            Case 207
                Me.SecurityExchange = psValue
            Case 1682
                Me.MDSecurityTradingStatus = StringToDecimal(psValue)
            Case 202
                Me.StrikePrice = StringToDecimal(psValue)
            Case 947
                Me.StrikeCurrency = psValue
            Case 15
                Me.Currency = psValue
            Case 120
                Me.SettlCurrency = psValue
            Case 9850
                Me.MinCabPrice = StringToDecimal(psValue)
            Case 5770
                Me.PriceRatio = StringToDecimal(psValue)
            Case 1142
                Me.MatchAlgorithm = psValue
            Case 562
                Me.MinTradeVol = StringToDecimal(psValue)
            Case 1140
                Me.MaxTradeVol = StringToDecimal(psValue)
            Case 969
                Me.MinPriceIncrement = StringToDecimal(psValue)
            Case 1146
                Me.MinPriceIncrementAmount = StringToDecimal(psValue)
            Case 9787
                Me.DisplayFactor = StringToDecimal(psValue)
            Case 6350
                Me.TickRule = StringToDecimal(psValue)
            Case 37702
                Me.MainFraction = StringToDecimal(psValue)
            Case 37703
                Me.SubFraction = StringToDecimal(psValue)
            Case 9800
                Me.PriceDisplayFormat = StringToDecimal(psValue)
            ' A group count tag only records itself in LastGroupTag. The count in psValue is not
            ' stored, and entries are reached through GetActive as their own tags arrive.
            Case 711
                Me.LastGroupTag = piTag
            ' Each entry tag asks GetActive for an entry, passing the tag number, and assigns to
            ' it. For example, tag 311 with "ABC" sets UnderlyingSymbol to ABC on the Underlying
            ' that GetActive returns for 311.
            Case 311
                Me.Underlyings.GetActive(piTag).UnderlyingSymbol = psValue
            Case 309
                Me.Underlyings.GetActive(piTag).UnderlyingSecurityID = StringToDecimal(psValue)
            Case 305
                Me.Underlyings.GetActive(piTag).UnderlyingSecurityIDSource = psValue
            Case 1647
                Me.LastGroupTag = piTag
            Case 1650
                Me.RelatedInstruments.GetActive(piTag).RelatedSecurityID = StringToDecimal(psValue)
            Case 1651
                Me.RelatedInstruments.GetActive(piTag).RelatedSecurityIDSource = psValue
            Case 1649
                Me.RelatedInstruments.GetActive(piTag).RelatedSymbol = psValue
            Case 555
                Me.LastGroupTag = piTag
            ' Leg tags follow the same rule; 602 with "123" stores 123 as LegSecurityID on the
            ' returned leg after conversion by StringToDecimal.
            Case 602
                Me.Legs.GetActive(piTag).LegSecurityID = StringToDecimal(psValue)
            Case 603
                Me.Legs.GetActive(piTag).LegSecurityIDSource = psValue
            Case 624
                Me.Legs.GetActive(piTag).LegSide = StringToDecimal(psValue)
            Case 623
                Me.Legs.GetActive(piTag).LegRatioQty = StringToDecimal(psValue)
            Case 566
                Me.Legs.GetActive(piTag).LegPrice = StringToDecimal(psValue)
            Case 1017
                Me.Legs.GetActive(piTag).LegOptionDelta = StringToDecimal(psValue)
            Case 1141
                Me.LastGroupTag = piTag
            Case 1022
                Me.MDFeedTypes.GetActive(piTag).MDFeedType = psValue
            Case 264
                Me.MDFeedTypes.GetActive(piTag).MarketDepth = StringToDecimal(psValue)
            Case 864
                Me.LastGroupTag = piTag
            Case 865
                Me.Events.GetActive(piTag).EventType = StringToDecimal(psValue)
            Case 1145
                Me.Events.GetActive(piTag).EventTime = StringToDateTime(psValue)
            Case 870
                Me.LastGroupTag = piTag
            Case 871
                Me.InstAttribs.GetActive(piTag).InstAttribType = StringToDecimal(psValue)
            Case 872
                Me.InstAttribs.GetActive(piTag).InstAttribValue = StringToDecimal(psValue)
            Case 1234
                Me.LastGroupTag = piTag
            Case 1093
                Me.LotTypeRules.GetActive(piTag).LotType = StringToDecimal(psValue)
            Case 1231
                Me.LotTypeRules.GetActive(piTag).MinLotSize = StringToDecimal(psValue)
            Case 1435
                Me.ContractMultiplierUnit = StringToDecimal(psValue)
            Case 1439
                Me.FlowScheduleType = StringToDecimal(psValue)
            Case 231
                Me.ContractMultiplier = StringToDecimal(psValue)
            Case 996
                Me.UnitOfMeasure = psValue
            Case 1147
                Me.UnitOfMeasureQty = StringToDecimal(psValue)
            Case 5818
                Me.DecayQty = StringToDecimal(psValue)
            Case 5819
                Me.DecayStartDate = StringToDateTime(psValue)
            Case 5849
                Me.OriginalContractSize = StringToDecimal(psValue)
            Case 1149
                Me.HighLimitPrice = StringToDecimal(psValue)
            Case 1148
                Me.LowLimitPrice = StringToDecimal(psValue)
            Case 1143
                Me.MaxPriceVariation = StringToDecimal(psValue)
            Case 1150
                Me.TradingReferencePrice = StringToDecimal(psValue)
            Case 731
                Me.SettlPriceType = StringToDecimal(psValue)
            Case 5792
                Me.OpenInterestQty = StringToDecimal(psValue)
            Case 5791
                Me.ClearedVolume = StringToDecimal(psValue)
            Case 5796
                Me.TradingReferenceDate = StringToDateTime(psValue)
            Case 37513
                Me.InstrumentGUID = StringToDecimal(psValue)
            ' Unknown tags produce False, so the caller decides what happens to them.
            Case Else
                Return False
        End Select

        ' Reached only through a matched case, each of which has assigned a field or LastGroupTag.
        Return True
    End Function

    ''' <summary>
    ''' DateTime overload: handles only the four date tags 779, 1145, 5819 and 5796 and assigns
    ''' pdValue, which may be Nothing, without conversion. Every other tag returns False, including
    ''' tags the string overload accepts.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, pdValue As Nullable(Of DateTime)) As Boolean
        Select Case piTag
            ' These targets match the StringToDateTime cases of the string overload, so a date
            ' ends up in the same field whichever overload delivers it.
            Case 779
                Me.LastUpdateTime = pdValue
            Case 1145
                Me.Events.GetActive(piTag).EventTime = pdValue
            Case 5819
                Me.DecayStartDate = pdValue
            Case 5796
                Me.TradingReferenceDate = pdValue
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Decimal overload: covers the numeric scalar and group tags plus the seven count tags. String
    ''' tags and date tags fall to Case Else and return False, so they need the string or DateTime
    ''' overload.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, pdecValue As Nullable(Of Decimal)) As Boolean
        Select Case piTag
            Case 5799
                Me.MatchEventIndicator = pdecValue
            Case 911
                Me.TotNumReports = pdecValue
            Case 1180
                Me.ApplID = pdecValue
            Case 1300
                Me.MarketSegmentID = pdecValue
            Case 48
                Me.SecurityID = pdecValue
            Case 201
                Me.PutOrCall = pdecValue
            Case 462
                Me.UnderlyingProduct = pdecValue
            Case 1682
                Me.MDSecurityTradingStatus = pdecValue
            Case 202
                Me.StrikePrice = pdecValue
            Case 9850
                Me.MinCabPrice = pdecValue
            Case 5770
                Me.PriceRatio = pdecValue
            Case 562
                Me.MinTradeVol = pdecValue
            Case 1140
                Me.MaxTradeVol = pdecValue
            Case 969
                Me.MinPriceIncrement = pdecValue
            Case 1146
                Me.MinPriceIncrementAmount = pdecValue
            Case 9787
                Me.DisplayFactor = pdecValue
            Case 6350
                Me.TickRule = pdecValue
            Case 37702
                Me.MainFraction = pdecValue
            Case 37703
                Me.SubFraction = pdecValue
            Case 9800
                Me.PriceDisplayFormat = pdecValue
            ' A count delivered as a Decimal is ignored here too; only the tag is kept in
            ' LastGroupTag.
            Case 711
                Me.LastGroupTag = piTag
            ' Group fields go through GetActive in the same way as in the string overload.
            Case 309
                Me.Underlyings.GetActive(piTag).UnderlyingSecurityID = pdecValue
            Case 1647
                Me.LastGroupTag = piTag
            Case 1650
                Me.RelatedInstruments.GetActive(piTag).RelatedSecurityID = pdecValue
            Case 555
                Me.LastGroupTag = piTag
            Case 602
                Me.Legs.GetActive(piTag).LegSecurityID = pdecValue
            Case 624
                Me.Legs.GetActive(piTag).LegSide = pdecValue
            Case 623
                Me.Legs.GetActive(piTag).LegRatioQty = pdecValue
            Case 566
                Me.Legs.GetActive(piTag).LegPrice = pdecValue
            Case 1017
                Me.Legs.GetActive(piTag).LegOptionDelta = pdecValue
            Case 1141
                Me.LastGroupTag = piTag
            Case 264
                Me.MDFeedTypes.GetActive(piTag).MarketDepth = pdecValue
            Case 864
                Me.LastGroupTag = piTag
            Case 865
                Me.Events.GetActive(piTag).EventType = pdecValue
            Case 870
                Me.LastGroupTag = piTag
            Case 871
                Me.InstAttribs.GetActive(piTag).InstAttribType = pdecValue
            Case 872
                Me.InstAttribs.GetActive(piTag).InstAttribValue = pdecValue
            Case 1234
                Me.LastGroupTag = piTag
            Case 1093
                Me.LotTypeRules.GetActive(piTag).LotType = pdecValue
            Case 1231
                Me.LotTypeRules.GetActive(piTag).MinLotSize = pdecValue
            Case 1435
                Me.ContractMultiplierUnit = pdecValue
            Case 1439
                Me.FlowScheduleType = pdecValue
            Case 231
                Me.ContractMultiplier = pdecValue
            Case 1147
                Me.UnitOfMeasureQty = pdecValue
            Case 5818
                Me.DecayQty = pdecValue
            Case 5849
                Me.OriginalContractSize = pdecValue
            Case 1149
                Me.HighLimitPrice = pdecValue
            Case 1148
                Me.LowLimitPrice = pdecValue
            Case 1143
                Me.MaxPriceVariation = pdecValue
            Case 1150
                Me.TradingReferencePrice = pdecValue
            Case 731
                Me.SettlPriceType = pdecValue
            Case 5792
                Me.OpenInterestQty = pdecValue
            Case 5791
                Me.ClearedVolume = pdecValue
            Case 37513
                Me.InstrumentGUID = pdecValue
            ' Tags such as 55 or 980, which carry text, return False in this overload.
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Renders the current state as one element named after MessageType. It carries the base
    ''' attributes and every scalar field as an attribute, followed by one child element per group
    ''' entry. It returns only that element's markup, not a full document.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim poDoc As New XmlDocument
        ' The document exists only to create and hold the element; the entry classes use its
        ' OwnerDocument in AddMessageXML.
        Dim poMessageNode As XmlNode = poDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        poDoc.AppendChild(poMessageNode)

        ' Base attributes are written before this class's fields, so they come first on the
        ' element.
        Me.SaveBaseAttributes(poMessageNode)

        ' All scalar attributes are written before any child element, unlike the tag output, where
        ' the groups sit between scalar fields.
        XMLUtil.SaveAttribute(poMessageNode, "MatchEventIndicator", Me.MatchEventIndicator)
        XMLUtil.SaveAttribute(poMessageNode, "TotNumReports", Me.TotNumReports)
        XMLUtil.SaveAttribute(poMessageNode, "SecurityUpdateAction", Me.SecurityUpdateAction)
        XMLUtil.SaveAttribute(poMessageNode, "LastUpdateTime", Me.LastUpdateTime)
        XMLUtil.SaveAttribute(poMessageNode, "ApplID", Me.ApplID)
        XMLUtil.SaveAttribute(poMessageNode, "MarketSegmentID", Me.MarketSegmentID)
        XMLUtil.SaveAttribute(poMessageNode, "Symbol", Me.Symbol)
        XMLUtil.SaveAttribute(poMessageNode, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(poMessageNode, "SecurityIDSource", Me.SecurityIDSource)
        XMLUtil.SaveAttribute(poMessageNode, "MaturityMonthYear", Me.MaturityMonthYear)
        XMLUtil.SaveAttribute(poMessageNode, "SecurityGroup", Me.SecurityGroup)
        XMLUtil.SaveAttribute(poMessageNode, "Asset", Me.Asset)
        XMLUtil.SaveAttribute(poMessageNode, "SecurityType", Me.SecurityType)
        XMLUtil.SaveAttribute(poMessageNode, "CFICode", Me.CFICode)
        XMLUtil.SaveAttribute(poMessageNode, "PutOrCall", Me.PutOrCall)
        XMLUtil.SaveAttribute(poMessageNode, "SecuritySubType", Me.SecuritySubType)
        XMLUtil.SaveAttribute(poMessageNode, "UserDefinedInstrument", Me.UserDefinedInstrument)
        XMLUtil.SaveAttribute(poMessageNode, "UnderlyingProduct", Me.UnderlyingProduct)
        XMLUtil.SaveAttribute(poMessageNode, "SecurityExchange", Me.SecurityExchange)
        XMLUtil.SaveAttribute(poMessageNode, "MDSecurityTradingStatus", Me.MDSecurityTradingStatus)
        XMLUtil.SaveAttribute(poMessageNode, "StrikePrice", Me.StrikePrice)
        XMLUtil.SaveAttribute(poMessageNode, "StrikeCurrency", Me.StrikeCurrency)
        XMLUtil.SaveAttribute(poMessageNode, "Currency", Me.Currency)
        XMLUtil.SaveAttribute(poMessageNode, "SettlCurrency", Me.SettlCurrency)
        XMLUtil.SaveAttribute(poMessageNode, "MinCabPrice", Me.MinCabPrice)
        XMLUtil.SaveAttribute(poMessageNode, "PriceRatio", Me.PriceRatio)
        XMLUtil.SaveAttribute(poMessageNode, "MatchAlgorithm", Me.MatchAlgorithm)
        XMLUtil.SaveAttribute(poMessageNode, "MinTradeVol", Me.MinTradeVol)
        XMLUtil.SaveAttribute(poMessageNode, "MaxTradeVol", Me.MaxTradeVol)
        XMLUtil.SaveAttribute(poMessageNode, "MinPriceIncrement", Me.MinPriceIncrement)
        XMLUtil.SaveAttribute(poMessageNode, "MinPriceIncrementAmount", Me.MinPriceIncrementAmount)
        XMLUtil.SaveAttribute(poMessageNode, "DisplayFactor", Me.DisplayFactor)
        XMLUtil.SaveAttribute(poMessageNode, "TickRule", Me.TickRule)
        XMLUtil.SaveAttribute(poMessageNode, "MainFraction", Me.MainFraction)
        XMLUtil.SaveAttribute(poMessageNode, "SubFraction", Me.SubFraction)
        XMLUtil.SaveAttribute(poMessageNode, "PriceDisplayFormat", Me.PriceDisplayFormat)
        XMLUtil.SaveAttribute(poMessageNode, "ContractMultiplierUnit", Me.ContractMultiplierUnit)
        XMLUtil.SaveAttribute(poMessageNode, "FlowScheduleType", Me.FlowScheduleType)
        XMLUtil.SaveAttribute(poMessageNode, "ContractMultiplier", Me.ContractMultiplier)
        XMLUtil.SaveAttribute(poMessageNode, "UnitOfMeasure", Me.UnitOfMeasure)
        XMLUtil.SaveAttribute(poMessageNode, "UnitOfMeasureQty", Me.UnitOfMeasureQty)
        XMLUtil.SaveAttribute(poMessageNode, "DecayQty", Me.DecayQty)
        XMLUtil.SaveAttribute(poMessageNode, "DecayStartDate", Me.DecayStartDate)
        XMLUtil.SaveAttribute(poMessageNode, "OriginalContractSize", Me.OriginalContractSize)
        XMLUtil.SaveAttribute(poMessageNode, "HighLimitPrice", Me.HighLimitPrice)
        XMLUtil.SaveAttribute(poMessageNode, "LowLimitPrice", Me.LowLimitPrice)
        XMLUtil.SaveAttribute(poMessageNode, "MaxPriceVariation", Me.MaxPriceVariation)
        XMLUtil.SaveAttribute(poMessageNode, "TradingReferencePrice", Me.TradingReferencePrice)
        XMLUtil.SaveAttribute(poMessageNode, "SettlPriceType", Me.SettlPriceType)
        XMLUtil.SaveAttribute(poMessageNode, "OpenInterestQty", Me.OpenInterestQty)
        XMLUtil.SaveAttribute(poMessageNode, "ClearedVolume", Me.ClearedVolume)
        XMLUtil.SaveAttribute(poMessageNode, "TradingReferenceDate", Me.TradingReferenceDate)
        XMLUtil.SaveAttribute(poMessageNode, "InstrumentGUID", Me.InstrumentGUID)
        ' No count attributes are written; a group's size is its number of children. Groups appear
        ' in a fixed order: underlyings, related instruments, legs, feed types, events, attributes
        ' and lot-type rules.
        For Each item In Me.Underlyings
            item.AddMessageXML(poMessageNode)
        Next
        For Each item In Me.RelatedInstruments
            item.AddMessageXML(poMessageNode)
        Next
        For Each item In Me.Legs
            item.AddMessageXML(poMessageNode)
        Next
        For Each item In Me.MDFeedTypes
            item.AddMessageXML(poMessageNode)
        Next
        For Each item In Me.Events
            item.AddMessageXML(poMessageNode)
        Next
        For Each item In Me.InstAttribs
            item.AddMessageXML(poMessageNode)
        Next
        For Each item In Me.LotTypeRules
            item.AddMessageXML(poMessageNode)
        Next

        ' OuterXml includes every child, and an empty group simply adds no element.
        Return poMessageNode.OuterXml
    End Function

End Class
