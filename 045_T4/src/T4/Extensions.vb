' Declares the enumerations shared across the T4 namespace; they hold no logic and only name
' integer values. Many members carry a System.ComponentModel Description attribute that holds
' display text. Several enums declare aliases that reuse another member's value, so equality and
' Select Case go by the number, not by the name. StrategyType is also tagged so that
' Newtonsoft.Json writes it as a member name rather than a number. Members without an explicit
' value count up from the one before, so inserting or reordering members renumbers the ones that
' follow.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Namespace T4
    ''' <summary>
    ''' StringEnumConverter writes the member name as a JSON string and reads names back. By default
    ''' it also accepts integer values. Where several names share one value, as with the aliases at
    ''' the end, only one of those names can be written for that value.
    ''' </summary>
    <JsonConverter(GetType(StringEnumConverter))>
    Public Enum StrategyType
        ''' <summary>
        ''' Any (-1) sits below every real strategy. The default value of a StrategyType field is 0,
        ''' so an unassigned field reads as None ("Outright"), not Any.
        ''' </summary>
        <Description("")>
        Any = -1
        <Description("Outright")>
        None = 0
        <Description("Calendar Spread")>
        CalendarSpread = 1
        <Description("Reduced Tick Calendar Spread")>
        RTCalendarSpread = 2
        <Description("Inter Contract Spread")>
        InterContractSpread = 3
        <Description("Butterfly")>
        Butterfly = 4
        <Description("Condor")>
        Condor = 5
        <Description("Double Butterfly")>
        DoubleButterfly = 6
        <Description("Horizontal")>
        Horizontal = 7
        <Description("Bundle")>
        Bundle = 8
        <Description("Month vs. Pack")>
        MonthVsPack = 9
        <Description("Pack")>
        Pack = 10
        <Description("Pack Spread")>
        PackSpread = 11
        <Description("Pack Butterfly")>
        PackButterfly = 12
        <Description("Bundle Spread")>
        BundleSpread = 13
        <Description("Strip")>
        Strip = 14
        <Description("Crack")>
        Crack = 15
        <Description("Treasury Spread")>
        TreasurySpread = 16
        <Description("Crush")>
        Crush = 17
        ''' <summary>
        ''' The numbering jumps from Crush (17) to 19, so 18 has no name. Casting 18 to StrategyType
        ''' gives a value that ToString shows as "18".
        ''' </summary>
        <Description("3-Way")>
        ThreeWay = 19
        <Description("3-Way: Straddle vs Call")>
        ThreeWayStraddleVsCall = 20
        <Description("3-Way: Straddle vs Put")>
        ThreeWayStraddleVsPut = 21
        <Description("Box")>
        Box = 22
        <Description("XmasTree")>
        XmasTree = 23
        <Description("Conditional Curve")>
        ConditionalCurve = 24
        <Description("Double")>
        [Double] = 25
        <Description("Horizontal Straddle")>
        HorizontalStraddle = 26
        <Description("Iron Condor")>
        IronCondor = 27
        <Description("Ratio 1x2")>
        Ratio1x2 = 28
        <Description("Ratio 1x3")>
        Ratio1x3 = 29
        <Description("Ratio 2x3")>
        Ratio2x3 = 30
        <Description("Risk Reversal")>
        RiskReversal = 31
        <Description("Straddle Strip")>
        StraddleStrip = 32
        <Description("Straddle")>
        Straddle = 33
        <Description("Strangle")>
        Strangle = 34
        <Description("Vertical")>
        Vertical = 35
        <Description("Jelly Roll")>
        JellyRoll = 36
        <Description("Iron Butterfly")>
        IronButterfly = 37
        <Description("Guts")>
        Guts = 38
        <Description("Generic")>
        Generic = 39
        <Description("Diagonal")>
        Diagonal = 40
        <Description("Covered 3-Way")>
        CoveredThreeWay = 41
        <Description("Covered 3-Way: Straddle vs Call")>
        CoveredThreeWayStraddleVsCall = 42
        <Description("Covered 3-Way: Straddle vs Put")>
        CoveredThreeWayStraddleVsPut = 43
        <Description("Covered Box")>
        CoveredBox = 44
        <Description("Covered XmasTree")>
        CoveredXmasTree = 45
        <Description("Covered Conditional Curve")>
        CoveredConditionalCurve = 46
        <Description("Covered Double")>
        CoveredDouble = 47
        <Description("Covered Horizontal Straddle")>
        CoveredHorizontalStraddle = 48
        <Description("Covered Iron Condor")>
        CoveredIronCondor = 49
        <Description("Covered Ratio 1x2")>
        CoveredRatio1x2 = 50
        <Description("Covered Ratio 1x3")>
        CoveredRatio1x3 = 51
        <Description("Covered Ratio 2x3")>
        CoveredRatio2x3 = 52
        <Description("Covered Risk Reversal")>
        CoveredRiskReversal = 53
        <Description("Covered Straddle Strip")>
        CoveredStraddleStrip = 54
        <Description("Covered Straddle")>
        CoveredStraddle = 55
        <Description("Covered Strangle")>
        CoveredStrangle = 56
        <Description("Covered Vertical")>
        CoveredVertical = 57
        <Description("Covered Jelly Roll")>
        CoveredJellyRoll = 58
        <Description("Covered Iron Butterfly")>
        CoveredIronButterfly = 59
        <Description("Covered Guts")>
        CoveredGuts = 60
        <Description("Covered Generic")>
        CoveredGeneric = 61
        <Description("Covered Diagonal")>
        CoveredDiagonal = 62
        <Description("Covered Butterfly")>
        CoveredButterfly = 63
        <Description("Covered Condor")>
        CoveredCondor = 64
        <Description("Covered Horizontal")>
        CoveredHorizontal = 65
        <Description("Covered Strip")>
        CoveredStrip = 66
        <Description("Covered Option")>
        CoveredOption = 67
        <Description("Balanced Strip")>
        BalancedStrip = 68
        <Description("Unbalanced Strip")>
        UnbalancedStrip = 69
        <Description("Inter Contract Strip")>
        InterContractStrip = 70
        <Description("Invoice Swap")>
        InvoiceSwap = 71
        <Description("Interest Rate Swap")>
        InterestRateSwap = 72
        <Description("Average Price Strip")>
        AveragePriceStrip = 73
        <Description("Treasury Tail")>
        TreasuryTail = 74
        <Description("Average Price Strip Spreads")>
        AveragePriceStripSpread = 75
        <Description("Invoice Swap Calendar Spreads")>
        InvoiceSwapCalendar = 76
        <Description("Invoice Swap Switches")>
        InvoiceSwapSwitches = 77
        <Description("Volatility Quoted Option")>
        VolatilityQuotedOption = 78
        <Description("FX Spot Spread")>
        FXSpot = 79
        <Description("Average Price Bundle")>
        AveragePriceBundle = 80
        <Description("Fixed Price Ratio Spread")>
        FixedPriceRatioSpread = 81
        <Description("SA-CBOT Soybean Spread")>
        SACBOTSoybeanSpread = 82
        <Description("Balanced Strip Butterfly")>
        BalancedStripButterfly = 83
        ''' <summary>
        ''' The aliases from here down declare no Description of their own. Each one is equal to its
        ''' target, so ButterflySpread = Butterfly is True, because both are 4.
        ''' </summary>
        ButterflySpread = Butterfly
        IronButterflySpread = IronButterfly
        All = Any
        Unknown = Any
        Outright = None
        Outrights = None
        Normal = None
        ' Names 001 (MilaTro) uses: an outright (no strategy).
        StrategyTypeNone = None
    End Enum

    ''' <summary>
    ''' NoConversion (-1) is kept apart from the real conversion modes, which run from 0 to 4. A
    ''' default-initialised field therefore holds FromDisplay, not NoConversion.
    ''' </summary>
    Public Enum StrikeConversionMethod
        NoConversion = -1
        FromDisplay = 0
        FromShortDecimalEighths = 1
        FromDecimal = 2
        FromRealDecimal = 3
        FromClearingDecimal = 4
    End Enum

    ''' <summary>
    ''' There are no explicit values, so Add is 0, Divide is 1 and Nob is 2, and the default is Add.
    ''' </summary>
    Public Enum SyntheticCalculation
        Add
        Divide
        Nob
    End Enum

    Public Enum SyntheticPricing
        Ticks
        ''' <summary>
        ''' The brackets are needed because Decimal is a Visual Basic keyword. The member's name is
        ''' still Decimal and its value is 1.
        ''' </summary>
        [Decimal]
        ThirtySeconds
        Cash
    End Enum

    Public Enum TaskPromptType
        ''' <summary>
        ''' The Description here is a single space, not an empty string. Undefined is 0, which makes
        ''' it the default; the following members are 1 to 3.
        ''' </summary>
        <Description(" ")>
        Undefined = 0
        <Description("Submit Confirm")>
        SubmitConfirm
        <Description("Too Soon")>
        TooSoon
        <Description("Group Accounts Not Supported")>
        GroupAccountsNotSupported
    End Enum

    Public Enum TaskType
        ''' <summary>
        ''' The members after Undefined count up implicitly, from PositionReverse (1) to
        ''' AccountFlatten (4).
        ''' </summary>
        <Description(" ")>
        Undefined = 0
        <Description("Reverse Position")>
        PositionReverse
        <Description("Flatten Position")>
        PositionFlatten
        <Description("Reverse Account")>
        AccountReverse
        <Description("Flatten Account")>
        AccountFlatten
    End Enum

    Public Enum TextDataType
        Text
        JSON
        XML
        MarkUp
        ''' <summary>
        ''' SQL has the same value as MarkUp (3), so a Select Case cannot tell them apart. A branch
        ''' written for SQL also matches MarkUp.
        ''' </summary>
        SQL = MarkUp
    End Enum

    Public Enum TextEncodingType
        ''' <summary>
        ''' Unicode is 0 and is the default; ASCII is 1 and UTF32 is 2.
        ''' </summary>
        <Description("Unicode")>
        Unicode
        <Description("ASCII")>
        ASCII
        <Description("UTF32")>
        UTF32
    End Enum

    Public Enum TheoreticalProfitLossType
        <Description("")>
        Undefined
        <Description("ChangeToTheoPLPriorDayInv")>
        ChangeToTheoPLPriorDayInv
        <Description("ChangeToTheoPLTodaysInv")>
        ChangeToTheoPLTodaysInv
        <Description("ChangeToTheoPL")>
        ChangeToTheoPL
    End Enum

    Public Enum ThreeState
        ''' <summary>
        ''' True is -1 to match Visual Basic, where CInt(True) is -1 and CInt(False) is 0.
        ''' CType(CInt(flag), ThreeState) therefore yields True or False. Note that a default
        ''' ThreeState field is 0, which is False, not NotSpecified.
        ''' </summary>
        [True] = -1
        [False] = 0
        NotSpecified = 1
        Unknown = NotSpecified
        Unspecified = NotSpecified
        ''' <summary>
        ''' The lower-case yes is an alias of True (-1). Case-sensitive name parsing needs it
        ''' spelled exactly this way.
        ''' </summary>
        yes = [True]
    End Enum

    Public Enum TimeType
        ''' <summary>
        ''' Undefined is -1, so the implicit members run from Normal (0) to MarketOnClose (5). A
        ''' default TimeType field therefore holds Normal (Day), not Undefined.
        ''' </summary>
        Undefined = -1
        Normal
        ImmediateAndCancel
        GoodTillCancelled
        CompleteVolume
        MarketOnOpen
        MarketOnClose
        Day = Normal
        GoodTilCancelled = GoodTillCancelled
        ImmediateOrCancel = ImmediateAndCancel
        FillOrKill = CompleteVolume
        AtTheOpening = MarketOnOpen
        AtTheClose = MarketOnClose
        ' Names 001 (MilaTro) uses: GTC, FOK and IOC stand for members above (its DAY is Day: VB names ignore case); GTD (good till date) is a new value.
        GTC = GoodTillCancelled
        FOK = CompleteVolume
        IOC = ImmediateAndCancel
        ''' <summary>
        ''' The explicit 6 is one past MarketOnClose (5), so GTD does not share a value with any
        ''' earlier member.
        ''' </summary>
        GTD = 6
    End Enum

    Public Enum TradeConfirm
        <Description("")>
        Undefined = -1
        <Description("(none)")>
        None
        <Description("Order Ticket")>
        OrderTicket
        <Description("Prompt")>
        Prompt
        <Description("Price Prompt")>
        PricePrompt
        <Description("Price Prompt Outside")>
        PricePromptOutside
        <Description("Pull Prompt Only")>
        PullPrompt
        <Description("")>
        <Obsolete("No longer supported")> GridButton = 999
    End Enum

    Public Enum TradeDateType
        ''' <summary>
        ''' Current is 0 and the default; Prior is 1.
        ''' </summary>
        Current
        Prior
    End Enum

    Public Enum TradeDisplayType
        <Description("All")>
        All
        <Description("Outrights")>
        Outrights
        <Description("Spreads")>
        Spreads
    End Enum

    Public Enum TradingPlatformType
        ''' <summary>
        ''' The member names are short platform codes, and the Description supplies the display
        ''' name. Undefined is 0 and the default.
        ''' </summary>
        <Description("Undefined")>
        Undefined
        <Description("Bloomberg")>
        BLB
        <Description("QUAREVIA")>
        QUAREVIA
        <Description("WELVANIX")>
        WELVANIX
        <Description("System")>
        SYSTEM
        <Description("eSunny")>
        ESN
        <Description("N2N")>
        N2N
        <Description("Other")>
        OTH
        <Description("TradeSniper")>
        TS
        <Description("TT")>
        TT
    End Enum

    Public Enum TransactionNotificationType
        <Description("Undefined")>
        Undefined
        <Description("Pending Notification Pending")>
        PendingNotificationPending
        <Description("Pending Notification Sent")>
        PendingNotificationSent
        <Description("Confirm Notification Pending")>
        ConfirmNotificationPending
        <Description("Confirm Notification Sent")>
        ConfirmNotificatinSent
        <Description("Declined Notification Pending")>
        DeclinedWithdrawalNotificationPending = 7
        <Description("Declined Notification Sent")>
        DeclinedWithdrawalNotificationSent
        <Description("Debit Card Confirm Pending")>
        DebitCardConfirmPending
        <Description("Debit Card Confirm Sent")>
        DebitCardConfirmSent
        <Description("Debit Card Void Pending")>
        DebitCardVoidPending
        <Description("Debit Card Void Sent")>
        DebitCardVoidSent
    End Enum

    Public Enum TransactionStatusType
        <Description("Undefined")>
        Undefined
        ''' <summary>
        ''' The explicit values pin the numbering in places. PendingApproval is 4, and Approved
        ''' through ApprovedBackOfficeUnavailable take 5 to 7. BackOfficeInitiated restarts at 9,
        ''' and the members after it run on to BackOfficeLiquidationFeeSuccess at 16.
        ''' </summary>
        <Description("Pending Approval")>
        PendingApproval = 4
        <Description("Approved")>
        Approved
        <Description("Rejected")>
        Rejected
        <Description("Approved Back Office Unavailable")>
        ApprovedBackOfficeUnavailable
        <Description("Back Office Initiated")>
        BackOfficeInitiated = 9
        <Description("Back Office Success")>
        BackOfficeSuccess
        <Description("Back Office Failed")>
        BackOfficeFailed
        <Description("Back Office Confirmed")>
        BackOfficeConfirmed
        <Description("Liquidation Fees For Order Submitted By Account Handler")>
        ApprovedLiquidationFee
        <Description("Liquidation Fees For Order Submitted By Account Handler Backoffice Unavailable")>
        ApprovedLiquidationFeeBackOfficeUnavailable
        <Description("Back Office Liquidation Fee Initiated")>
        BackOfficeLiquidationFeeInitiated
        <Description("Back Office Liquidation Fee Success")>
        BackOfficeLiquidationFeeSuccess
        <Description("Back Office Liquidation Confirmed")>
        BackOfficeLiquidationConfirmed = 18
        <Description("Declined Withdrawal")>
        DeclinedWithdrawal
        <Description("Canceled Withdrawal")>
        CanceledWithdrawal
        <Description("Error Withdrawal")>
        ErrorWithdrawal
        <Description("Declined Deposit")>
        DeclinedDeposit
        <Description("Canceled Deposit")>
        CanceledDeposit
        <Description("Error Deposit")>
        ErrorDeposit
        <Description("Settled Deposit Success")>
        SettledDepositSuccess
        <Description("Settled Deposit Failed")>
        SettledDepositFailed
        <Description("Settled Deposit Voided")>
        SettledDepositVoided
        <Description("ACH First Deposit")>
        ACHFirstDeposit
        <Description("Duplicate Transaction")>
        DuplicateTransaction
        <Description("Approved Pending Card Match")>
        ApprovedPendingCardMatch
    End Enum

    ''' <summary>
    ''' Used to determine whether or not an action can be triggered by some trigger type.  Currently
    ''' these trigger actions are used for both alerting-based triggers and auto-liquidation based triggers.
    ''' </summary>
    <Flags()>
    Public Enum TriggerActionType
        <Description("")>
        Undefined = 0
        <Description("Auto Liquidation Position")>
        AutoLiqPosition = 1
        <Description("Cancel All Account Working")>
        CancelAllWorkingAccount = 2
        <Description("Cancel All Position Working")>
        CancelAllWorkingPosition = 3
        <Description("Cancel Minimum Position Working")>
        CancelMinimumWorkingPosition = 4
        <Description("Auto Liquidation Notification")>
        AutoLiqNotification = 5
        <Description("Email Notification")>
        EmailNotification = 6
        <Description("Push Notification")>
        PushNotification = 7
        <Description("Disable Account")>
        DisableAccount = 8
        <Description("Auto Liquidate And Cancel Account")>
        AutoLiqAndCancelAccount = 9
        <Description("Auto Liquidate Account")>
        AutoLiqAccount = 10
    End Enum

    Public Enum TriggerContextType
        <Description("")>
        Undefined = 0
        <Description("Auto Liquidation")>
        AutoLiq
        <Description("Alerting")>
        Alerting
    End Enum

    Public Enum TriggerType
        <Description("")>
        Undefined = 0
        <Description("Price Limit")>
        PriceLimit
        <Description("Market Expiration")>
        MarketExpiration
        <Description("Market Close")>
        MarketClose
        <Description("Insufficient Margin")>
        InsufficientMargin
        <Description("Position Liquidated")>
        PositionLiquidated
        <Description("Loss Limit Exceeded")>
        LossLimitExceeded
        <Description("Minimum Equity")>
        MinimumEquity
        <Description("Insufficiant Margin")>
        <Obsolete("Deal with spelling typo.  Eventually this enum can be removed.")> InsufficiantMargin = 100
    End Enum

    Public Enum TwoFactorAuthTokenDeliveryMethod
        SMS
        Email
        ''' <summary>
        ''' SendByEmail is an alias of Email (1); SMS is 0 and the default.
        ''' </summary>
        SendByEmail = Email
    End Enum

    Public Enum TwoFactorAuthorizationType
        Forever
        ThirtyDays
        SessionOnly
        Banned
        ''' <summary>
        ''' None is declared last, but its explicit -1 keeps it out of the implicit run from Forever
        ''' (0) to Banned (3). A default field of this type is therefore Forever, not None.
        ''' </summary>
        None = -1
    End Enum

    Public Enum TwoFactorEnabledStatus
        ''' <summary>
        ''' Pending is 0, so an unassigned field reads as Pending, not Disabled.
        ''' </summary>
        Disabled = -1
        Pending = 0
        Enabled = 1
    End Enum

    Public Enum TwoFactorRequest
        AccountVerificationRequest = 0
        TwoFactorAuthenticationRequest = 1
        TwoFARequestCheck = 2
    End Enum

    Public Enum TwoFactorTokenRequestType
        WarnNotConfigured = -1
        ''' <summary>
        ''' The implicit ResendRequest comes after TokenExpired (2), so it is 3. The aliases
        ''' declared after it take explicit values and do not advance the count.
        ''' </summary>
        InitialRequest = 0
        InvalidToken = 1
        TokenExpired = 2
        ResendRequest
        NoOp = WarnNotConfigured
        Initial = InitialRequest
        Login = InitialRequest
        RetryInvalid = InvalidToken
        RetryExpired = TokenExpired
    End Enum

    Public Enum UDSStatus
        ''' <summary>
        ''' Unknown is 0 and the default; Success is 1, Failed is 2 and AlreadyExists is 3.
        ''' </summary>
        Unknown
        Success
        Failed
        AlreadyExists
    End Enum

    Public Enum UseReferencePrice
        <Description("Use Reference Market When Actual Market Is Unavailable")>
        WhenUnavailable = 0
        <Description("Always Use Reference Market")>
        Always = 1
        MidSettlement
    End Enum

    Public Enum VolatilityHistogramType
        <Description("")>
        Undefined = 0
        <Description("Theo Vol vs Mkt Vol")>
        TheoVolVsMktVol = 1
        <Description("Theo Vol vs Settle Vol")>
        TheoVolVsSettleVol = 2
        <Description("Mkt Vol vs Settle Vol")>
        MktVolVsSettleVol = 3
    End Enum

    Public Enum VolumeFormatType
        ''' <summary>
        ''' Net is 0 and the default; the other layouts are 1 and 2.
        ''' </summary>
        Net
        Net_Buys_Sells
        Buys_Sells_Net
    End Enum

    Public Enum WindowLinkInfoShareDirection
        <Description("No Send or Receive")>
        Undefined = 0
        <Description("Send and Receive")>
        SendAndReceive = 1
        <Description("Send")>
        Send = 2
        <Description("Receive")>
        Receive = 3
    End Enum
End Namespace
