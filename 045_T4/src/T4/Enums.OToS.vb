' Defines the shared enumerations of the T4 namespace for orders, prices, images, reports, risk
' and statements. There are no methods, so all behavior lies in the numeric values. Members
' without an explicit value take the previous value plus one. Many enums add alias names that
' share an existing value, so turning a number back into text may yield either spelling. Flags
' enums use separate bits so members can be combined with Or and tested with And. Description
' attributes hold display text, and several enums are tied by comments to stored columns, so
' existing numbers must not change.
Option Explicit On
Option Strict On
Option Infer Off

Namespace T4
''' <summary>
''' Values run 0 to 3 by implicit numbering, and Undefined is 0, so a field that is never assigned
''' reads as Undefined. New members belong at the end so the stored numbers of the others stay the
''' same.
''' </summary>
Public Enum OptionPayoutType '// @DB: UNSIGNED INT
	Undefined
	Fixed
	Variable
	Linear
End Enum

''' <summary>
''' Members are numbered implicitly from None = 0 to AddPitTradeRejected = 35, so inserting a member
''' anywhere but the end shifts every later value. Each order action (submission, revision, pull,
''' status request, pit-trade add) has its own block of outcomes, running from the risk check
''' through sent to the final result.
''' </summary>
Public Enum OrderChange
    None
    Failed
    SubmissionRiskSuccess
    SubmissionRiskRejected
    SubmissionSent
    SubmissionFailed
    SubmissionSuccess
    SubmissionRejected
    RevisionRiskSuccess
    RevisionRiskFailed
    RevisionSent
    RevisionFailed
    RevisionSuccess
    RevisionRejected
    PullRiskSuccess
    PullRiskFailed
    PullSent
    PullFailed
    PullSuccess
    PullRejected
    Trade
    TradeCompleted
    TradeBusted
    Handover
    StatusRequestRiskSuccess
    StatusRequestRiskFailed
    StatusRequestSent
    StatusRequestFailed
    StatusRequestSuccess
    StatusRequestRejected
    Rollover
    TagSuccess
    TagFailed
    AddPitTradeSuccess
    AddPitTradeFailed
    AddPitTradeRejected
    ''' <summary>
    ''' OrderFailed adds no new value; it is a second name for Failed (1), so a value of 1 turned
    ''' into text may show either name.
    ''' </summary>
    OrderFailed = Failed
End Enum '// @DB: using a GROUP with the audit class

''' <summary>
''' Implicitly numbered from None = 0 to StrategyForwardTrade = 14; AutoOCOp, AutoOCOm and AutoOCOmp
''' take 7, 8 and 9.
''' </summary>
Public Enum OrderLink
    None
    OCO
    AutoOCO
    Spark
    ClientSynthetic
    Spark2
    Chain2
    AutoOCOp  '// @DB: AutoOCO+ (only on the BO side)
    AutoOCOm  '// @DB: AutoOCO- (only on the BO side)
    AutoOCOmp '// @DB: AutoOCO+- (only on the BO side)
    OSO
    SOO
    Separate
    Strategy
    StrategyForwardTrade
End Enum '// @DB: using a GROUP with the audit class

''' <summary>
''' Failed is 0, so a result that is never set reads as Failed rather than Success.
''' </summary>
Public Enum OrderSendResult
    Failed
    Success
    NoMatchingGroupMember
    NoStrategyRole
    ToTicket 'Pops out ticket for order. Used in HotKeys (e.g. MouseWheelScroll)
    SubmissionRevisionDisabled
End Enum

''' <summary>
''' Values 0 to 5 are implicit, and the ladder, board and platform sources are pinned from 20 to 57,
''' which leaves 6 to 19 unused.
''' </summary>
Public Enum OrderSource
    Unknown
    API
    WebTrader
    Mobile
    DataImport
    AccountHandler
    StaticLadder = 20
    ScrollingLadder = 21
    CenteredLadder = 22
    AutoRecenteredLadder = 23
    Depth = 24
    Quoteboard = 25
    Optionboard = 26
    AdvOptionboard = 27
    Orderbook = 28
    SpreadMatrix = 29
    FIXAPI = 30
    ClientSpreader = 31
    ANTSOptionSheet = 32
    ANTSOptionStrategySolver = 33
    JavaAPI = 34
    ANTSOptionStrategiesWindow = 35
    Chart = 36
    STP = 37
    T4AndroidScrollingLadder = 38
    T4AndroidCenteredLadder = 39
    T4AndroidAutoRecenteredLadder = 40
    T4AndroidDepth = 41
    T4AndroidQuoteboard = 42
    T4AndroidPositions = 43
    T4AndroidOrders = 44
    T4AndroidChart = 45
    MQ = 46
    iOSAPI = 47
    T4iOSScrollingLadder = 48
    T4iOSCenteredLadder = 49
    T4iOSAutoRecenteredLadder = 50
    T4iOSDepth = 51
    T4iOSQuoteboard = 52
    T4iOSPositions = 53
    T4iOSOrders = 54
    T4iOSChart = 55
    Keyboard = 56
    HTTPAPI = 57
    ''' <summary>
    ''' NotSet and Undefined are aliases of Unknown (0), so a comparison with any of the three gives
    ''' the same result.
    ''' </summary>
    NotSet = Unknown
    Undefined = Unknown
End Enum

Public Enum OrderSourceMethod '  // @DB: All columns in the OrderSourceMethodBoardHistory table are set to this datatype
    '   Values up to 99 are reserved for generic methods, domain specific methods should start from > 100.
    '   Insert any new additions to Lookup table (as documented inline) as well: # TABLE: OrderSourceMethodLookup # DOMAIN: d.TinyInt # CONSTARINT:NOT NULL # FOREIGN: Lookup # FK_TYPE: Standard # FK_TABLE: OrderSourceMethodLookup # FK_COLUMN: OrderSourceMethod # FK_OPTION: AllowNulls = 0 # INDEX: IX_OrderSourceMethodLookupOrderSourceMethod # INDEX_COLUMNS: OrderSourceMethod # INDEX_OPTION: UNIQUE
    '   Warning: the value is stored as a single byte across several tables so the list of enumerations must be kept less-or-equal to 255.
    Unknown
    'Generic common non-specific methond
    Click
    Prompt
    'Generic TOS methods 
    PriceConfirm = 3
    ''' <summary>
    ''' PriceConfirm is pinned at 3, which equals its implicit position, and numbering carries on
    ''' from it: OrderTicket 4, KeyEntry 5, OrderLoadBar 6, ContractTicket 7, QueuedOrderTicket 8.
    ''' </summary>
    OrderTicket 'TOS Or Mobile Order Ticket
    KeyEntry
    OrderLoadBar
    'For use in T4 WebTrader
    ContractTicket
    QueuedOrderTicket

    'Account handlded Transfers
    ClearingHouse 'Clearing House
    ''' <summary>
    ''' ClearingHouse continues at 9 and Electronic at 10, then OffFacilitySwap 11, Pit 12,
    ''' RegisteredMarket 13 and ExPit 14.
    ''' </summary>
    Electronic
    'Order Clerks
    OffFacilitySwap
    Pit 'Permitted in tables OrderBookHistoryPit/Backup & QuoteBoardHistoryPit/Backup ONLY
    RegisteredMarket
    ExPit 'External Pit, Permitted in tables OrderBookHistoryPit/Backup & QuoteBoardHistoryPit/Backup ONLY
    ''' <summary>
    ''' None and NotSet add no value of their own; both equal Unknown, 0.
    ''' </summary>
    None = Unknown
    NotSet = Unknown
End Enum

''' <summary>
''' Base states run from None = 0 to Pending = 8. The remaining members are alternate names for
''' Working, Finished or Held.
''' </summary>
Public Enum OrderStatus
    None
    Working
    Finished
    Rejected
    Held
    NoChange
    CancelPending
    Cancelled
    Pending
    Open = Working
    Closed = Finished
    ''' <summary>
    ''' FullyFilled shares value 2 with Finished, Closed and Complete. A check against FullyFilled
    ''' is therefore true for every finished order, because no separate value marks a full fill.
    ''' </summary>
    FullyFilled = Finished
    Inactive = Held
    ' Names 001 (MilaTro) uses: an order that is done (filled, or the rest pulled).
    Complete = Finished
End Enum

''' <summary>
''' Values are pinned 0 to 8, so reordering the declarations does not change them. Each Description
''' attribute holds the display label.
''' </summary>
Public Enum OrderTemplateType
    <ComponentModel.Description(" ")>
    Undefined = 0
    <ComponentModel.Description("Standard Batch")>
    StandardBatch = 1    'same as regular batch order, also known as "BOP"
    <ComponentModel.Description("Multi-exit Auto OCO")>
    AutoOCOm = 2
    <ComponentModel.Description("Spark")>
    Spark2 = 3
    <ComponentModel.Description("Slicer")>
    Slicer = 4
    <ComponentModel.Description("Reverse Position")>
    ReversePosition = 5
    <ComponentModel.Description("Flatten Position")>
    FlattenPosition = 6
    <ComponentModel.Description("Reverse Account")>
    ReverseAccount = 7
    <ComponentModel.Description("Flatten Account")>
    FlattenAccount = 8
End Enum

''' <summary>
''' Every member except None is a distinct power of two, so one value can hold several options. For
''' example, Limit Or GoodTillCancelled gives 514, and (value And GoodTillCancelled) &lt;&gt; 0
''' tests for it. A new member needs the next free bit, 1048576.
''' </summary>
<Flags()> Public Enum OrderType
    None = 0
    Market = 1
    Limit = 2
    StopMarket = 4
    StopLimit = 8
	MarketOnOpen = 16
    ImmediateAndCancel = 32
    CompleteVolume = 64
    StatusRequest = 128
    StopSameLimit = 256
    GoodTillCancelled = 512
    MarketOnClose = 1024
    MarketModeReliable = 2048
    ImpliedMatching = 4096
    MaxShow = 8192
    NoQuotes = 16384
    NoStrategyLegFills = 32768
    NoDayOrders = 65536
    RFQ = 131072
    NotReducible = 262144
    MarketPreClosed = 524288
End Enum '!!COORDINATE DATA MEANINGS WITH SIMILAR ENUMERATION IN RES!!

''' <summary>
''' Values are pinned explicitly, and Undefined (0) is the default for an unset field, so a new
''' member needs the next free number, 16.
''' </summary>
Public Enum Origin
    <ComponentModel.Description("")>
	Undefined = 0
	<ComponentModel.Description("Customer")>
	Customer = 1
	<ComponentModel.Description("Non Customer")>
	NonCustomer = 2
	<ComponentModel.Description("Other Members")>
	OtherMembers = 3
	<ComponentModel.Description("Floor Brokers")>
	FloorBrokers = 4

	<ComponentModel.Description("Posting None")>
	PostingNone = 5
	<ComponentModel.Description("Posting Manual")>
	PostingManual = 6
	<ComponentModel.Description("Posting Automatic")>
	PostingAutomatic = 7
	<ComponentModel.Description("Posting Give Up")>
	PostingGiveUp = 8
	<ComponentModel.Description("Posting Auto And Act Authorisation")>
	PostingAutoAndActAuthorisation = 9
	<ComponentModel.Description("Posting Manual And Act Authorisation")>
	PostingManualAndActAuthorisation = 10
	<ComponentModel.Description("Principal")>
	Principal = 11
	<ComponentModel.Description("Market Maker")>
	MarketMaker = 12
    ''' <summary>
    ''' FromCustomer is a second name for Customer (1). FromFirm, FromAssociated and FromSponsored
    ''' (13 to 15) carry no Description attribute, unlike the members above them.
    ''' </summary>
    FromCustomer = Customer
    FromFirm = 13
    FromAssociated = 14
    FromSponsored = 15
End Enum

''' <summary>
''' Members are short codes pinned 0 to 9, and the Description attribute holds the full wording for
''' each.
''' </summary>
Public Enum OwnerTypeType
    <ComponentModel.Description("Undefined")>
	Undefined = 0
    <ComponentModel.Description("Individual Ownership")>
	IO = 1
    <ComponentModel.Description("Joint Ownership")>
	JO = 2
    <ComponentModel.Description("Sole Proprietor")>
	SP = 3
    <ComponentModel.Description("Partnership")>
	PART = 4
    <ComponentModel.Description("Corporation")>
	INC = 5
    <ComponentModel.Description("Trust")>
    TRST = 6
    <ComponentModel.Description("Foreign Entity")>
    INTL = 7
    <ComponentModel.Description("Limited Liability Company")>
    LLC = 8
    <ComponentModel.Description("Limited Liability Partnership")>
    LLP = 9
End Enum

''' <summary>
''' Failed is pinned at -1, so Success falls to 0 and is the default of an unassigned variable. The
''' other outcomes count up from AlreadyRequested (1) to TooSoonToResendToken (9).
''' </summary>
Public Enum PasswordResetRequestResult
    Failed = -1
    Success
    AlreadyRequested
    InvalidUser
    InvalidRequest
    InvalidResponse
    NotConfigured
    LockedOut
    TokenEpxired
    TooManyTokenAttempts
    TooSoonToResendToken
End Enum

''' <summary>
''' Values are pinned 0 to 3, with Undefined as the unset default.
''' </summary>
Public Enum PaymentProcessorType
    <ComponentModel.Description("Undefined")>
    Undefined = 0
    <ComponentModel.Description("Nuvei")>
    Nuvei = 1
    <ComponentModel.Description("T500")>
    T500 = 2
    <ComponentModel.Description("QBO")>
    QBO = 3
End Enum

''' <summary>
''' Declared Friend, so only code in this assembly can use it, unlike the public enums around it.
''' Its values are 0, 1 and 2.
''' </summary>
Friend Enum Per
	Hour
	Day
	Ever
End Enum

''' <summary>
''' The values are Count 0, Rate 1, RateMinute 2 and Gauge 3. ActivityRate is a second name for Rate
''' and RateOfCount for RateMinute, not new counter kinds.
''' </summary>
Public Enum PerformanceCtrType
	Count 'Das Zaehlen von events
	Rate 'Die Zeitdauer der ausfuehrung in Milisekunden
	RateMinute
    Gauge
    ActivityRate = Rate
    RateOfCount = RateMinute
End Enum

Public Enum PeriodCode
    Undefined = 0
    Intraday = 1
    Daily = 2
    Weekly = 3
    Monthly = 4
    Open = 5    'openinterest
End Enum

''' <summary>
''' Values fall in numeric ranges, and unnumbered members take the previous value plus one, so gaps
''' appear wherever a pinned value jumps: OrderBook_32 is 6, QuoteBoard_32 is 7 and News_32 is
''' pinned at 8. Visual Basic accepts two members with the same value without warning, so a new
''' image number must be checked against the whole list.
''' </summary>
Public Enum PngResource
    None = 0
    Chart_32 = 1
    Contract_32 = 2
    AccountContract_32 = 3
    MarketHistory_32 = 4
    Account_32 = 5
    OrderBook_32  ' bottom half ladder
    QuoteBoard_32  ' top ladder
    News_32 = 8
    AccountGroup_32 = 9
    AccountActivity_32  '  Performance
    Note_32  ' sticky note
    AccountReports_32 = 13
    ''' <summary>
    ''' WindowManagement_32 follows AccountReports_32 at 14, and the run continues to Depth_32 at
    ''' 23, leaving 24 unused before OptionHistory_32 at 25.
    ''' </summary>
    WindowManagement_32
    ViewLogs_32
    SendLogs_32
    DeleteLogs_32
    Lock_32
    Lock_Checked_32
    MarketProfile_32
    FirmBoard_32
    OptionBoard_32
    Depth_32
    OptionHistory_32 = 25
    Contract_Inactive_32
    ''' <summary>
    ''' FromExcel_16 is pinned at 28, and the run after it climbs to Logo at 42, just below Lock_72
    ''' pinned at 43.
    ''' </summary>
    FromExcel_16 = 28
    Refresh_22
    StrategyDefinition_22
    FastBoard_32
    FillBook_32
    OptionStrategies_32
    OptionStrategyBoard_32
    PortfolioAnalysis_32
    StrategySolver_32
    Properties_16
    Save_16
    Help_32_Green
    Help_32_Yellow
    Help_32_Red
    Logo
    Lock_72 = 43
    Lock_Checked_72 = 44
    Spreader_32 = 47
    BuySellFlip_16
    Expand_16
    Collapse_16
    Search_16 = 55
    Favorites_16
    Add_32 = 60
    Edit_32
    Delete_32
    Sum_72 = 67
    Chain_72 = 69
    ForceRightClick_72 = 71
    Signal_x_72 = 73
    Signal_0_72 = 75
    Signal_1_72 = 77
    Signal_2_72 = 79
    Signal_3_72 = 81
    Signal_4_72 = 83
    Signal_5_72 = 85

    Chart_Data_Table = 400
    ''' <summary>
    ''' The chart-type images run from 404 to 409, and EnableTrading_22 lands at 410.
    ''' </summary>
    Chart_OHLC_22 = 404
    Chart_HLC_22
    Chart_Candlestick_22
    Chart_Line_22
    Chart_Renko_22
    Chart_PointNFigure_22
    EnableTrading_22

	SpreadMatrix_32 = 500

    ForwardCurves_32 = 550

    AlertManagement_32 = 575

    OptionANTS_32 = 599

    CenterSheet_16 = 600
    VolatilityBuilder_32 = 602
    GreenUp_32
    RedDown_32 = 606
    ScaleInHorizontal_16 = 611
    ScaleOutHorizontal_16
    Trash_16
    Grouped_16 = 724
    Filter_16 = 729
    AdditionalInfo_32 = 732
    Bid_32 = 800
    Offer_32
    Midpoint_32
    Settlement_32
    Static_32
    TemplateOrders_32 = 806
    ACT_72 = 1000
    AutoOCO_72 = 1003
    Flatten_72 = 1006
    Flatten_checked_72
    Market_72 = 1009
    MIT_72 = 1012
    OCO_72 = 1015
    SL_72 = 1021
    SL_checked_72 = 1022
    SSL_72 = 1024
    Stop_72 = 1027
    Trailing_72 = 1030
    GTC_72 = 1033
    Hit_72 = 1036
    Join_72 = 1039
    Queued_72 = 1042
    MX_72 = 1045
    RFQ_72 = 1048
    MOC_72 = 1051
    Limit_72 = 1054
    PullAndFlatten_72 = 1057
    Pull_72 = 1059
    Close_72 = 1061
    Alert_72 = 1063
    Alert_Auto_Reset_72 = 1066
    Alert_GTC_72 = 1069
    Reverse_72 = 1070
    PullAndReverse_72 = 1071
    Pull_NoMonocrome_72 = 1072

    SquareGreenLight = 1100
    SquareGrayLight = 1101
    SquareYellowLight = 1102
    SquareOrangeLight = 1103
    SquareRedLight = 1104
    SquareWhiteLight = 1105

    ''' <summary>
    ''' The chart drawing images occupy 1300 through 1324 consecutively.
    ''' </summary>
    ic_chart_drawing_annotation_22 = 1300
    ic_chart_drawing_arrow_22
    ic_chart_drawing_ellipse_22
    ic_chart_drawing_fibonacci_extension_22
    ic_chart_drawing_fibonacci_retracement_22
    ic_chart_drawing_fibonacci_timezones_22
    ic_chart_drawing_gann_fan_22
    ic_chart_drawing_pitchfork_22
    ic_chart_drawing_regression_channel_22
    ic_chart_drawing_regression_channel_manual_22
    ic_chart_drawing_scale_fixed_22
    ic_chart_drawing_trendline_22
    ic_chart_drawing_box_22
    ic_chart_drawing_diag_left_line_22
    ic_chart_drawing_diag_right_line_22
    ic_chart_drawing_horizontal_line_22
    ic_chart_drawing_line_22
    ic_chart_drawing_pricemeasure_22
    ic_chart_drawing_vertical_line_22
    ic_chart_drawing_pointer_22
    ic_chart_crosshair_global_toggle_22
    ic_chart_crosshair_toggle_22
    ic_chart_drawing_scale_22
    ic_chart_drawing_infobox_22
    ic_chart_drawing_avwap_22

    'rounded buttons
    ic_automation_edit_18 = 1400
    ic_automation_finish_18
    ic_automation_pause_18
    ic_automation_play_18
    ic_automation_dismiss_18

    ic_external_link = 1410

    ''' <summary>
    ''' This block is declared after the 1300 and 1400 groups but starts lower, at 1200, because
    ''' declaration order does not affect values. It ends at Logo_Simulator (1241), so additions
    ''' here must stay below 1300 to avoid sharing a value with the drawing images.
    ''' </summary>
    Print = 1200
    Center
    [New]
    NewQuote
    Open
    Copy
    Excel
    Adobe
    Email
    ''' <summary>
    ''' Descending is pinned at 1210, skipping 1209. Expand and Collapse here (1211, 1212) are
    ''' distinct from Expand_16 and Collapse_16 (49, 50).
    ''' </summary>
    Descending = 1210
    Expand
    Collapse
    Checked
    Unchecked
    BestBid
    BestOffer
    AnyBid
    AnyOffer
    MainBackgroundLeft
    MainBackgroundMiddle
    MainBackgroundRight
    ComparisonChart_32
    ComparisonChart_Current
    ComparisonChart_Historical
    Chart_AddBars
    Chart_Shape
    ScaleIn_16 = 1232
    ScaleOut_16
    SingleView_16
    BlockView_16
    Pin = 1240
    Logo_Simulator

End Enum

''' <summary>
''' Unknown is 0 and the default. Error is bracketed because it is a Visual Basic keyword.
''' </summary>
Public Enum PortStatus
    Unknown
    OK
    [Error]
End Enum

''' <summary>
''' Values are pinned 1 to 6 with no member for 0, so an unassigned field holds a value that matches
''' no name.
''' </summary>
Public Enum PriceDisplayMode
    <ComponentModel.Description("Decimal")>
    [Decimal] = 1
    <ComponentModel.Description("Real")>
    RealDecimal = 2
    <ComponentModel.Description("Clearing")>
    ClearingDecimal = 3
    <ComponentModel.Description("Price Format and Decimal")>
    PriceFormatAndDecimal = 4
    <ComponentModel.Description("Price Format and Real")>
    PriceFormatAndRealDecimal = 5
    <ComponentModel.Description("Price Format and Clearing")>
    PriceFormatAndClearingDecimal = 6
End Enum

''' <summary>
''' Marked Flags with a single bit, NetChange = 1, so further options would take 2, 4 and so on.
''' </summary>
<Flags()> Public Enum PriceDisplayOption
    None = 0
    NetChange = 1
End Enum

''' <summary>
''' The Description strings are .NET custom numeric formats: 1234.56 with Cents gives 1,234.56, and
''' with NoCents it rounds to 1,235. NoCents is 0, so it is the default.
''' </summary>
Public Enum PriceFormatType
    <ComponentModel.Description("#,###,##0")>
    NoCents = 0
    <ComponentModel.Description("#,###,##0.00")>
    Cents = 1
End Enum

''' <summary>
''' LimitBoth is 3, which is numerically LimitDown (1) Or LimitUp (2), although the enum has no
''' Flags attribute.
''' </summary>
Public Enum PriceLimitType
    None
    LimitDown
    LimitUp
    LimitBoth
End Enum

''' <summary>
''' Undefined is pinned at -1 and Market at 0, so an unassigned PriceType reads as Market, not
''' Undefined. Members without a Description attribute, such as Pit and the synthetic types, have no
''' display text.
''' </summary>
Public Enum PriceType
    Undefined = -1

    <ComponentModel.Description("Market")>
    Market = 0
    <ComponentModel.Description("Limit")>
    Limit = 1
    <ComponentModel.Description("Stop Market")>
    StopMarket = 2
    <ComponentModel.Description("Stop Limit")>
    StopLimit = 3
    OvernightPosition = 4
    Pit = 5
    <ComponentModel.Description("Market If Touched")>
    MarketIfTouched = 6
    <ComponentModel.Description("Stop Same Limit")>
    StopSameLimit = 7
    <ComponentModel.Description("Join")>
    Join = 8
    <ComponentModel.Description("Hit")>
    Hit = 9
    BackOfficePosition = 10
    SyntheticMarket = 11
    SyntheticLimit = 12
    SyntheticStopMarket = 13
    SyntheticStopLimit = 14
    <ComponentModel.Description("RFQ")>
    RFQ = 15
    Flatten = 16
    Import = 17
    <ComponentModel.Description("Options Settlement")>
    OptionsSettlement = 18
    ''' <summary>
    ''' From here most members are alternate names for earlier values. Only FromBooks, HitOnStop,
    ''' OffEnd and TrailMarket add new numbers, 19 to 22.
    ''' </summary>
    AtMarket = Market
    OnMarket = Market
    AtStop = StopMarket
    OnStop = StopMarket
    FromPit = Pit
    FromBackOffice = BackOfficePosition
    IfTouched = MarketIfTouched
    FromBooks = 19
    HitOnStop = 20
    OffEnd = 21
    TrailMarket = 22
    ' Names 001 (MilaTro) uses: stop market, stop limit, and the order that flattens the position in a contract.
    [Stop] = StopMarket
    PricedStop = StopLimit
    ThisContract = Flatten
End Enum

Public Enum PrimaryUserType
    Primary
    Secondary
    SecondaryApplied
    SecondaryNotApplied
End Enum

''' <summary>
''' Undefined is pinned at 0 and the rest follow implicitly: Trade 1, Analyzer 2, PrevDayAnalyzer 3.
''' </summary>
Public Enum ProfileUseType
    <ComponentModel.Description("")>
    Undefined = 0
    <ComponentModel.Description("Trade Porfolio")>
    Trade
    <ComponentModel.Description("Analyzer Portfolio")>
    Analyzer
    <ComponentModel.Description("Previous Day Analyzer Portfolio")>
    PrevDayAnalyzer
End Enum

''' <summary>
''' Undefined is 0, PullPromptFlatten 1 and PromptPullFlatten 2; the two real members differ only in
''' whether the pull comes before or after the prompt.
''' </summary>
Public Enum PullFlattenType
    <ComponentModel.Description(" ")>
    Undefined = 0
    <ComponentModel.Description("Pull, Prompt, Flatten")>
    PullPromptFlatten
    <ComponentModel.Description("Prompt, Pull, Flatten")>
    PromptPullFlatten
End Enum

Public Enum RDCommandType
    Text
    StoredProc
End Enum

''' <summary>
''' The base types are pinned 0 to 12. The later names let callers use .NET type names for the same
''' stored types.
''' </summary>
Public Enum RDDataType
    BigInt = 0
    Int = 1
    DateTime = 2
    [Decimal] = 3
    Float = 4
    Real = 5
    VarChar = 6
    UniqueIdentifier = 7
    NVarChar = 8
    DateTimeLong = 9
    VarBinary = 10
    PercentOrNumber = 11
    Price = 12
    Int64 = BigInt
    Int32 = Int
    [Double] = Float
    [Single] = Real
    ''' <summary>
    ''' String maps to NVarChar (8), not VarChar (6).
    ''' </summary>
    [String] = NVarChar
    Guid = UniqueIdentifier
End Enum

''' <summary>
''' ExecOnly is 0 and the default; ReturnDataSets is a second name for Query (1).
''' </summary>
Public Enum RDExecuteType
    ExecOnly = 0
    Query = 1
    ReturnDataSets = Query
End Enum

''' <summary>
''' Undefined is -1, so an unset field reads as Standard (0), not Undefined.
''' </summary>
Public Enum ReportTemplateType
    <ComponentModel.Description("")>
    Undefined = -1
    <ComponentModel.Description("Standard")>
    Standard = 0
    <ComponentModel.Description("Basic")>
    Basic = 1
    <ComponentModel.Description("Custom")>
    Custom = 2
End Enum

''' <summary>
''' Undefined is -1, so EmailClient (0) is the value of an unset field.
''' </summary>
Public Enum ReportViewerType
    <ComponentModel.Description("")>
    Undefined = -1

    <ComponentModel.Description("Email Client")>
    EmailClient = 0
    <ComponentModel.Description("Browser")>
    Browser = 1
End Enum

''' <summary>
''' The member names are upper case, while the Description gives the mixed-case text. Undefined (0)
''' is the default.
''' </summary>
Public Enum RequestType
    <ComponentModel.Description("Undefined")>
    Undefined = 0
    <ComponentModel.Description("Insert")>
    INSERT = 1
    <ComponentModel.Description("Update")>
    UPDATE = 2
End Enum

''' <summary>
''' None through PreserveAmpersand run 0 to 4, Prompt shares 2 with Colon, and Sentence and
''' Notification jump to 14 and 15. The enum is not marked Flags, so each value is a single choice.
''' </summary>
Public Enum ResourceStringFormatType
    None
    Ellipsis
    Colon
    Parentheses
    PreserveAmpersand
    Prompt = Colon
    Sentence = 14
    Notification = 15
    End Enum

''' <summary>
''' Base values run from None 0 to NoChange 5. Create, Modify, Cancel and Unchanged are second names
''' for Submission, Revision, Pull and NoChange.
''' </summary>
Public Enum ResponsePending
    None
    Submission
    Revision
    Pull
    Status
    NoChange
    Create = Submission
    Modify = Revision
    Cancel = Pull
    Unchanged = NoChange
End Enum

Public Enum RevisionType
    None
    Volume
    LimitPrice
    StopPrice
    TrailPrice
    ActivationValue
    MaximumShowVolume

End Enum

''' <summary>
''' Stored in a Byte, with levels that nest as bit masks: Orders sets bit 1, Info is 3 (bits 1 and
''' 2) and Verbose is 7 (bits 1, 2 and 4). So Verbose And Info equals Info, while bits 2 and 4 have
''' no name of their own.
''' </summary>
<Flags()> Public Enum RiskDebugType As Byte
    None = 0 'Full logging
    Orders = 1
    Info = 3 'Orders and info
    Verbose = 7 'orders, info and verbose connection information
End Enum

''' <summary>
''' Undefined is pinned at 0, followed by Low 1, Medium 2 and High 3.
''' </summary>
Public Enum RiskLevelType '// @DB: UNSIGNED INT #ENUMDESCRIPTION: RiskLevelType
    <ComponentModel.Description("Undefined")>
    Undefined = 0
    <ComponentModel.Description("Low")>
    Low
    <ComponentModel.Description("Medium")>
    Medium
    <ComponentModel.Description("High")>
    High
End Enum

''' <summary>
''' Short codes numbered implicitly from Undefined 0 to IPL 10, with the Description attribute
''' spelling each out.
''' </summary>
Public Enum RiskRulesType
	<ComponentModel.Description("Undefined")>
	Undefined = 0
	<ComponentModel.Description("Portfolio Margin Modifier")>
	PMM
	<ComponentModel.Description("Product Position Limit")>
	PP
	<ComponentModel.Description("Aggregated Position Limit")>
	APL
	<ComponentModel.Description("Max Order Size")>
	MOS
	<ComponentModel.Description("Max Daily Loss")>
	MDL
	<ComponentModel.Description("Filled Futures Order OTE")>
	FFOTE
	<ComponentModel.Description(" Position Limit Aggregation Method")>
	PLAM
	<ComponentModel.Description("Option Conversion Ratio")>
	OCR
	<ComponentModel.Description("Liquidation Only")>
	LIQ
	<ComponentModel.Description("Instrument Position Limit")>
	IPL
End Enum

''' <summary>
''' Failed is -1, so Success is 0 and the default, and the failure reasons run from 1 to 4.
''' </summary>
Public Enum SaveNewUserResult
    Failed = -1
    Success
    UnallowedToSaveForFirm
    UserAlreadyExistsForFirm
    CopyFromUsernameNotFound
    UserAlreadyExists
End Enum

''' <summary>
''' Registered is pinned at 1, and the rest follow from Reregistered 2 to Subscribed 6.
''' </summary>
Public Enum SelfRegStatus
	Unknown = 0
    Registered = 1
    Reregistered
    FollowUpSent
    Deleted
    Extended
    Subscribed
End Enum

''' <summary>
''' Only two values exist, None 0 and Always -2; -1 has no name.
''' </summary>
Public Enum Sequence
	None = 0
	Always = -2
End Enum

''' <summary>
''' All is its own value, 2, not a combination of T4 (0) and Standalone (1).
''' </summary>
Public Enum ServiceType
    T4 = 0
    Standalone = 1
    All = 2
End Enum

''' <summary>
''' The implicit values 0, 1 and 2 happen to be separate bits, so PIN Or Bio gives 3, a combination
''' with no name. A third method declared next would get 3 and overlap both, so it needs an explicit
''' 4.
''' </summary>
<Flags()> Public Enum SimpleSignInMethod As Integer
    None
    PIN
    Bio
End Enum

''' <summary>
''' Depth 0, Settlement 1, DepthPrior1 2, SettlementPrior1 3; Depth is the default.
''' </summary>
Public Enum SkewExpiryType
    Depth
    Settlement
    DepthPrior1
    SettlementPrior1
End Enum

Public Enum SlideIntervalType
    <ComponentModel.Description("Undefined")>
    Undefined = 0
    <ComponentModel.Description("Ticks")>
    Ticks = 1
    <ComponentModel.Description("Dollars")>
    Dollars = 2
    <ComponentModel.Description("Percentage")>
    Percentage = 3
End Enum

''' <summary>
''' Each item is one bit, from 1 up to 262144. All is 1974, which is 2 + 4 + 16 + 32 + 128 + 256 +
''' 512 + 1024. It includes BestRealAndImpliedBidOffer but not BestRealBidOffer (1), LastTradeSpd
''' (8), HeldSettlement (64) or any bit from 2048 up.
''' </summary>
<Flags()> Public Enum SnapshotInclude
    None = 0 'default value
    BestRealBidOffer = 1
    BestRealAndImpliedBidOffer = 2
    LastTrade = 4
    LastTradeSpd = 8
    TotalTradedVolume = 16
    Settlement = 32
    HeldSettlement = 64
    OpenInterest = 128
    ClearedVolume = 256
    Mode = 512
    HighLow = 1024
    All = 1974

    ''' <summary>
    ''' BestBidOffer and TotalTradeVolume reuse existing bits, and each member after them adds a new
    ''' bit from 2048 to 262144.
    ''' </summary>
    BestBidOffer = BestRealBidOffer
    TotalTradeVolume = TotalTradedVolume
    BestBidOfferPricesOnly = 2048
    BestBidOfferTime = 4096
    LastTradePricesOnly = 8192
    LastTradeSummary = 16384
    LastTradeSummaryTime = 32768
    MarketModeFlags = 65536
    SettlementPricesOnly = 131072
    SettlementTime = 262144
End Enum

''' <summary>
''' Success is 0 and OK is its second name, so an unset result reads as Success.
''' </summary>
Public Enum SnapshotResult
    Success = 0
    Failed
    NoPermission
    NoQuoteServer
    OK = Success
End Enum

''' <summary>
''' Implicitly numbered from None 0 to TriangleHollow 18; the arrows and shapes each have a Hollow
''' counterpart.
''' </summary>
Public Enum SpecialButtonType
    <ComponentModel.Description("")>
    None = 0
    <ComponentModel.Description("Up")>
    Up
    <ComponentModel.Description("Down")>
    Down
    <ComponentModel.Description("Minimize")>
    Minimize
    <ComponentModel.Description("Maximize")>
    Maximize
    <ComponentModel.Description("Restore")>
    Restore
    <ComponentModel.Description("Close")>
    Close
    <ComponentModel.Description("Left")>
    Left
    <ComponentModel.Description("Right")>
    Right
    <ComponentModel.Description("Up Hollow")>
    UpHollow
    <ComponentModel.Description("Down Hollow")>
    DownHollow
    <ComponentModel.Description("Left Hollow")>
    LeftHollow
    <ComponentModel.Description("Right Hollow")>
    RightHollow
    <ComponentModel.Description("Square")>
    Square
    <ComponentModel.Description("Square Hollow")>
    SquareHollow
    <ComponentModel.Description("Circle")>
    Circle
    <ComponentModel.Description("Circle Hollow")>
    CircleHollow
    <ComponentModel.Description("Triangle")>
    Triangle
    <ComponentModel.Description("Triangle Hollow")>
    TriangleHollow

End Enum

''' <summary>
''' Bits 1, 2 and 4 let one request ask for several statement kinds; for example, DST Or MST is 3.
''' </summary>
<Flags()> Public Enum StatementRequestType
    <ComponentModel.Description("Undefined")>
    Undefined = 0
    <ComponentModel.Description("Daily Statements")>
    DST = 1
    <ComponentModel.Description("Monthly Statements")>
    MST = 2
    <ComponentModel.Description("Yearly Statements")>
    YST = 4
End Enum

''' <summary>
''' Not Flags; the values run 0 to 5, with Daily as the default.
''' </summary>
Public Enum StatementType
    Daily
    Monthly
    Yearly1099
    DailyMaster
    MonthlyMaster
    MonthlyBundle
End Enum

''' <summary>
''' Undefined is -1, so an unset field reads as StopLimit (0).
''' </summary>
Public Enum StopLimitDisplayType
    <ComponentModel.Description("")>
    Undefined = -1

    <ComponentModel.Description("Stop Limit")>
    StopLimit = 0

    <ComponentModel.Description("Limit Stop")>
    LimitStop = 1
End Enum 'StopLimitDisplayType

End Namespace
