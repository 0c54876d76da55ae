' Defines a family of market-data message classes built on one shared base. The base holds the
' packet sequence number (tag 34), the transact time, the match-event indicator and the
' nullable-value converters used to turn fields to and from text. Each concrete message builds its
' byte form from the base's tag-34 text followed by its own tags, encoded as ASCII. The
' incremental message's ParseTag overloads ask the inherited overload first and then fall back to
' their own tag switch, routing tags shared by its two repeating groups through LastGroupTag. XML
' output mirrors the same fields as attributes, with one child element per group entry.
#Region "Base..."
''' <summary>
''' Shared base for the messages below, adding the fields and conversions they use on top of
''' MsgFIXRoot.
''' </summary>
Public MustInherit Class MsgFIXBase_CMEMDP3
    Inherits MsgFIXRoot

    ''' <summary>
    ''' Packet sequence number carried as tag 34; it is the only field the base itself writes and
    ''' parses.
    ''' </summary>
    Public PacketSeqNum As Long
    ''' <summary>
    ''' Tag 60, written and read only by the incremental message; Nothing means absent and is
    ''' written as an empty value.
    ''' </summary>
    Public TransactTime As DateTime?
    ''' <summary>
    ''' Tag 5799, kept as a nullable decimal so that an absent value and zero stay distinct.
    ''' </summary>
    Public MatchEventIndicator As Decimal?
    ''' <summary>
    ''' Header tag (268 or 37705) of the repeating group most recently opened during parsing; the
    ''' incremental message uses it to decide which group receives tags 37, 37707, 37706 and 37708,
    ''' which occur in both groups.
    ''' </summary>
    Public LastGroupTag As Integer

    ''' <summary>
    ''' Constructor for a new, empty message of the given type and category.
    ''' </summary>
    Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory)
        MyBase.New(penMsgType, penCatagory)
    End Sub

    ''' <summary>
    ''' Constructor for a message rebuilt from received data; the version and raw bytes are passed
    ''' straight to the root.
    ''' </summary>
    Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(penMsgType, penCatagory, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Called first by each subclass's InitMessageData; the base has no state of its own to reset
    ''' here.
    ''' </summary>
    Protected Sub BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' Produces the text for the field common to every message, tag 34; subclasses append their own
    ''' tags after it, so the sequence number always leads the built message.
    ''' </summary>
    Protected Function BaseBuildMessage() As String
        Dim bld As New Text.StringBuilder

        AddTag(bld, "34", Convert.ToString(PacketSeqNum), False)

        Return bld.ToString
    End Function

    ''' <summary>
    ''' Claims tag 34 and returns False for any other tag, so the caller's own switch can try it.
    ''' Convert.ToInt64 throws on non-numeric or out-of-range text, and nothing here catches it.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Select Case piTag
            Case 34
                PacketSeqNum = Convert.ToInt64(psValue)
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Same as the string overload, but for an already-decoded integer; a Nothing value becomes 0
    ''' through GetValueOrDefault, so an absent tag 34 cannot be told apart from sequence number 0.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal plValue As Long?) As Boolean
        Select Case piTag
            Case 34
                PacketSeqNum = plValue.GetValueOrDefault()
            Case Else
                Return False
        End Select

        Return True
    End Function


    ''' <summary>
    ''' Writes the attributes every message's XML root carries, the template and the sequence
    ''' number; each BuildMessageXML calls this before adding its own attributes.
    ''' </summary>
    Protected Overloads Sub SaveBaseAttributes(ByVal poRoot As Xml.XmlNode)
        XMLUtil.SaveAttribute(poRoot, "Template", FixFastTemplate)
        XMLUtil.SaveAttribute(poRoot, "PacketSeqNum", PacketSeqNum)
    End Sub

    ''' <summary>
    ''' Formats as an eight-digit date, a hyphen and a 24-hour time with seven fractional-second
    ''' digits, in the invariant culture so the output does not vary with machine settings; this is
    ''' exactly the pattern StringToDateTime accepts, so values round-trip.
    ''' </summary>
    Protected Function DateTimeToString(ByVal pdDateTime As DateTime?) As String
        If pdDateTime Is Nothing Then Return "" Else Return pdDateTime.Value.ToString("yyyyMMdd-HH:mm:ss.fffffff", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Inverse of DateTimeToString. Blank input gives Nothing, and so does any text that does not
    ''' match the pattern exactly, for example a time with three fractional digits instead of seven,
    ''' because an exact parse of fffffff needs all seven.
    ''' </summary>
    Protected Function StringToDateTime(ByVal psDateTime As String) As DateTime?
        ' The catch makes the function return Nothing rather than throw on any failure.
        Try
            If String.IsNullOrWhiteSpace(psDateTime) Then
                StringToDateTime = Nothing
            Else
                Dim dDateTime As DateTime

                If DateTime.TryParseExact(psDateTime, "yyyyMMdd-HH:mm:ss.fffffff", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dDateTime) Then
                    StringToDateTime = dDateTime
                Else
                    StringToDateTime = Nothing
                End If
            End If
        Catch ex As Exception
            StringToDateTime = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string; other values use Decimal.ToString in the current culture,
    ''' which is also the culture StringToDecimal's Convert.ToDecimal reads with.
    ''' </summary>
    Protected Function DecimalToString(ByVal pdecDecimal As Decimal?) As String
        If pdecDecimal Is Nothing Then Return "" Else Return pdecDecimal.Value.ToString
    End Function

    ''' <summary>
    ''' Blank text gives Nothing. Text Convert.ToDecimal cannot read, such as "abc" or a number
    ''' beyond Decimal's range, throws and is caught, also giving Nothing, so a malformed field is
    ''' stored as absent instead of failing the parse.
    ''' </summary>
    Protected Function StringToDecimal(ByVal psDecimal As String) As Decimal?
        Try
            If String.IsNullOrWhiteSpace(psDecimal) Then
                Return Nothing
            Else
                Return Convert.ToDecimal(psDecimal)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class

#End Region

#Region "Message Classes..."
''' <summary>
''' Message with no fields of its own, only the base sequence number.
''' </summary>
Public Class MsgFIXEndOfSecurityDefinition_CMEMDP3
    Inherits MsgFIXBase_CMEMDP3

    Sub New()
        MyBase.New(MessageType.FIXEndOfSecurityDefinition_CMEMDP3, MessageCategory.Misc)
    End Sub

    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.FIXEndOfSecurityDefinition_CMEMDP3, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' There is nothing to initialise beyond the base.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' The byte form is just the base tag-34 text encoded as ASCII.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim bld As New Text.StringBuilder

        bld.Append(BaseBuildMessage())

        ' Encoding.ASCII replaces any non-ASCII character with "?".
        Return Text.Encoding.ASCII.GetBytes(bld.ToString)
    End Function

    ''' <summary>
    ''' Recognises no tags here: every tag yields False.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Select Case piTag
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' XML form: a root element named after the message type, carrying only the base attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New Xml.XmlDocument

        ' Create root element...
        Dim oRoot As Xml.XmlNode
        oRoot = doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(oRoot)

        ' Save attributes... 
        SaveBaseAttributes(oRoot)

        Return oRoot.OuterXml
    End Function
End Class
#End Region
''' <summary>
''' Same layout as the end-of-security-definition message: only the base sequence number, with no
''' fields of its own.
''' </summary>
Public Class MsgFIXEndOfSnapshot_CMEMDP3
    Inherits MsgFIXBase_CMEMDP3

    Sub New()
        MyBase.New(MessageType.FIXEndOfSnapshot_CMEMDP3, MessageCategory.Misc)
    End Sub

    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.FIXEndOfSnapshot_CMEMDP3, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' The byte form is the base tag-34 text alone, encoded as ASCII.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim bld As New Text.StringBuilder

        bld.Append(BaseBuildMessage())

        Return Text.Encoding.ASCII.GetBytes(bld.ToString)
    End Function

    ''' <summary>
    ''' Recognises no tags here: every tag yields False.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Select Case piTag
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' XML form: the root element with the base attributes only.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New Xml.XmlDocument

        ' Create root element...
        Dim oRoot As Xml.XmlNode
        oRoot = doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(oRoot)

        ' Save attributes... 
        SaveBaseAttributes(oRoot)

        Return oRoot.OuterXml
    End Function
End Class
''' <summary>
''' Heartbeat message with no fields of its own; it keeps the inherited ParseTag overloads, so tag
''' 34 is parsed by the base.
''' </summary>
Public Class MsgFIXHeartbeat_CMEMDP3
    Inherits MsgFIXBase_CMEMDP3

    Sub New()
        MyBase.New(MessageType.FIXHeartbeat_CMEMDP3, MessageCategory.Misc)
    End Sub

    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.FIXHeartbeat_CMEMDP3, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' The byte form is the base tag-34 text alone, encoded as ASCII.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim bld As New Text.StringBuilder

        bld.Append(BaseBuildMessage())

        Return Text.Encoding.ASCII.GetBytes(bld.ToString)
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New Xml.XmlDocument

        ' Create root element...
        Dim oRoot As Xml.XmlNode
        oRoot = doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(oRoot)

        ' Save attributes... 
        SaveBaseAttributes(oRoot)

        Return oRoot.OuterXml
    End Function
End Class
''' <summary>
''' Incremental market-data message: header fields plus two repeating groups, MDEntries under count
''' tag 268 and OrderIDEntries under count tag 37705.
''' </summary>
Public Class MsgFIXMarketDataIncremental_CMEMDP3
    Inherits MsgFIXBase_CMEMDP3

#Region "Message Variables..."
    ''' <summary>
    ''' Entries of the 268 group, filled in parse order through GetActive.
    ''' </summary>
    Public MDEntries As GroupList(Of MDEntry)
    ''' <summary>
    ''' Entries of the 37705 group, filled the same way once that header has been parsed.
    ''' </summary>
    Public OrderIDEntries As GroupList(Of OrderIDEntry)
#End Region

#Region "Message Methods..."
    Sub New()
        MyBase.New(MessageType.FIXMarketDataIncremental_CMEMDP3, MessageCategory.Order)
    End Sub

    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.FIXMarketDataIncremental_CMEMDP3, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

#Region "Init..."
    ''' <summary>
    ''' Creates fresh, empty group lists. ParseTag, BuildMessageBytes and BuildMessageXML all
    ''' dereference these lists, and nothing else here assigns them, so this must run before any of
    ''' those methods.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        MDEntries = New GroupList(Of MDEntry)
        OrderIDEntries = New GroupList(Of OrderIDEntry)
    End Sub
#End Region
#Region "Bytes..."
    ''' <summary>
    ''' Writes base tag 34, then 60 and 5799, then the 268 count followed by each MDEntry's tags in
    ''' a fixed order, then the 37705 count followed by each OrderIDEntry's tags. The whole 268
    ''' group must come before the 37705 header: when this text is parsed back, LastGroupTag
    ''' switches at 37705, which sends tags 37, 37707, 37706 and 37708 to the right group.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim bld As New Text.StringBuilder

        bld.Append(BaseBuildMessage())

        AddTag(bld, "60", DateTimeToString(TransactTime), False)
        AddTag(bld, "5799", DecimalToString(MatchEventIndicator), False)
        ' The count is written, but parsing never reads it back; 268 only marks the start of the
        ' group.
        AddTag(bld, "268", MDEntries.Count, False)
        For Each grp In MDEntries
            ' With two entries, each tag from 279 to 37719 appears twice, once per entry, and
            ' absent values go out as empty strings.
            AddTag(bld, "279", DecimalToString(grp.MDUpdateAction), False)
            AddTag(bld, "269", grp.MDEntryType, False)
            AddTag(bld, "48", DecimalToString(grp.SecurityID), False)
            AddTag(bld, "83", DecimalToString(grp.RptSeq), False)
            AddTag(bld, "270", DecimalToString(grp.MDEntryPx), False)
            AddTag(bld, "271", DecimalToString(grp.MDEntrySize), False)
            AddTag(bld, "346", DecimalToString(grp.NumberOfOrders), False)
            AddTag(bld, "1023", DecimalToString(grp.MDPriceLevel), False)
            AddTag(bld, "286", DecimalToString(grp.OpenCloseSettlFlag), False)
            AddTag(bld, "731", DecimalToString(grp.SettlPriceType), False)
            AddTag(bld, "5797", DecimalToString(grp.AggressorSide), False)
            AddTag(bld, "5796", DateTimeToString(grp.TradingReferenceDate), False)
            AddTag(bld, "1149", DecimalToString(grp.HighLimitPrice), False)
            AddTag(bld, "1148", DecimalToString(grp.LowLimitPrice), False)
            AddTag(bld, "1143", DecimalToString(grp.MaxPriceVariation), False)
            AddTag(bld, "1180", DecimalToString(grp.ApplID), False)
            AddTag(bld, "37711", DecimalToString(grp.MDTradeEntryID), False)
            AddTag(bld, "37", DecimalToString(grp.OrderID), False)
            AddTag(bld, "37707", DecimalToString(grp.MDOrderPriority), False)
            AddTag(bld, "37706", DecimalToString(grp.MDDisplayQty), False)
            AddTag(bld, "37708", DecimalToString(grp.OrderUpdateAction), False)
            AddTag(bld, "37719", DecimalToString(grp.TradeableSize), False)
        Next
        ' Header for the second group; it must follow the last MDEntry tag, for the reason given
        ' above.
        AddTag(bld, "37705", OrderIDEntries.Count, False)
        For Each grp In OrderIDEntries
            AddTag(bld, "37", DecimalToString(grp.OrderID), False)
            AddTag(bld, "32", DecimalToString(grp.LastQty), False)
            AddTag(bld, "37707", DecimalToString(grp.MDOrderPriority), False)
            AddTag(bld, "37706", DecimalToString(grp.MDDisplayQty), False)
            AddTag(bld, "9633", DecimalToString(grp.ReferenceID), False)
            AddTag(bld, "37708", DecimalToString(grp.OrderUpdateAction), False)
        Next

        Return Text.Encoding.ASCII.GetBytes(bld.ToString)
    End Function
#End Region
#Region "Parse..."
    ''' <summary>
    ''' Tries the base overload first (tag 34), then maps each tag to a header field or to a field
    ''' of the active group entry. Every recognised tag returns True, even when its value failed to
    ''' convert and was stored as Nothing.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        Else
            Select Case piTag
                Case 60
                    TransactTime = StringToDateTime(psValue)
                Case 5799
                    MatchEventIndicator = StringToDecimal(psValue)
                Case 268
                    ' The count itself is discarded; only the fact that the 268 group is now open
                    ' is recorded.
                    LastGroupTag = piTag
                Case 279
                    ' Tags that belong only to MDEntries go to the entry GetActive returns for
                    ' this tag, whichever group was opened last.
                    MDEntries.GetActive(piTag).MDUpdateAction = StringToDecimal(psValue)
                Case 269
                    MDEntries.GetActive(piTag).MDEntryType = psValue
                Case 48
                    MDEntries.GetActive(piTag).SecurityID = StringToDecimal(psValue)
                Case 83
                    MDEntries.GetActive(piTag).RptSeq = StringToDecimal(psValue)
                Case 270
                    MDEntries.GetActive(piTag).MDEntryPx = StringToDecimal(psValue)
                Case 271
                    MDEntries.GetActive(piTag).MDEntrySize = StringToDecimal(psValue)
                Case 346
                    MDEntries.GetActive(piTag).NumberOfOrders = StringToDecimal(psValue)
                Case 1023
                    MDEntries.GetActive(piTag).MDPriceLevel = StringToDecimal(psValue)
                Case 286
                    MDEntries.GetActive(piTag).OpenCloseSettlFlag = StringToDecimal(psValue)
                Case 731
                    MDEntries.GetActive(piTag).SettlPriceType = StringToDecimal(psValue)
                Case 5797
                    MDEntries.GetActive(piTag).AggressorSide = StringToDecimal(psValue)
                Case 5796
                    MDEntries.GetActive(piTag).TradingReferenceDate = StringToDateTime(psValue)
                Case 1149
                    MDEntries.GetActive(piTag).HighLimitPrice = StringToDecimal(psValue)
                Case 1148
                    MDEntries.GetActive(piTag).LowLimitPrice = StringToDecimal(psValue)
                Case 1143
                    MDEntries.GetActive(piTag).MaxPriceVariation = StringToDecimal(psValue)
                Case 1180
                    MDEntries.GetActive(piTag).ApplID = StringToDecimal(psValue)
                Case 37711
                    MDEntries.GetActive(piTag).MDTradeEntryID = StringToDecimal(psValue)
                Case 37705
                    LastGroupTag = piTag
                Case 32
                    ' Tags 32 and 9633 exist only in OrderIDEntries, so they need no LastGroupTag
                    ' check.
                    OrderIDEntries.GetActive(piTag).LastQty = StringToDecimal(psValue)
                Case 9633
                    OrderIDEntries.GetActive(piTag).ReferenceID = StringToDecimal(psValue)
                ' Tag 37 occurs in both groups, so LastGroupTag picks the target. For the input
                ' 268=1, 37=111, 37705=1, 37=222, the first value goes to the MDEntry and the
                ' second to the OrderIDEntry. If LastGroupTag holds neither header, the value is
                ' dropped and True is still returned.
                Case 37
                    If LastGroupTag = 268 Then
                        MDEntries.GetActive(piTag).OrderID = StringToDecimal(psValue)
                    ElseIf LastGroupTag = 37705 Then
                        OrderIDEntries.GetActive(piTag).OrderID = StringToDecimal(psValue)
                    End If
                ' Same routing as tag 37, and the same applies to 37706 and 37708 below.
                Case 37707
                    If LastGroupTag = 268 Then
                        MDEntries.GetActive(piTag).MDOrderPriority = StringToDecimal(psValue)
                    ElseIf LastGroupTag = 37705 Then
                        OrderIDEntries.GetActive(piTag).MDOrderPriority = StringToDecimal(psValue)
                    End If
                Case 37706
                    If LastGroupTag = 268 Then
                        MDEntries.GetActive(piTag).MDDisplayQty = StringToDecimal(psValue)
                    ElseIf LastGroupTag = 37705 Then
                        OrderIDEntries.GetActive(piTag).MDDisplayQty = StringToDecimal(psValue)
                    End If
                Case 37708
                    If LastGroupTag = 268 Then
                        MDEntries.GetActive(piTag).OrderUpdateAction = StringToDecimal(psValue)
                    ElseIf LastGroupTag = 37705 Then
                        OrderIDEntries.GetActive(piTag).OrderUpdateAction = StringToDecimal(psValue)
                    End If
                ' 37719 belongs only to MDEntries.
                Case 37719
                    MDEntries.GetActive(piTag).TradeableSize = StringToDecimal(psValue)
                Case Else
                    Return False
            End Select

            Return True
        End If
    End Function

    ''' <summary>
    ''' Overload for values already decoded as dates; after the inherited overload declines a tag,
    ''' it handles only the two date tags, 60 and 5796.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal pdValue As DateTime?) As Boolean
        If MyBase.ParseTag(piTag, pdValue) Then
            Return True
        Else
            Select Case piTag
                Case 60
                    TransactTime = pdValue
                Case 5796
                    MDEntries.GetActive(piTag).TradingReferenceDate = pdValue
                Case Else
                    Return False
            End Select

            Return True
        End If
    End Function

    ''' <summary>
    ''' Decimal overload mirroring the string one without any conversion: values arrive already
    ''' typed, so Nothing is stored as it is. Tags 60, 269 and 5796 are absent here because their
    ''' values are not decimals.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal pdecValue As Decimal?) As Boolean
        If MyBase.ParseTag(piTag, pdecValue) Then
            Return True
        Else
            Select Case piTag
                Case 5799
                    MatchEventIndicator = pdecValue
                ' As in the string overload, 268 and 37705 only switch the active group.
                Case 268
                    LastGroupTag = piTag
                Case 279
                    MDEntries.GetActive(piTag).MDUpdateAction = pdecValue
                Case 48
                    MDEntries.GetActive(piTag).SecurityID = pdecValue
                Case 83
                    MDEntries.GetActive(piTag).RptSeq = pdecValue
                Case 270
                    MDEntries.GetActive(piTag).MDEntryPx = pdecValue
                Case 271
                    MDEntries.GetActive(piTag).MDEntrySize = pdecValue
                Case 346
                    MDEntries.GetActive(piTag).NumberOfOrders = pdecValue
                Case 1023
                    MDEntries.GetActive(piTag).MDPriceLevel = pdecValue
                Case 286
                    MDEntries.GetActive(piTag).OpenCloseSettlFlag = pdecValue
                Case 731
                    MDEntries.GetActive(piTag).SettlPriceType = pdecValue
                Case 5797
                    MDEntries.GetActive(piTag).AggressorSide = pdecValue
                Case 1149
                    MDEntries.GetActive(piTag).HighLimitPrice = pdecValue
                Case 1148
                    MDEntries.GetActive(piTag).LowLimitPrice = pdecValue
                Case 1143
                    MDEntries.GetActive(piTag).MaxPriceVariation = pdecValue
                Case 1180
                    MDEntries.GetActive(piTag).ApplID = pdecValue
                Case 37711
                    MDEntries.GetActive(piTag).MDTradeEntryID = pdecValue
                Case 37705
                    LastGroupTag = piTag
                Case 32
                    OrderIDEntries.GetActive(piTag).LastQty = pdecValue
                Case 9633
                    OrderIDEntries.GetActive(piTag).ReferenceID = pdecValue
                ' Shared-tag routing works exactly as in the string overload.
                Case 37
                    If LastGroupTag = 268 Then
                        MDEntries.GetActive(piTag).OrderID = pdecValue
                    ElseIf LastGroupTag = 37705 Then
                        OrderIDEntries.GetActive(piTag).OrderID = pdecValue
                    End If
                Case 37707
                    If LastGroupTag = 268 Then
                        MDEntries.GetActive(piTag).MDOrderPriority = pdecValue
                    ElseIf LastGroupTag = 37705 Then
                        OrderIDEntries.GetActive(piTag).MDOrderPriority = pdecValue
                    End If
                Case 37706
                    If LastGroupTag = 268 Then
                        MDEntries.GetActive(piTag).MDDisplayQty = pdecValue
                    ElseIf LastGroupTag = 37705 Then
                        OrderIDEntries.GetActive(piTag).MDDisplayQty = pdecValue
                    End If
                Case 37708
                    If LastGroupTag = 268 Then
                        MDEntries.GetActive(piTag).OrderUpdateAction = pdecValue
                    ElseIf LastGroupTag = 37705 Then
                        OrderIDEntries.GetActive(piTag).OrderUpdateAction = pdecValue
                    End If
                Case 37719
                    MDEntries.GetActive(piTag).TradeableSize = pdecValue
                Case Else
                    Return False
            End Select

            Return True
        End If
    End Function

#End Region
#Region "XML..."
    ''' <summary>
    ''' Builds a root element named after the message type, holding the base attributes,
    ''' TransactTime and MatchEventIndicator, then one child element per MDEntry followed by one per
    ''' OrderIDEntry, in list order.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New Xml.XmlDocument

        ' Create root element...
        Dim oRoot As Xml.XmlNode
        oRoot = doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(oRoot)

        ' Save attributes... 
        SaveBaseAttributes(oRoot)
        XMLUtil.SaveAttribute(oRoot, "TransactTime", TransactTime)
        XMLUtil.SaveAttribute(oRoot, "MatchEventIndicator", MatchEventIndicator)

        ' Save groups...
        For Each grp In MDEntries
            grp.AddMessageXML(oRoot)
        Next
        ' Save groups...
        For Each grp In OrderIDEntries
            grp.AddMessageXML(oRoot)
        Next

        Return oRoot.OuterXml
    End Function
#End Region
#End Region

#Region "Classes..."
    ''' <summary>
    ''' One entry of the 268 group. Every field is nullable except MDEntryType, which defaults to an
    ''' empty string, so an unset field can be told apart from zero.
    ''' </summary>
    Public Class MDEntry

#Region "Attributes fields..."
        Public MDUpdateAction As Decimal?
        Public MDEntryType As String = ""
        Public SecurityID As Decimal?
        Public RptSeq As Decimal?
        Public MDEntryPx As Decimal?
        Public MDEntrySize As Decimal?
        Public NumberOfOrders As Decimal?
        Public MDPriceLevel As Decimal?
        Public OpenCloseSettlFlag As Decimal?
        Public SettlPriceType As Decimal?
        Public AggressorSide As Decimal?
        Public TradingReferenceDate As Date?
        Public HighLimitPrice As Decimal?
        Public LowLimitPrice As Decimal?
        Public MaxPriceVariation As Decimal?
        Public ApplID As Decimal?
        Public MDTradeEntryID As Decimal?
        Public OrderID As Decimal?
        Public MDOrderPriority As Decimal?
        Public MDDisplayQty As Decimal?
        Public OrderUpdateAction As Decimal?
        Public TradeableSize As Decimal?
#End Region
        ''' <summary>
        ''' Appends an MDEntry child element to the given node and writes each field of this entry
        ''' as an attribute on it.
        ''' </summary>
        Sub AddMessageXML(ByVal poNode As Xml.XmlNode)
            ' The element is created from the parent's OwnerDocument because AppendChild rejects a
            ' node that belongs to a different document.
            Dim oNode As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "MDEntry", "")

            poNode.AppendChild(oNode)

            XMLUtil.SaveAttribute(oNode, "MDUpdateAction", MDUpdateAction)
            XMLUtil.SaveAttribute(oNode, "MDEntryType", MDEntryType)
            XMLUtil.SaveAttribute(oNode, "SecurityID", SecurityID)
            XMLUtil.SaveAttribute(oNode, "RptSeq", RptSeq)
            XMLUtil.SaveAttribute(oNode, "MDEntryPx", MDEntryPx)
            XMLUtil.SaveAttribute(oNode, "MDEntrySize", MDEntrySize)
            XMLUtil.SaveAttribute(oNode, "NumberOfOrders", NumberOfOrders)
            XMLUtil.SaveAttribute(oNode, "MDPriceLevel", MDPriceLevel)
            XMLUtil.SaveAttribute(oNode, "OpenCloseSettlFlag", OpenCloseSettlFlag)
            XMLUtil.SaveAttribute(oNode, "SettlPriceType", SettlPriceType)
            XMLUtil.SaveAttribute(oNode, "AggressorSide", AggressorSide)
            XMLUtil.SaveAttribute(oNode, "TradingReferenceDate", TradingReferenceDate)
            XMLUtil.SaveAttribute(oNode, "HighLimitPrice", HighLimitPrice)
            XMLUtil.SaveAttribute(oNode, "LowLimitPrice", LowLimitPrice)
            XMLUtil.SaveAttribute(oNode, "MaxPriceVariation", MaxPriceVariation)
            XMLUtil.SaveAttribute(oNode, "ApplID", ApplID)
            XMLUtil.SaveAttribute(oNode, "MDTradeEntryID", MDTradeEntryID)
            XMLUtil.SaveAttribute(oNode, "OrderID", OrderID)
            XMLUtil.SaveAttribute(oNode, "MDOrderPriority", MDOrderPriority)
            XMLUtil.SaveAttribute(oNode, "MDDisplayQty", MDDisplayQty)
            XMLUtil.SaveAttribute(oNode, "OrderUpdateAction", OrderUpdateAction)
            XMLUtil.SaveAttribute(oNode, "TradeableSize", TradeableSize)
        End Sub

    End Class

    ''' <summary>
    ''' One entry of the 37705 group. The four fields it shares with MDEntry (OrderID,
    ''' MDOrderPriority, MDDisplayQty and OrderUpdateAction) are the ones ParseTag routes by
    ''' LastGroupTag.
    ''' </summary>
    Public Class OrderIDEntry

#Region "Attributes fields..."
        Public OrderID As Decimal?
        Public LastQty As Decimal?
        Public MDOrderPriority As Decimal?
        Public MDDisplayQty As Decimal?
        Public ReferenceID As Decimal?
        Public OrderUpdateAction As Decimal?
#End Region
        ''' <summary>
        ''' Works the same way as MDEntry.AddMessageXML, but produces an OrderIDEntry element.
        ''' </summary>
        Sub AddMessageXML(ByVal poNode As Xml.XmlNode)
            Dim oNode As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "OrderIDEntry", "")

            poNode.AppendChild(oNode)

            XMLUtil.SaveAttribute(oNode, "OrderID", OrderID)
            XMLUtil.SaveAttribute(oNode, "LastQty", LastQty)
            XMLUtil.SaveAttribute(oNode, "MDOrderPriority", MDOrderPriority)
            XMLUtil.SaveAttribute(oNode, "MDDisplayQty", MDDisplayQty)
            XMLUtil.SaveAttribute(oNode, "ReferenceID", ReferenceID)
            XMLUtil.SaveAttribute(oNode, "OrderUpdateAction", OrderUpdateAction)
        End Sub

    End Class

#End Region
End Class
