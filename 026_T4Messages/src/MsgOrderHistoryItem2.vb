' Carries one order history record as a message and converts it between public fields, a versioned
' binary payload and an XML element. BuildMessageBytes always writes the full version 9 layout.
' ParseMessageBytes reads the same sequence in the same order and uses MessageVersion to stop
' before blocks an older sender did not write, filling defaults for several of them. Every field
' is positional, so the two methods must stay in lockstep; new data is appended at the end and
' gated by a new version check. InitMessageData gives a fresh message empty strings, a new
' dictionary and zero for the newest enums.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO

''' <summary>
''' Callers read and set the public fields directly. The Obsolete tick fields are still serialised
''' in the early part of the layout and still appear in the XML next to their Price? counterparts.
''' </summary>
Public Class MsgOrderHistoryItem2
    Inherits Message
    ''' <summary>
    ''' Version stamped on outgoing messages and handed to the base in both constructors. Raise it
    ''' whenever a field is appended to BuildMessageBytes, and add a matching "MessageVersion &gt;
    ''' n" block in ParseMessageBytes.
    ''' </summary>
    Private Const mciMessageVersion As Short = 9

    Public UniqueID As String
    Public AccountID As String
    Public MarketID As String
    ''' <summary>
    ''' Time, ExchangeTime, TradeDate and SubmitTime travel as raw Ticks and are rebuilt with New
    ''' Date(ticks), so they come back with DateTimeKind.Unspecified whatever Kind they had when
    ''' written.
    ''' </summary>
    Public Time As Date
    Public ExchangeTime As Date
    ''' <summary>
    ''' This enum and most others below are written with WriteInt at IntSize.Byte and read with
    ''' ReadInt at the same size. Both sides must keep the same IntSize for a field or every later
    ''' field shifts.
    ''' </summary>
    Public Change As OrderChange
    Public Status As OrderStatus
    Public StatusDetail As String
    Public ResponsePending As ResponsePending
    Public ExchangeOrderID As String
    Public TradeDate As Date
    Public ExchangeID As String
    Public ExchangeLoginID As String
    Public UserID As String
    Public Username As String
    Public UserAddress As String
    Public BuySell As BuySell
    Public PriceType As PriceType
    Public TimeType As TimeType
    Public CurrentVolume As Integer
    ''' <summary>
    ''' Still occupies an Int32 slot right after CurrentVolume in the binary layout. Removing it
    ''' would move every later field, so it stays even though the Price? fields replace it.
    ''' </summary>
    <Obsolete("Use Price Instead")>
    Public CurrentLimitTicks As Integer
    ''' <summary>
    ''' Nullable and never assigned by InitMessageData. ParseMessageBytes fills it only for payloads
    ''' of version 6 or later.
    ''' </summary>
    Public CurrentLimitPrice As Price?
    <Obsolete("Use Price Instead")>
    Public CurrentStopTicks As Integer
    Public CurrentStopPrice As Price?
    Public NewVolume As Integer
    <Obsolete("Use Price Instead")>
    Public NewLimitTicks As Integer
    Public NewLimitPrice As Price?
    <Obsolete("Use Price Instead")>
    Public NewStopTicks As Integer
    Public NewStopPrice As Price?
    Public OpenClose As OpenClose
    Public AccountNumber As String
    Public CTI As CTI
    Public Origin As Origin
    Public AccountCode As AccountCode
    Public MemberAllocation As String
    Public TraderAllocation As String
    Public CustomerReference As String
    Public Tag As String
    Public TotalFillVolume As Integer
    Public WorkingVolume As Integer
    Public ExecutingLoginID As String
    <Obsolete("Use Price Instead")>
    Public TrailTicks As Integer
    Public TrailPrice As Price?
    Public TrailRevisionInterval As Integer
    Public TrailRevisionChange As Integer
    Public OrderLink As OrderLink
    Public OrdersLinked As String
    Public SubmitTime As Date
    Public BillingFee As BillingFee
    Public OmnibusAccount As String
    Public ExecutingGroupID As String
    Public SequenceOrder As Integer
    Public SessionID As String
    Public AppID As String
    Public AppName As String
    Public AccountSvr As String
    Public UserSvr As String
    Public ActivationType As ActivationType
    Public ActivationValue As String
    Public PrimaryUser As PrimaryUserType
    Public ExchangeSvr As String
    Public CurrentMaxShow As Integer
    Public NewMaxShow As Integer
    Public RoutingUserID As String
    Public RoutingUsername As String
    Public ExchangeLocation As String
    Public OrderSource As OrderSource
    Public OrderSourceMethod As OrderSourceMethod
    Public AppType As ApplicationType
    Public MasterType As MasterType
    Public TagClOrdID As String
    Public TagOrigClOrdID As String
    Public TagRelationID As String
    Public SMPID As String
    Public ATSRegulatoryID As String
    Public MaxVolume As Integer
    ''' <summary>
    ''' Held as text, but also written early in the layout as an Int64. Text that Long.TryParse
    ''' rejects is sent there as 0, and payloads of version 3 or below deliver only that numeric
    ''' form.
    ''' </summary>
    Public FirstExchangeTag As String
    Public LastExchangeTag As String
    'new for message version 5
    Public AuthorizedTraderID As String
    'new for message version 7
    Public InstructionExtra As Dictionary(Of String, String)
    'new for message version 8
    Public ActivationDetails As String
    'New for MessageVersion 9
    Public CustOrderHandlingInst As CustOrderHandlingInstType
    ''' <summary>
    ''' Like CustOrderHandlingInst and ClearingTradePriceType, this version 9 enum uses Write7BitInt
    ''' and Read7BitInt rather than a fixed IntSize slot, and is saved to XML as a number rather
    ''' than a name.
    ''' </summary>
    Public AvgPriceIndicator As AvgPriceIndicatorType
    Public AvgPriceGroupID As String
    Public ClearingTradePriceType As ClearingTradePriceType

    ''' <summary>
    ''' Outgoing message stamped with the current version, 9.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.OrderHistoryItem2, MessageCategory.Order, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' For received data: the sender's version, this class's version and the raw bytes go to the
    ''' base together. ParseMessageBytes then reads only the blocks that MessageVersion says are
    ''' present.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.OrderHistoryItem2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Sets every string field to an empty string and creates a fresh dictionary, so an untouched
    ''' field never reaches BuildMessageBytes as Nothing. This matters for the direct bw.Write of
    ''' ActivationDetails, which throws ArgumentNullException on Nothing. Numbers, dates and Price?
    ''' fields keep their type defaults.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        UniqueID = ""
        AccountID = ""
        MarketID = ""
        StatusDetail = ""
        ExchangeOrderID = ""
        ExchangeID = ""
        ExchangeLoginID = ""
        UserID = ""
        Username = ""
        UserAddress = ""
        AccountNumber = ""
        MemberAllocation = ""
        TraderAllocation = ""
        CustomerReference = ""
        Tag = ""
        ExecutingLoginID = ""
        OrdersLinked = ""
        OmnibusAccount = ""
        ExecutingGroupID = ""
        SessionID = ""
        AppID = ""
        AppName = ""
        AccountSvr = ""
        UserSvr = ""
        ActivationValue = ""
        ExchangeSvr = ""
        RoutingUserID = ""
        RoutingUsername = ""
        ExchangeLocation = ""
        TagClOrdID = ""
        TagOrigClOrdID = ""
        TagRelationID = ""
        SMPID = ""
        ATSRegulatoryID = ""
        FirstExchangeTag = ""
        LastExchangeTag = ""
        AuthorizedTraderID = ""
        InstructionExtra = New Dictionary(Of String, String)
        ActivationDetails = ""
        CustOrderHandlingInst = CType(0, CustOrderHandlingInstType)
        AvgPriceIndicator = CType(0, AvgPriceIndicatorType)
        AvgPriceGroupID = ""
        ClearingTradePriceType = CType(0, ClearingTradePriceType)
    End Sub

    ''' <summary>
    ''' Writes the version 9 layout without consulting MessageVersion. The sequence of writes is the
    ''' wire contract: reordering fields or inserting one in the middle breaks parsing of every
    ''' existing version.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream
        ' UTF8 governs the length-prefixed strings the writer emits, such as ActivationDetails.
        ' The BinaryReader in ParseMessageBytes is built with the same encoding.
        Dim bw As New BinaryWriter(ms, System.Text.Encoding.UTF8)

        WriteShortString(bw, UniqueID)
        WriteShortString(bw, AccountID)
        WriteShortString(bw, MarketID)
        bw.Write(Time.Ticks)
        bw.Write(ExchangeTime.Ticks)
        WriteInt(bw, CType(Change, Integer), IntSize.Byte)
        WriteInt(bw, CType(Status, Integer), IntSize.Byte)
        WriteShortString(bw, StatusDetail)
        WriteInt(bw, CType(ResponsePending, Integer), IntSize.Byte)
        WriteShortString(bw, ExchangeOrderID)
        bw.Write(TradeDate.Ticks)
        WriteShortString(bw, ExchangeID)
        WriteShortString(bw, ExchangeLoginID)
        WriteShortString(bw, UserID)
        WriteShortString(bw, Username)
        WriteShortString(bw, UserAddress)
        WriteInt(bw, CType(BuySell, Integer), IntSize.Byte)
        WriteInt(bw, CType(PriceType, Integer), IntSize.Byte)
        WriteInt(bw, CType(TimeType, Integer), IntSize.Byte)
        bw.Write(CurrentVolume)
        ' The Obsolete tick values keep their original slots. Their Price? replacements follow
        ' only in the version 6 block further down.
        bw.Write(CurrentLimitTicks)
        bw.Write(CurrentStopTicks)
        bw.Write(NewVolume)
        bw.Write(NewLimitTicks)
        bw.Write(NewStopTicks)
        WriteInt(bw, CType(OpenClose, Integer), IntSize.Byte)
        WriteShortString(bw, AccountNumber)
        WriteInt(bw, CType(CTI, Integer), IntSize.Byte)
        WriteInt(bw, CType(Origin, Integer), IntSize.Byte)
        WriteInt(bw, CType(AccountCode, Integer), IntSize.Byte)
        WriteShortString(bw, MemberAllocation)
        WriteShortString(bw, TraderAllocation)
        WriteShortString(bw, CustomerReference)
        WriteShortString(bw, Tag)
        bw.Write(TotalFillVolume)
        bw.Write(WorkingVolume)
        WriteShortString(bw, ExecutingLoginID)
        bw.Write(TrailTicks)
        bw.Write(TrailRevisionInterval)
        bw.Write(TrailRevisionChange)
        WriteInt(bw, CType(OrderLink, Integer), IntSize.Byte)
        WriteShortString(bw, OrdersLinked)
        bw.Write(SubmitTime.Ticks)
        WriteInt(bw, CType(BillingFee, Integer), IntSize.Byte)
        WriteShortString(bw, OmnibusAccount)
        ' Legacy numeric slot for the exchange tags. Long.TryParse leaves lValue at 0 for empty or
        ' non-integer text, so "98765" writes 98765 but "X1" writes 0. The full strings follow
        ' later in the version 4 position.
        Dim lValue As Long = 0
        Long.TryParse(FirstExchangeTag, lValue)
        bw.Write(lValue)
        lValue = 0
        Long.TryParse(LastExchangeTag, lValue)
        bw.Write(lValue)
        WriteShortString(bw, ExecutingGroupID)
        bw.Write(SequenceOrder)
        WriteShortString(bw, SessionID)
        WriteShortString(bw, AppID)
        WriteShortString(bw, AppName)
        WriteShortString(bw, AccountSvr)
        WriteShortString(bw, UserSvr)
        WriteInt(bw, CType(ActivationType, Integer), IntSize.Byte)
        WriteShortString(bw, ActivationValue)
        WriteInt(bw, PrimaryUser, IntSize.Byte)

        WriteShortString(bw, ExchangeSvr)
        bw.Write(CurrentMaxShow)
        bw.Write(NewMaxShow)

        WriteShortString(bw, RoutingUserID)
        WriteShortString(bw, RoutingUsername)
        WriteShortString(bw, ExchangeLocation)
        WriteInt(bw, CType(OrderSource, Integer), IntSize.Byte)
        WriteInt(bw, CType(OrderSourceMethod, Integer), IntSize.Byte)
        WriteInt(bw, AppType, IntSize.Byte)
        WriteInt(bw, CType(MasterType, Integer), IntSize.Byte)

        WriteShortString(bw, TagClOrdID)
        WriteShortString(bw, TagOrigClOrdID)
        WriteShortString(bw, TagRelationID)
        WriteShortString(bw, SMPID)
        WriteShortString(bw, ATSRegulatoryID)
        bw.Write(MaxVolume)
        ' Full-text copy of the exchange tags, added in version 4. ParseMessageBytes lets it
        ' overwrite the numeric values it read earlier.
        WriteShortString(bw, FirstExchangeTag)
        WriteShortString(bw, LastExchangeTag)

        'new data for message version 5
        WriteShortString(bw, AuthorizedTraderID)

        'new data for message version 6
        WritePrice(bw, CurrentLimitPrice)
        ' These Price? arguments are Nothing unless a caller set them or a payload of version 6 or
        ' later was parsed, because InitMessageData does not assign them.
        WritePrice(bw, CurrentStopPrice)
        WritePrice(bw, NewLimitPrice)
        WritePrice(bw, NewStopPrice)
        WritePrice(bw, TrailPrice)

        'new data for message version 7
        WriteStringDictionary(bw, InstructionExtra)

        'new data for message version 8
        bw.Write(ActivationDetails)

        'new data for message version 9
        Write7BitInt(bw, CType(CustOrderHandlingInst, Integer))
        ' Variable-length encoding replaces the fixed IntSize.Byte slots used for the older enums.
        ' Each value must be read back by Read7BitInt in the same position.
        Write7BitInt(bw, CType(AvgPriceIndicator, Integer))
        WriteShortString(bw, AvgPriceGroupID)
        Write7BitInt(bw, CType(ClearingTradePriceType, Integer))

        Return ms.ToArray
    End Function

    ''' <summary>
    ''' Reads fields in exactly the order BuildMessageBytes writes them. Everything up to
    ''' TagRelationID is read for every version; each later block is read only when MessageVersion
    ''' exceeds the version before it was added. A payload shorter than its declared version makes
    ''' the BinaryReader calls throw EndOfStreamException.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim ms As New MemoryStream(pbData)
        Dim br As New BinaryReader(ms, System.Text.Encoding.UTF8)

        ' UniqueID, AccountID, UserID, ExecutingGroupID, SessionID, AppID and RoutingUserID are
        ' upper-cased on read but written as set, so a round trip turns "abc12" into "ABC12".
        UniqueID = UCase(ReadShortString(br))
        AccountID = UCase(ReadShortString(br))
        MarketID = ReadShortString(br)
        Time = New Date(br.ReadInt64)
        ExchangeTime = New Date(br.ReadInt64)
        Change = CType(ReadInt(br, IntSize.Byte), OrderChange)
        Status = CType(ReadInt(br, IntSize.Byte), OrderStatus)
        StatusDetail = ReadShortString(br)
        ResponsePending = CType(ReadInt(br, IntSize.Byte), ResponsePending)
        ExchangeOrderID = ReadShortString(br)
        TradeDate = New Date(br.ReadInt64)
        ExchangeID = ReadShortString(br)
        ExchangeLoginID = ReadShortString(br)
        UserID = UCase(ReadShortString(br))
        Username = ReadShortString(br)
        UserAddress = ReadShortString(br)
        BuySell = CType(ReadInt(br, IntSize.Byte), BuySell)
        PriceType = CType(ReadInt(br, IntSize.Byte), PriceType)
        TimeType = CType(ReadInt(br, IntSize.Byte), TimeType)
        CurrentVolume = br.ReadInt32
        CurrentLimitTicks = br.ReadInt32
        CurrentStopTicks = br.ReadInt32
        NewVolume = br.ReadInt32
        NewLimitTicks = br.ReadInt32
        NewStopTicks = br.ReadInt32
        OpenClose = CType(ReadInt(br, IntSize.Byte), OpenClose)
        AccountNumber = ReadShortString(br)
        CTI = CType(ReadInt(br, IntSize.Byte), CTI)
        Origin = CType(ReadInt(br, IntSize.Byte), Origin)
        AccountCode = CType(ReadInt(br, IntSize.Byte), AccountCode)
        MemberAllocation = ReadShortString(br)
        TraderAllocation = ReadShortString(br)
        CustomerReference = ReadShortString(br)
        Tag = ReadShortString(br)
        TotalFillVolume = br.ReadInt32
        WorkingVolume = br.ReadInt32
        ExecutingLoginID = ReadShortString(br)
        TrailTicks = br.ReadInt32
        TrailRevisionInterval = br.ReadInt32
        TrailRevisionChange = br.ReadInt32
        OrderLink = CType(ReadInt(br, IntSize.Byte), OrderLink)
        OrdersLinked = ReadShortString(br)
        SubmitTime = New Date(br.ReadInt64)
        BillingFee = CType(ReadInt(br, IntSize.Byte), BillingFee)
        OmnibusAccount = ReadShortString(br)
        ' Numeric form of the tags. For version 3 and below this is the only copy, so a tag sent
        ' as 0 comes back as the string "0", not as an empty string.
        FirstExchangeTag = br.ReadInt64.ToString
        LastExchangeTag = br.ReadInt64.ToString
        ExecutingGroupID = UCase(ReadShortString(br))
        SequenceOrder = br.ReadInt32
        SessionID = UCase(ReadShortString(br))
        AppID = UCase(ReadShortString(br))
        AppName = ReadShortString(br)
        AccountSvr = ReadShortString(br)
        UserSvr = ReadShortString(br)
        ActivationType = CType(ReadInt(br, IntSize.Byte), ActivationType)
        ActivationValue = ReadShortString(br)
        PrimaryUser = CType(ReadInt(br, IntSize.Byte), PrimaryUserType)

        ExchangeSvr = ReadShortString(br)
        CurrentMaxShow = br.ReadInt32
        NewMaxShow = br.ReadInt32

        RoutingUserID = UCase(ReadShortString(br))
        RoutingUsername = ReadShortString(br)
        ExchangeLocation = ReadShortString(br)
        OrderSource = CType(ReadInt(br, IntSize.Byte), OrderSource)
        OrderSourceMethod = CType(ReadInt(br, IntSize.Byte), OrderSourceMethod)
        AppType = CType(ReadInt(br, IntSize.Byte), ApplicationType)
        MasterType = CType(ReadInt(br, IntSize.Byte), MasterType)

        TagClOrdID = ReadShortString(br)
        TagOrigClOrdID = ReadShortString(br)
        TagRelationID = ReadShortString(br)
        ' Version 1 payloads end after TagRelationID, so these two fall back to empty strings.
        If MessageVersion > 1 Then
            SMPID = ReadShortString(br)
            ATSRegulatoryID = ReadShortString(br)
        Else
            SMPID = ""
            ATSRegulatoryID = ""
        End If

        ' MaxVolume arrived in version 3; earlier payloads give 0.
        If MessageVersion > 2 Then
            MaxVolume = br.ReadInt32
        Else
            MaxVolume = 0
        End If

        ' There is no Else here: for version 3 and below the tags keep the strings built from the
        ' Int64 values above, so a written 98765 reads back as "98765".
        If MessageVersion > 3 Then
            FirstExchangeTag = ReadShortString(br)
            LastExchangeTag = ReadShortString(br)
        End If

        'new data for message version 5
        If MessageVersion > 4 Then
            AuthorizedTraderID = ReadShortString(br)
        Else
            AuthorizedTraderID = ""
        End If

        'new data for message version 6
        If MessageVersion > 5 Then
            ' There is no Else: for version 5 and below the Price? fields are not assigned and
            ' keep whatever they held before parsing, while the tick fields still carry the data.
            CurrentLimitPrice = ReadPrice(br)
            CurrentStopPrice = ReadPrice(br)
            NewLimitPrice = ReadPrice(br)
            NewStopPrice = ReadPrice(br)
            TrailPrice = ReadPrice(br)
        End If

        'new data for message version 7
        If MessageVersion > 6 Then
            ' The dictionary read here replaces the instance created by InitMessageData rather
            ' than being merged into it.
            InstructionExtra = ReadStringDictionary(br)
        Else
            ' Older payloads get an empty dictionary, so the For Each in BuildMessageXML and later
            ' binary writes always have a collection to enumerate.
            InstructionExtra = New Dictionary(Of String, String)
        End If

        'new data for message version 8
        If MessageVersion > 7 Then
            ' Matches the plain bw.Write on the build side, not ReadShortString. For version 7 or
            ' below this field is left unassigned.
            ActivationDetails = br.ReadString
        End If

        'new data for message version 9
        If MessageVersion > 8 Then
            CustOrderHandlingInst = CType(Read7BitInt(br), CustOrderHandlingInstType)
            AvgPriceIndicator = CType(Read7BitInt(br), AvgPriceIndicatorType)
            AvgPriceGroupID = ReadShortString(br)
            ClearingTradePriceType = CType(Read7BitInt(br), ClearingTradePriceType)
        Else
            ' Pre-version-9 payloads take zero for the three enums and an empty group ID, the same
            ' defaults InitMessageData sets.
            CustOrderHandlingInst = CType(0, CustOrderHandlingInstType)
            AvgPriceIndicator = CType(0, AvgPriceIndicatorType)
            AvgPriceGroupID = ""
            ClearingTradePriceType = CType(0, ClearingTradePriceType)
        End If
    End Sub

    ''' <summary>
    ''' Builds one element named after MessageType, with one attribute per field plus an
    ''' InstructionExtra child. Attribute order follows field grouping rather than the binary
    ''' layout; for example, ActivationDetails sits beside ActivationValue here. The exchange tags
    ''' appear once, as their string values.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xmlNode As System.Xml.XmlNode
        Dim xmlNodeDetails As System.Xml.XmlNode

        xmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(xmlNode)

        XMLUtil.SaveAttribute(xmlNode, "UniqueID", UniqueID)
        XMLUtil.SaveAttribute(xmlNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(xmlNode, "MarketID", MarketID)
        ' Date.ToString uses the current culture's format, so the same Time yields different
        ' attribute text on machines with different culture settings.
        XMLUtil.SaveAttribute(xmlNode, "Time", Time.ToString)
        XMLUtil.SaveAttribute(xmlNode, "ExchangeTime", ExchangeTime.ToString)
        XMLUtil.SaveAttribute(xmlNode, "Change", Change.ToString)
        XMLUtil.SaveAttribute(xmlNode, "Status", Status.ToString)
        XMLUtil.SaveAttribute(xmlNode, "StatusDetail", StatusDetail)
        XMLUtil.SaveAttribute(xmlNode, "ResponsePending", ResponsePending.ToString)
        XMLUtil.SaveAttribute(xmlNode, "ExchangeOrderID", ExchangeOrderID)
        XMLUtil.SaveAttribute(xmlNode, "TradeDate", TradeDate.ToString)
        XMLUtil.SaveAttribute(xmlNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(xmlNode, "ExchangeLoginID", ExchangeLoginID)
        XMLUtil.SaveAttribute(xmlNode, "UserID", UserID)
        XMLUtil.SaveAttribute(xmlNode, "Username", Username)
        XMLUtil.SaveAttribute(xmlNode, "UserAddress", UserAddress)
        XMLUtil.SaveAttribute(xmlNode, "BuySell", BuySell.ToString)
        XMLUtil.SaveAttribute(xmlNode, "PriceType", PriceType.ToString)
        XMLUtil.SaveAttribute(xmlNode, "TimeType", TimeType.ToString)
        XMLUtil.SaveAttribute(xmlNode, "CurrentVolume", CurrentVolume.ToString)
        XMLUtil.SaveAttribute(xmlNode, "CurrentLimitTicks", CurrentLimitTicks.ToString)
        ' Price? values go to SaveAttribute as they are, next to their obsolete tick counterparts,
        ' so both forms appear in the output.
        XMLUtil.SaveAttribute(xmlNode, "CurrentLimitPrice", CurrentLimitPrice)
        XMLUtil.SaveAttribute(xmlNode, "CurrentStopTicks", CurrentStopTicks.ToString)
        XMLUtil.SaveAttribute(xmlNode, "CurrentStopPrice", CurrentStopPrice)
        XMLUtil.SaveAttribute(xmlNode, "NewVolume", NewVolume.ToString)
        XMLUtil.SaveAttribute(xmlNode, "NewLimitTicks", NewLimitTicks.ToString)
        XMLUtil.SaveAttribute(xmlNode, "NewLimitPrice", NewLimitPrice)
        XMLUtil.SaveAttribute(xmlNode, "NewStopTicks", NewStopTicks.ToString)
        XMLUtil.SaveAttribute(xmlNode, "NewStopPrice", NewStopPrice)
        XMLUtil.SaveAttribute(xmlNode, "OpenClose", OpenClose.ToString)
        XMLUtil.SaveAttribute(xmlNode, "AccountNumber", AccountNumber)
        XMLUtil.SaveAttribute(xmlNode, "CTI", CTI.ToString)
        XMLUtil.SaveAttribute(xmlNode, "Origin", Origin.ToString)
        XMLUtil.SaveAttribute(xmlNode, "AccountCode", AccountCode.ToString)
        XMLUtil.SaveAttribute(xmlNode, "MemberAllocation", MemberAllocation)
        XMLUtil.SaveAttribute(xmlNode, "TraderAllocation", TraderAllocation)
        XMLUtil.SaveAttribute(xmlNode, "CustomerReference", CustomerReference)
        XMLUtil.SaveAttribute(xmlNode, "Tag", Tag)
        XMLUtil.SaveAttribute(xmlNode, "TotalFillVolume", TotalFillVolume.ToString)
        XMLUtil.SaveAttribute(xmlNode, "WorkingVolume", WorkingVolume.ToString)
        XMLUtil.SaveAttribute(xmlNode, "ExecutingLoginID", ExecutingLoginID)
        XMLUtil.SaveAttribute(xmlNode, "TrailTicks", TrailTicks.ToString)
        XMLUtil.SaveAttribute(xmlNode, "TrailPrice", TrailPrice)
        XMLUtil.SaveAttribute(xmlNode, "TrailRevisionInterval", TrailRevisionInterval.ToString)
        XMLUtil.SaveAttribute(xmlNode, "TrailRevisionChange", TrailRevisionChange.ToString)
        XMLUtil.SaveAttribute(xmlNode, "OrderLink", OrderLink.ToString)
        XMLUtil.SaveAttribute(xmlNode, "OrdersLinked", OrdersLinked)
        XMLUtil.SaveAttribute(xmlNode, "SubmitTime", SubmitTime.ToString)
        XMLUtil.SaveAttribute(xmlNode, "BillingFee", BillingFee.ToString)
        XMLUtil.SaveAttribute(xmlNode, "OmnibusAccount", OmnibusAccount)
        XMLUtil.SaveAttribute(xmlNode, "FirstExchangeTag", FirstExchangeTag)
        XMLUtil.SaveAttribute(xmlNode, "LastExchangeTag", LastExchangeTag)
        XMLUtil.SaveAttribute(xmlNode, "ExecutingGroupID", ExecutingGroupID)
        XMLUtil.SaveAttribute(xmlNode, "SequenceOrder", SequenceOrder.ToString)
        XMLUtil.SaveAttribute(xmlNode, "SessionID", SessionID)
        XMLUtil.SaveAttribute(xmlNode, "AppID", AppID)
        XMLUtil.SaveAttribute(xmlNode, "AppName", AppName)
        XMLUtil.SaveAttribute(xmlNode, "AccountSvr", AccountSvr)
        XMLUtil.SaveAttribute(xmlNode, "UserSvr", UserSvr)
        XMLUtil.SaveAttribute(xmlNode, "ActivationType", ActivationType.ToString)
        XMLUtil.SaveAttribute(xmlNode, "ActivationValue", ActivationValue)
        XMLUtil.SaveAttribute(xmlNode, "ActivationDetails", ActivationDetails)
        XMLUtil.SaveAttribute(xmlNode, "PrimaryUser", PrimaryUser.ToString)

        XMLUtil.SaveAttribute(xmlNode, "ExchangeSvr", ExchangeSvr)
        XMLUtil.SaveAttribute(xmlNode, "CurrentMaxShow", CurrentMaxShow.ToString)
        XMLUtil.SaveAttribute(xmlNode, "NewMaxShow", NewMaxShow.ToString)

        XMLUtil.SaveAttribute(xmlNode, "RoutingUserID", RoutingUserID)
        XMLUtil.SaveAttribute(xmlNode, "RoutingUsername", RoutingUsername)
        XMLUtil.SaveAttribute(xmlNode, "ExchangeLocation", ExchangeLocation)
        XMLUtil.SaveAttribute(xmlNode, "OrderSource", OrderSource.ToString)
        XMLUtil.SaveAttribute(xmlNode, "OrderSourceMethod", OrderSourceMethod.ToString)
        XMLUtil.SaveAttribute(xmlNode, "AppType", AppType.ToString)
        XMLUtil.SaveAttribute(xmlNode, "MasterType", MasterType.ToString)

        XMLUtil.SaveAttribute(xmlNode, "TagClOrdID", TagClOrdID)
        XMLUtil.SaveAttribute(xmlNode, "TagOrigClOrdID", TagOrigClOrdID)
        XMLUtil.SaveAttribute(xmlNode, "TagRelationID", TagRelationID)
        XMLUtil.SaveAttribute(xmlNode, "SMPID", SMPID)
        XMLUtil.SaveAttribute(xmlNode, "ATSRegulatoryID", ATSRegulatoryID)
        ' Unlike the other counts, MaxVolume is passed as an Integer rather than a string, so its
        ' text depends on the SaveAttribute overload that accepts it.
        XMLUtil.SaveAttribute(xmlNode, "MaxVolume", MaxVolume)

        'new data for message version 5
        XMLUtil.SaveAttribute(xmlNode, "AuthorizedTraderID", AuthorizedTraderID)
        'new data for message version 9
        XMLUtil.SaveAttribute(xmlNode, "CustOrderHandlingInst", CType(CustOrderHandlingInst, Integer))
        ' Version 9 enums are stored as numbers through CType, whereas older enums are stored by
        ' member name through ToString. Status therefore appears as a name but AvgPriceIndicator
        ' as a number.
        XMLUtil.SaveAttribute(xmlNode, "AvgPriceIndicator", CType(AvgPriceIndicator, Integer))
        XMLUtil.SaveAttribute(xmlNode, "AvgPriceGroupID", AvgPriceGroupID)
        XMLUtil.SaveAttribute(xmlNode, "ClearingTradePriceType", CType(ClearingTradePriceType, Integer))

        ' The InstructionExtra element is always emitted, and is empty when the dictionary has no
        ' entries. Each pair becomes a Detail child with Key and Value attributes, in the
        ' dictionary's enumeration order.
        xmlNodeDetails = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "InstructionExtra", "")
        xmlNode.AppendChild(xmlNodeDetails)
        For Each detailElement As KeyValuePair(Of String, String) In InstructionExtra
            Dim xmlNodeChild As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "Detail", "")
            xmlNodeDetails.AppendChild(xmlNodeChild)
            XMLUtil.SaveAttribute(xmlNodeChild, "Key", detailElement.Key)
            XMLUtil.SaveAttribute(xmlNodeChild, "Value", detailElement.Value)
        Next

        ' Returns the OuterXml of the root element only, so the text has no XML declaration.
        Return xmlNode.OuterXml
    End Function

End Class
