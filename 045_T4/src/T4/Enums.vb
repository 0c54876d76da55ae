Imports System.ComponentModel

Namespace T4

    ''' <summary>
    ''' Specifies how to reset account values when resetting an account to a starting credit percent
    ''' </summary>
    Public Enum AccountResetType

        ''' <summary>
        ''' Default is a Visual Basic keyword, so it is bracketed. As the first member it takes 0,
        ''' the value an unassigned reset type holds.
        ''' </summary>
        [Default]

        CurrentBalance

        InitialBalance

    End Enum

    ''' <summary>
    ''' Specifies source type to retrieve account contracts.
    ''' </summary>
    Public Enum AccountContractsSourceType
        ''' <summary>
        ''' Represent account contracts that contain orders and position attributed to the account.
        ''' </summary>
        Account

        ''' <summary>
        ''' Represent account contracts that are mapped with unique contracts based on market and threshold limit 
        ''' in contract exposure object.
        ''' </summary>
        ContractExposure
    End Enum

    ''' <summary>
    ''' Describes the type of changes to the account in redo	
    ''' </summary>
    Public Enum AccountUndoType

        Undefined

        ''' <summary>
        ''' Account was created
        ''' </summary>
        Create = 1

        ''' <summary>
        ''' I the user accepted or rejected margin invitation from funding firm
        ''' </summary>
        MarginInvitationResponse

        ''' <summary>
        ''' Account was deleted
        ''' </summary>
        Delete = -1

        ''' <summary>
        ''' User agreements were accepted
        ''' </summary>
        LegalDocAccepted = 5

        ''' <summary>
        ''' User was removed from a role in SIMEX trading
        ''' </summary>
        DeleteContractExposure

        ''' <summary>
        ''' contract pnl recalculation
        ''' </summary>
        PnLEOD

        IncomingCashAccepted = 3

        DataChanged

    End Enum

#If False Then ' duplicate: one copy of this type is built
    ''' <summary>
    ''' Specifies account type
    ''' </summary>
    Public Enum AccountType

        ''' <summary>
        ''' Represent "Not defined" account type
        ''' </summary>
        Undefined

        ''' <summary>
        ''' Represent regular Individual Cash account type
        ''' </summary>
        Individual

        ''' <summary>
        ''' Represent Individual account type used in SIMEX
        ''' </summary>
        SIMEX_Individual

        ''' <summary>
        ''' Represent Market Maker account type used in SIMEX
        ''' </summary>
        SIMEX_MM

        ''' <summary>
        ''' Represent Corporate account type used in SIMEX
        ''' </summary>
        SIMEX_Corporate

        ''' <summary>
        ''' Represent Firm master account type 
        ''' </summary>
        FirmMaster

        ''' <summary>
        ''' Represent Firm child account type
        ''' </summary>
        FirmChild

    End Enum
#End If

    ''' <summary>
    ''' Defines how to apply activity based commissions.
    ''' </summary>
    Public Enum ActivityBasedCommissionsApplyType

        ''' <summary>
        ''' There is no Undefined member, so an unassigned apply type reads as Automatic (0).
        ''' </summary>
        Automatic

        Manual

        Disabled

    End Enum

    ''' <summary>
    ''' None (0) falls back to the firm default, while Unknown (1) means the commission is not yet
    ''' set. An unassigned value therefore reads as None, not Unknown.
    ''' </summary>
    Public Enum ActivityBasedCommissionsType

        ''' <summary>
        ''' No commission defined under the account. Use firm default commission.
        ''' </summary>
        None

        ''' <summary>
        ''' Commission is not yet defined by user.
        ''' </summary>
        Unknown

        ''' <summary>
        ''' Commission is defined under the account.
        ''' </summary>
        Defined

        ''' <summary>
        ''' Commission is defined via group in SIMEX
        ''' </summary>
        GroupCommission

    End Enum

    ''' <summary>
    ''' Defines the naming portion of an Order Comment identifier. This name may be rendered by a client or compacted down to 
    ''' a block and number by the API layer before being sent to the GateKeeper
    ''' </summary>
    Public Enum AdditionalActionType

        ''' <summary>
        ''' The API layer may compact these names to a number, so values are positional and must not
        ''' move: Previous is 0, Last is 14 and SessLow is 34. Add new actions only after SessLow.
        ''' </summary>
        Previous

        Current

        Open

        High

        Low

        Close

        PreviousVolume

        PreviousBid

        PreviousBidQty

        PreviousSettlement

        Ask

        AskQty

        Trade

        TradeQty

        Last

        LastQty

        BetterBid

        BetterAsk

        BetterBidOrAsk

        SettlementVolume

        TotalVolume

        VWAP

        OpenInterest

        IMPBid

        IMPBidQty

        IMPAsk

        IMPAskQty

        IMPLast

        IMPLastQty

        IMPBetterBid

        IMPBetterBidQty

        IMPBetterAsk

        IMPBetterAskQty

        SessHigh

        ''' <summary>
        ''' SessLow is 34, the last value. Append new actions below it.
        ''' </summary>
        SessLow

    End Enum


    ''' <summary>
    ''' Describes the alerting start stop options, such as off/on/detect based upon buying power limit
    ''' </summary>
    Public Enum AlertingStartStopOptions

        ''' <summary>
        ''' Undefined is 0, so an unset option is none of Detect, On or Off. The others follow at 1,
        ''' 2 and 3.
        ''' </summary>
        Undefined

        Detect

        [On]

        [Off]

    End Enum

    ''' <summary>
    ''' Specifies alert type
    ''' </summary>
    Public Enum AlertType

        ''' <summary>
        ''' Represent "not defined" alert type
        ''' </summary>
        Undefined = 0

        ''' <summary>
        ''' Represent EndOfDay alert.
        ''' </summary>
        EndOfDay = 1

        ''' <summary>
        ''' Represent InDay alert.
        ''' </summary>
        InDay = 2

    End Enum

    ''' <summary>
    ''' Defines the source of the call that triggered an alert
    ''' </summary>
    Public Enum AlertTriggerType

        ''' <summary>
        ''' None is 0, so an alert with no recorded trigger reads as None. Other is the last, at 6.
        ''' </summary>
        None

        CallUpdate

        PositionsPnl

        PriceAlert

        IncomingCash

        PushUpdate

        Other

    End Enum

    ''' <summary>
    ''' Specifies whether or not and how many cross trades are allowed
    ''' </summary>
    Public Enum AllowCrossTradesOptions

        ''' <summary>
        ''' Represent "not defined" whether or not and how many cross trades are allowed
        ''' </summary>
        Undefined

        ''' <summary>
        ''' Cross trades are not allowed
        ''' </summary>
        NotAllowed

        ''' <summary>
        ''' Cross trades are allowed from the same trader
        ''' </summary>
        SingleTrader

        ''' <summary>
        ''' Cross trades are allowed from different traders
        ''' </summary>
        MultiTraders

    End Enum

    ''' <summary>
    ''' Describes an Order source, i.e. the order entry type - UI, API etc
    ''' </summary>
    Public Enum ApiOriginatorType

        ''' <summary>
        ''' Originator codes take their position as value, from Unknown at 0 to PromotedActivity at
        ''' 30. Never insert in the middle.
        ''' </summary>
        Unknown

        ApiLayer

        T4UI

        RTD

        Spreader

        ExtApiMsg

        ConditionalBrackets

        CSV

        Legacy

        Internal

        CoLocUI

        PriceAlertStop

        [Custom]

        Simulator

        T4AEUI

        Browser

        IRS

        SyntheticRepository

        SimullatedMarketStImplied

        SimullatedMarketTickerImplied

        PriceAlertBrackets

        TimeAlertStop

        TimeAlertBrackets

        ConditionalModify

        API_Web_Socket

        API_FIX_Socket

        MobileUI

        MMatch

        Watchdog

        BrokeredActivity

        ''' <summary>
        ''' PromotedActivity is 30, the last value. Add new originators below it.
        ''' </summary>
        PromotedActivity

    End Enum

    ''' <summary>
    ''' Permissions on editing a Firm
    ''' </summary>
    Public Enum ApplicationFirmPriviligeEditType
        ''' <summary>
        ''' New Firm creation
        ''' </summary>
        Create
        ''' <summary>
        ''' Changing an existing Firm
        ''' </summary>
        Modify
        ''' <summary>
        ''' Deleting an existing Firm
        ''' </summary>
        Delete
    End Enum

    ''' <summary>
    ''' Permissions on editing a Firm
    ''' </summary>
    Public Enum ApplicationFirmPriviligeAccessType
        ''' <summary>
        ''' Access other Firm's data or privileges for them
        ''' </summary>
        Manage
        ''' <summary>
        ''' Access own Firm's data or privileges
        ''' </summary>
        Self
    End Enum


    ''' <summary>
    ''' Privileges for accessing user data
    ''' </summary>
    Public Enum ApplicationUserPriviligeAccessType
        ''' <summary>
        ''' Access other User's data or privileges for them
        ''' </summary>
        Manage
        ''' <summary>
        ''' Access own User's data or privileges
        ''' </summary>
        Self
        ''' <summary>
        ''' Access other User's data or privileges for them only when registration is in progress
        ''' </summary>
        InitialRegistration
    End Enum

    ''' <summary>
    ''' Permmissions for editing or implementing a User's data
    ''' </summary>
    Public Enum ApplicationUserPriviligeEditType
        ''' <summary>
        ''' New user creation
        ''' </summary>
        Create
        ''' <summary>
        ''' Changing an existing user
        ''' </summary>
        Modify
        ''' <summary>
        ''' Deleting an existing User
        ''' </summary>
        Delete
        ''' <summary>
        ''' Editing a User's group memberships
        ''' </summary>
        Group
    End Enum

    ''' <summary>
    ''' Describes the complete list of translations of the back office application
    ''' </summary>
    Public Enum AppLanguage

        ''' <summary>
        ''' Languages take their position as value, with English at 0. Add new languages after
        ''' Spanish (9) so the existing values hold.
        ''' </summary>
        English

        Arabic

        Portuguese

        Russian

        Vietnamese

        French

        Korean

        Thai

        Chinese

        Spanish
    End Enum

    ''' <summary>
    ''' Types of assignment Algorithm used by C/ETS/PCM.
    ''' </summary>
    Public Enum AssignmentAlgorithmType

        Undefined

        ''' <summary>
        ''' Triangular distribution algorithm
        ''' </summary>
        Triangular

        ''' <summary>
        ''' Pro-rata distribution algorithm
        ''' </summary>
        ProRata

        ''' <summary>
        ''' Discrepancy minimizing algorithm using iterative search technique
        ''' </summary>
        DiscrepancyMinimizing

        ''' <summary>
        ''' subject to size (Long)
        ''' </summary>
        SubjectToSizeLong

    End Enum

    ''' <summary>
    ''' Describes possible validations of API roles based on parent child relationship
    ''' </summary>
    Public Enum AssociativeAccessValidation
        ''' <summary>
        ''' Account and order package ids match.
        ''' </summary>
        AccountIDMatch

        ''' <summary>
        ''' Any package id match.
        ''' </summary>
        AnyPackageIDMatch

        ''' <summary>
        ''' Account master package id matches order package id.
        ''' </summary>
        AccountMasterPackageIDMatch

        ''' <summary>
        ''' Account FCM package id matches order package id.
        ''' </summary>
        AccountFCMPackageIDMatch

    End Enum

    ''' <summary>
    ''' Describes possible values used to create/modify/view the group with both parent/child association by the user
    ''' </summary>
    Public Enum AssociativeValueType

        Firm
        FirmGroup

    End Enum


    ''' <summary>
    ''' This enum specifies an authenticated user's authorization state for an individual Route
    ''' </summary>
    Public Enum AuthorizationState

        ''' <summary>
        ''' Default
        ''' </summary>
        Undefined

        ''' <summary>
        ''' Represents an user authorized to perform actions on a given route.
        ''' </summary>
        Authorized

        ''' <summary>
        ''' Represent an user either not authorized to perform actions on a given route
        ''' or the user is not authorized as an exchange user on the exchange that serves the given route
        ''' </summary>
        Unauthorized

        ''' <summary>
        ''' Represents an user either not authorized to perform actions on a given route
        ''' or the user request for complete creation of firm user on a remote firm route
        ''' </summary>
        PendingAuthorization

    End Enum

    ''' <summary>
    ''' Describes the option that enables automatic closing trades
    ''' </summary>
    Public Enum AutoCloseTradesOptions

        ''' <summary>
        ''' Undefined is 0. The two enabled types are 1 and 2, and Disabled is 3.
        ''' </summary>
        Undefined

        EnabledType1

        EnabledType2

        Disabled

    End Enum

    ''' <summary>
    ''' What the result of auto login is for the user
    ''' </summary>
    Public Enum AutoLoginResult

        ''' <summary>
        ''' Unknown is 0 and Success is 1. This differs from LoginResult, where Success is 0 and
        ''' Unknown is -1, so the two enums do not convert by cast.
        ''' </summary>
        Unknown

        Success

        ApplicationError

        UserDoesNotAuthorize

        NoDefaults

        CancelByUser

    End Enum

    ''' <summary>
    ''' Describes flags which indicates available business types.
    ''' </summary>
    Public Enum AvailableBusinessTypes

        ''' <summary>
        ''' The members are single bits (1, 2, 4, 8) so business types can be combined with Or; all
        ''' four together give 15. The enum has no Flags attribute, so ToString on a combination
        ''' such as Regular Or Hedger prints "3" rather than the names.
        ''' </summary>
        None = 0

        ''' <summary>
        ''' Represent regular account group used be a trader or when an account is managed firm-wide.
        ''' </summary>
        Regular = 1 << 0

        ''' <summary>
        ''' Represent "Corporate Hedger" account group.
        ''' </summary>
        Hedger = 1 << 1

        ''' <summary>
        ''' Represents "Funded Trader" account group.
        ''' </summary>
        FundedTrader = 1 << 2

        ''' <summary>
        ''' FirmWide is 1 &lt;&lt; 3 = 8, the next free bit after FundedTrader at 4.
        ''' </summary>
        FirmWide = 1 << 3

    End Enum

    ''' <summary>
    ''' Status in depth service
    ''' </summary>
    Public Enum BboIndicator
        ''' <summary>
        ''' Used by GK only, default status
        ''' </summary>
        Undefined
        ''' <summary>
        ''' When updating GK, BCast IBBO, etc in Depth Service, this flag indicates that it is not their responsibility so we cannot decide
        ''' BBO and so cannot set IsBbo
        ''' </summary>
        BboNotDefined
        ''' <summary>
        ''' Not BBO
        ''' </summary>
        NotBbo
        ''' <summary>
        ''' BBO
        ''' </summary>
        IsBbo
    End Enum
    ''' <summary>
    ''' Execution state of orders
    ''' </summary>
    Public Enum BrackettingMode

        Undefined

        ''' <summary>
        ''' Orders being executed one at a time and next one gets executed after the previous one is fully filled.
        ''' </summary>
        Sequential

        ''' <summary>
        ''' Orders being executed ad the same time.
        ''' </summary>
        Parallel

        ''' <summary>
        ''' Catch all
        ''' </summary>
        PrimaryOnly

    End Enum

    ''' <summary>
    ''' Defines the Broker Update types
    ''' </summary>
    Public Enum BrokerUpdateType

        Undefined

        ''' <summary>
        ''' Only members of BrokerPackageIDs can invite
        ''' </summary>
        BackOfficeOnly

        ''' <summary>
        ''' Enable any registered trader as a Broker.
        ''' </summary>
        Any

    End Enum

#If False Then ' duplicate: one copy of this type is built
    ''' <summary>
    ''' Is the calculated rate a bid rate or an offer rate
    ''' </summary>
    Public Enum BidOffer

        ''' <summary>
        ''' We need to calculate both the bid and the offer rates
        ''' </summary>
        Undefined = 0

        ''' <summary>
        ''' We need to calculate the bid rate
        ''' </summary>
        Bid = 1

        ''' <summary>
        ''' We need to calculate the offer rate
        ''' </summary>
        Offer = 2

    End Enum
#End If

    ''' <summary>
    ''' Specifies book status
    ''' </summary>
    Public Enum BookStatus

        ''' <summary>
        ''' Represent "Not defined" status of a book.
        ''' </summary>
        Undefined = 0

        ''' <summary>
        ''' Represent "Open" status of a book. 
        ''' </summary>
        Open = 1

        ''' <summary>
        ''' Represent "Close" status of a book. 
        ''' </summary>
        Closed = 2

    End Enum

    ''' <summary>
    ''' Describes browser cluster type.
    ''' </summary>
    Public Enum BrowserClusterType

        ''' <summary>
        ''' The values are explicit from 0 to 3, so the members can be moved without changing them.
        ''' </summary>
        Undefined = 0

        Orphan = 1

        T4Web = 2

        Vendor = 3

    End Enum

    ''' <summary>
    ''' Describes the complete list of Time/Sales time markers
    ''' </summary>
    Public Enum BrowserType

        ''' <summary>
        ''' There is no Undefined member, so an unassigned browser reads as IE (0).
        ''' </summary>
        IE

        NonIE
    End Enum


    ''' <summary>
    ''' There is no Undefined member, so an unassigned option reads as ExponentialMovingAverage (0).
    ''' </summary>
    Public Enum BuyingPowerFactorOptions

        ExponentialMovingAverage
        VolatilityStressMultiplier

    End Enum

    Public Enum BuyingPowerPercentType

        Undefined

        ''' <summary>
        ''' Represents Percentage of equity.
        ''' </summary>
        PercentOfEquity

        ''' <summary>
        ''' Represents scaled down Percentage of equity.
        ''' </summary>
        ScaledPercentOfEquity

    End Enum

    ''' <summary>
    ''' Specifies Buying power rule option types.
    ''' </summary>
    Public Enum BuyingPowerRuleOptionsType

        Undefined

        ''' <summary>
        ''' Specifies initial margin percent from user interface.
        ''' </summary>
        PercentAllowed

        ''' <summary>
        ''' Specifies maintenance margin percent from user interface.
        ''' </summary>
        MarginPercent

        ''' <summary>
        ''' Specifies minimum margin value. Its applicable for type Individual
        ''' </summary>
        MinimumMargin

        ''' <summary>
        ''' Specifies whether regulated type.
        ''' </summary>
        Regulated
    End Enum

    ''' <summary>
    ''' Describes how the buying power used by the trader should be computed
    ''' </summary>
    Public Enum BuyingPowerUsedType

        ''' <summary>
        ''' Represent initial margin 
        ''' </summary>
        InitialMargin

        ''' <summary>
        ''' Represent used credit amount.
        ''' </summary>
        Credit

        ''' <summary>
        ''' Represent the maintenance margin
        ''' </summary>
        MaintenanceMargin

    End Enum

    ''' <summary>
    ''' Specifies the Margin Type
    ''' </summary>
    Public Enum BuyingPowerValueBy
        ''' <summary>
        ''' by currency of Account 
        ''' </summary>
        AccountCurrency

        ''' <summary>
        ''' by currency of Contract
        ''' </summary>
        ContractCurrency

        ''' <summary>
        ''' Cannot Determine 
        ''' </summary>
        CannotDetermine
    End Enum

    ''' <summary>
    ''' Specifies types of values used to compute buying power.
    ''' </summary>
    Public Enum BuyingPowerValueType

        Undefined

        ''' <summary>
        ''' Represents margin by amount.
        ''' </summary>
        AmountFromMargin

        ''' <summary>
        ''' Represents margin by percent.
        ''' </summary>
        PercentFromMargin

    End Enum

    ''' <summary>
    ''' Specifies the possible cancel statuses for an Order.
    ''' </summary>
    Public Enum CancelStatus

        ''' <summary>
        ''' Cancellation state for the associated order is unknown.
        ''' </summary>
        Unknown = 0

        ''' <summary>
        ''' Cancellation has been attempted but failed.
        ''' </summary>
        Failed

        ''' <summary>
        ''' Cancellation of this order has been attempted and succeeded.
        ''' </summary>
        Succeeded

    End Enum

    ''' <summary>
    ''' Each member's value is its position, starting with Undefined at 0. These codes pass between
    ''' order entry, risk and liquidation, so add new reasons only at the end and never reorder or
    ''' remove a member.
    ''' </summary>
    <Serializable>
    Public Enum CancelType
        ''' <summary>
        ''' Undefined is 0, so a cancel with no recorded reason reads as Undefined.
        ''' </summary>
        Undefined

        ManualTrader

        ManualBackOffice

        Manual

        Liquidation

        IOC

        MarketDirected

        ''' <summary>
        ''' Auto stays in place although obsolete, because values are positional. It holds 7, and
        ''' removing it would move IntraMarketSpread from 8 to 7 and shift every later cancel code.
        ''' Without the error flag the attribute only warns, so existing references still compile.
        ''' </summary>
        <Obsolete("Auto cancel feature has been removed from the system")>
        Auto

        IntraMarketSpread

        GoodTillCancelExpired

        GoodTillDateExpired

        GoodForSessionExpired

        SpreadLeg

        HedgeCorrelated

        MMProtectionPointBreached

        MarketConnectivity

        SimulatedFill

        MarketUnavailable

        MarketNotOpen

        MarketExpiration

        MarketDisconnected

        WaitingRoomSerialization

        FIConnectionFailure

        MarketTradingHours

        MMSolicitation

        MMAdjustment

        SystemFailure

        SpreadRejected

        InternalImpliedRejected

        InvalidSerialization

        SessionExpired

        MMQuoteExpire

        MMPreventLocked

        ''' <summary>
        ''' AutoAlgo holds 33. Deleting it would pull ImpliedPriceSpreadRejected down from 34 to 33,
        ''' and every later cancel code would drop by one as well.
        ''' </summary>
        <Obsolete("Auto cancel feature has been removed from the system")>
        AutoAlgo

        ImpliedPriceSpreadRejected

        ComplexGTD

        BalanceExpired

        CorporateHedgeExceed

        Expired

        LiquidationOnlyMarket

        PriceAlertStopBracketCancel

        SpreadLegRollback

        PriceProtectionLimit

        ImpliedPriceLegRollback

        LiquidationActivityClosed

        CrossTradePriceOutOfRange

        UnapprovedOrder

        LiquidationReversal

        ClearingSessionClosed

        SpreadMarketDisabled

        SimulatedManualCancel

        MarketDataTotalDepthMatonFill

        MarketDataMarketOrderIgnored

        MarketDirectedSpreadParentCancel

        MMQuoteDef

        TAAPILimitLevel1Exceeded

        TAAPILimitLevel2Exceeded

        MarketDataNoMatchingQuote

        MarketDataExactQuantityNotAvailable

        ComplexGTDRejected

        MarketMakerQuoteFailed

        MarketDeleted

        DefaultStatePending

        CancellationRequested

        MMCStatsAssignmentPnLTimeWindowExpired

        TAAPILimitLevel3Exceeded

        NewOrderOffMkt

        SpreadEliminatedSingleLegOrders

        SettlementPriceReopeningFailure

        RMSServerRestart

        CAMEActivity

        SpreaderFilterLegsExceeded

        MassCancelMarket

        NoTradingPermission

        MassCancelAllMarkets

        DefaultStatePendingComb

        CAMEHedgeCorrelated

        CAMEMMPointBreached

        NotPermittedInProductGroup

        ''' <summary>
        ''' This is the last member. Append new cancel reasons below it so that all existing codes
        ''' keep their numbers.
        ''' </summary>
        ExceedsSpreadsAllowed

    End Enum

    ''' <summary>
    ''' Specifies the Analysis Period selected by the user on the Session Report tab on the Firm Summary page.
    ''' </summary>
    Public Enum DetailedPeriod
        ''' <summary>
        ''' Undefined, InDay and EndOfDay take 0, 1 and 2, as in CreditChecksConditionType.
        ''' AlertType pins InDay to 2 and EndOfDay to 1, so convert between these enums by name, not
        ''' by cast.
        ''' </summary>
        Undefined
        InDay
        [EndOfDay]

    End Enum

    ''' <summary>
    ''' Categorizes the four types of Margin change events.
    ''' </summary>
    Public Enum ChangeType

        ''' <summary>
        ''' New is a Visual Basic keyword, so it is bracketed. It takes 0, so an unassigned change
        ''' reads as New.
        ''' </summary>
        [New]

        Increase

        Decrease

        Unchanged

    End Enum

    ''' <summary>
    ''' Describes cipher key type.
    ''' </summary>
    <Flags>
    Public Enum CipherType 'as integer (Bit flag enumeration)

        ''' <summary>
        ''' None = 0 means no bits are set. HasFlag(None) is true for any value, so test for None by
        ''' equality.
        ''' </summary>
        None = &H0
        ''' <summary>
        ''' ApiKey takes bit &amp;H1. Further cipher types need the next free bits (&amp;H2,
        ''' &amp;H4, ...) to stay combinable.
        ''' </summary>
        ApiKey = &H1

    End Enum


    ''' <summary>
    ''' Supported Clearing Firms by Trading Screen.
    ''' </summary>
    Public Enum ClearingFirm

        ''' <summary>
        ''' Represent "not defined" clearing firm
        ''' </summary>
        Undefined = 0

        ''' <summary>
        ''' Represents IB (Interactive Broker , New York, US) clearing firm.
        ''' </summary>
        IB

        ''' <summary>
        ''' Represents IBMLI (Interactive Broker Malaysia, Malaysia) clearing firm.
        ''' </summary>
        IBMLI

    End Enum

    ''' <summary>
    ''' Describes possible values of clearing fill method.
    ''' </summary>
    Public Enum ClearingFillMethod

        Undefined

        ''' <summary>
        ''' Interpolated last fill - If more than one fill is included, assign the most recent fill to the respective column.
        ''' </summary>
        InterpolatedLastFill

        ''' <summary>
        ''' Fill Starting with the most recent fill - repetitively fill all remaining orderable quantity with each execution starting with the most recent fill.
        ''' </summary>
        ReverseLastFill

        ''' <summary>
        ''' First to ACK - Assume that the ACK received first was traded first.  Explanation It is assumed that responses will be sent to the requesters in the order the request’s arrived.  This logic assumes that the system order of reply is a FIFO process.
        ''' </summary>
        FirstToAck

    End Enum


    ''' <summary>
    ''' Describes possible values of clearing session event type.
    ''' </summary>
    Public Enum ClearingSessionEventType

        ''' <summary>
        ''' The trailing numbers are the positional values that ClearingSessionEventTypeMap's groups
        ''' are derived from. Inserting a member here would change them while the map values stay
        ''' pinned.
        ''' </summary>
        Undefined   ' 0

        Open        ' 1

        Close       ' 2

        LastFillActivity '3

        Settle      ' 4

    End Enum

    ''' <summary>
    ''' Describes possible list of maps that can be associated with a series of clearing session event 
    ''' for a given book and might by Created/Modified/Deleted.
    ''' </summary>
    Public Enum ClearingSessionEventTypeMap

        ''' <summary>
        ''' Each clearing session event owns three consecutive values: map = 3 ×
        ''' (ClearingSessionEventType − 1) + 1 for Created, +1 for Modified and +2 for Deleted.
        ''' Settle is 4, so SettleMapDeleted = 3 × 3 + 1 + 2 = 12. The explicit start of each group
        ''' keeps this arithmetic fixed.
        ''' </summary>
        Undefined

        ''' <summary>
        ''' Open is 1 in ClearingSessionEventType, so its group occupies 1, 2 and 3.
        ''' </summary>
        OpenMapCreated = 1
        OpenMapModified
        OpenMapDeleted

        ''' <summary>
        ''' Close is 2, so its group starts at 3 × 1 + 1 = 4.
        ''' </summary>
        CloseMapCreated = 4
        CloseMapModified
        CloseMapDeleted

        ''' <summary>
        ''' LastFillActivity is 3, so its group starts at 3 × 2 + 1 = 7.
        ''' </summary>
        LastFillActivityMapCreated = 7
        LastFillActivityMapModified
        LastFillActivityMapDeleted

        ''' <summary>
        ''' Settle is 4, so its group starts at 3 × 3 + 1 = 10 and ends at SettleMapDeleted = 12.
        ''' </summary>
        SettleMapCreated = 10
        SettleMapModified
        SettleMapDeleted

    End Enum

    ''' <summary>
    ''' Defines the code area (package) of the object which may be returned to the client.
    ''' </summary>
    Public Enum ClientObjectType

        ''' <summary>
        ''' Global is a Visual Basic keyword, so it is bracketed. As the first member it takes 0.
        ''' </summary>
        [Global]

        Account

        User

        MarketDepthBookDepthLevel

        MarketDepthVendorMDSource

    End Enum

    ''' <summary>
    ''' There is no Undefined member, so an unassigned alignment reads as Left (0).
    ''' </summary>
    Public Enum ColumnAlignment

        Left

        Center

        Right

        Absolute

        TopRight

    End Enum

    ''' <summary>
    ''' Action value for a condition dialog.
    ''' </summary>
    <Serializable>
    Public Enum ConditionActionType

        ''' <summary>
        ''' Pauses edit actions for the UI.
        ''' </summary>
        Wait

        ''' <summary>
        ''' Sets priority state of applicable upper bracket order as a primary.
        ''' </summary>
        SetPrimaryState

        ''' <summary>
        ''' Sets priority state of applicable upper bracket order as secondary .
        ''' </summary>
        SetSecondaryState

        ''' <summary>
        ''' Enters an applicable bracket order into market.
        ''' </summary>
        Enter

        ''' <summary>
        ''' Enters an applicable upper bracket order into market.
        ''' </summary>
        EnterUpper

        ''' <summary>
        ''' Enters an applicable lower bracket order into market
        ''' </summary>
        EnterLower


    End Enum

    ''' <summary>
    ''' Defines the various states of a conditional based order
    ''' </summary>
    <Serializable>
    Public Enum ConditionalOrderState

        ''' <summary>
        ''' Undefined 0, ConfigurableBracket 1, ActivatedBracket 2, All 3. All equals
        ''' ConfigurableBracket Or ActivatedBracket numerically, although the enum has no Flags
        ''' attribute.
        ''' </summary>
        Undefined

        ''' <summary>
        ''' Configurable Order Only
        ''' </summary>
        ConfigurableBracket

        ''' <summary>
        ''' Activated Order Only
        ''' </summary>
        ActivatedBracket

        ''' <summary>
        ''' Both Types
        ''' </summary>
        All

    End Enum

    ''' <summary>
    ''' Describes the type of the condition.
    ''' </summary>
    <Serializable>
    Public Enum ConditionType

        ''' <summary>
        ''' Undefined is 0, Any 1, Price 2 and Time 3.
        ''' </summary>
        Undefined

        ''' <summary>
        ''' If this value is specified then condition of either of other type can be created in an order stream. Consider a stream contains one of the type of condition then condition of other type can also be created at a later time.
        ''' </summary>
        Any

        ''' <summary>
        ''' Represents a Price condition.
        ''' </summary>
        Price

        ''' <summary>
        ''' Represents a Time condition.
        ''' </summary>
        Time

    End Enum

    ''' <summary>
    ''' Specifies the activation status of a price based stop condition.
    ''' </summary>
    <Serializable>
    Public Enum PriceConditionStatus

        ''' <summary>
        ''' The values are powers of two (1, 2, 4, 8) and can be combined: Activated Or
        ''' ActiveCloseOnly = 9. The enum has no Flags attribute, so ToString on 9 prints the
        ''' number.
        ''' </summary>
        Undefined = 0

        ''' <summary>
        ''' When a configurable bracket has been activated
        ''' </summary>
        Activated = 1

        ''' <summary>
        ''' When a configurable bracket has triggered a stop condition
        ''' </summary>
        Triggered = 2

        ''' <summary>
        ''' When a configurable bracket is canceled
        ''' </summary>
        Canceled = 4

        ''' <summary>
        ''' An activated configurable bracket uses close-only market type
        ''' </summary>
        ActiveCloseOnly = 8

    End Enum

    ''' <summary>
    ''' Specifies possible time zone type used to evaluate how dates, times are displayed throughout the Trading screen.
    ''' </summary>
    <Serializable>
    Public Enum ConfigTimeZoneType

        ''' <summary>
        ''' Represent "UTC (Greenwich Mean Time)" time zone. User theses settings as it represent the same time to render at every physical region without translation. 
        ''' </summary>
        UTC

        ''' <summary>
        ''' Controls whether dates and times are displayed by the Trading screen in the local time zone of the client workstation. 
        ''' </summary>
        LocalWorkstation

        ''' <summary>
        ''' Controls whether dates and times are displayed by the Trading screen  in the home time zone of the primary logged in user.
        ''' Make sense if a user is part of a Firm, then Home represent Affiliate else the Firm.
        ''' </summary>
        Home

    End Enum

    ''' <summary>
    ''' Describes the possible values for consistency check mode
    ''' </summary>
    Public Enum ConsistencyCheckModeType

        Undefined

        Light

        Complete

    End Enum

    Public Enum ContingentOrderUrgencyType

        Undefined

        Urgent

        Normal

    End Enum

    Public Enum ContingentOrderVolatilityModel

        Undefined

        NormalDistribution

        TDistribution

    End Enum

    ''' <summary>
    ''' Undefined 0, LastPrice 1, LastTickPrice 2, VirtualLastPrice 3, Spot 4. Add new flags after
    ''' Spot.
    ''' </summary>
    Public Enum ContinuationFlagType
        Undefined
        LastPrice
        LastTickPrice
        VirtualLastPrice
        Spot
    End Enum

    ''' <summary>
    ''' Controls how the BuySellMonitor componen will color its results
    ''' </summary>
    Public Enum DirectionalColorMode

        ''' <summary>
        ''' This is the initial undefined state of this enum, where BuySellMonitor will bi in "up or down" mode.
        ''' </summary>
        Undefined

        ''' <summary>
        ''' This is the "up or down" display mode, it is the same as Undefined and is used when BuySellMonitor needs to be switched
        ''' back to the "up or down" coloring mode from the posnet.
        ''' </summary>
        UpDown

        ''' <summary>
        ''' As opposed to changes in value (UpDown), here we use liquidity as a whole, comparing bids/offers with the current, i.e. newly set,
        ''' values. Every bid has a new value to compare to EBBestBidRate, and every offer has its own new value to compare to EBBestOfferRate.
        ''' </summary>
        AbsoluteValue

        ''' <summary>
        ''' Opposite of AbsoluteValue, where we compare the item with all the quotes on the other side (instead of comparing it with the new value).
        ''' When comparing a bid we compare it with EBBestBidRate and EBBestOfferRate. An item will be colored if its rate is greater/less used to 
        ''' EBBestBidRate and less/greater then EBBestOfferRate - depending on the side change.
        ''' </summary>
        RelativeValue

    End Enum

    ''' <summary>
    ''' View mode type.
    ''' </summary>
    Public Enum ContractExposuresViewOptions

        ''' <summary>
        ''' Represent "not defined" view mode.
        ''' </summary>
        Undefined

        AccountTree

        AccountList

        SelectedAccount

    End Enum

    ''' <summary>
    ''' If tenor type is dealable or nondealable.
    ''' </summary>
    Public Enum ContractTenorDealableType

        Undefined
        Dealable
        NonDealable

    End Enum

    ''' <summary>
    ''' Different types of credit calculation used by system.
    ''' </summary>
    Public Enum CreditCheckType

        ''' <summary>
        ''' Undefined is 0, Account 1, ClearingFirm 2 and ExecutingBroker 3.
        ''' </summary>
        Undefined

        ''' <summary>
        ''' used by Account object
        ''' </summary>
        Account

        ''' <summary>
        ''' used by GK
        ''' </summary>
        ClearingFirm

        ''' <summary>
        ''' used by GK and Account
        ''' </summary>
        ExecutingBroker

    End Enum

    ''' <summary>
    ''' Credit check operant that used for account buying power calculation.
    ''' </summary>
    Public Enum CreditChecksCheckingType

        ''' <summary>
        ''' There is no Undefined member, so an unassigned operator reads as Lower (0); LowerEqual
        ''' is 1.
        ''' </summary>
        Lower

        LowerEqual

    End Enum

    ''' <summary>
    ''' Credit check condition that used for account buying power calculation.
    ''' </summary>
    Public Enum CreditChecksConditionType

        ''' <summary>
        ''' The member order matches DetailedPeriod, so the values 0, 1 and 2 line up between the
        ''' two enums. The values are reversed against AlertType's InDay and EndOfDay.
        ''' </summary>
        Undefined

        InDay

        [EndOfDay]

    End Enum

    ''' <summary>
    ''' Credit check type option.
    ''' </summary>
    Public Enum CreditChecksType

        ''' <summary>
        ''' Undefined is 0, and the check types follow from OrderCount at 1 to Fill at 5.
        ''' </summary>
        Undefined

        OrderCount

        BuyingPower

        Cancel

        Reject

        Fill

    End Enum

    ''' <summary>
    ''' Currency Symbol to be used in the Trading GUI.
    ''' </summary>
    Public Enum CurrencySymbol

        ''' <summary>
        ''' US_Dollar is pinned to 0, so an unassigned currency symbol shows as US_Dollar. The other
        ''' symbols follow at 1 to 4.
        ''' </summary>
        US_Dollar = 0

        Euro

        Brazilian_Real

        Russian_Ruble

        Chinese_Yuan_Renminbi


    End Enum

    ''' <summary>
    ''' Specifies customer types
    ''' </summary>
    Public Enum CustomerType

        Undefined

        ''' <summary>
        ''' Represent US
        ''' </summary>
        Domestic

        ''' <summary>
        ''' Represent RU
        ''' </summary>
        Foreign

        ''' <summary>
        ''' Represent BR
        ''' </summary>
        LDC

        ''' <summary>
        ''' Represent CN
        ''' </summary>
        OTC

        ''' <summary>
        ''' Represent Exchange
        ''' </summary>
        Exchange

        ' RIC (A Registered Investment Company)
        ''' <summary>
        ''' Represent Account
        ''' </summary>
        Account

        ''' <summary>
        ''' Represent EU
        ''' </summary>
        Other

    End Enum

    ''' <summary>
    ''' Provides the data feed type
    ''' </summary>
    Public Enum DataFeedType

        Undefined

        ''' <summary>
        ''' Represent window application
        ''' </summary>
        Window

        ''' <summary>
        ''' Represent tool bar application.
        ''' </summary>
        ToolBar

        ''' <summary>
        ''' Represent z-tex application.
        ''' </summary>
        ZTex

        ''' <summary>
        ''' Represent alert action message sent to user.
        ''' </summary>
        Alert

    End Enum

    ''' <summary>
    ''' Specifies the Database Instance(s) that can be in high availability. 
    ''' </summary>
    Public Enum DBInstanceType

        ''' <summary>
        ''' Represents the unknown database instance, where instance can not be determined, or is not provided.
        ''' </summary>
        Unknown = 0

        ''' <summary>
        ''' Represents the workload database instance.
        ''' </summary>
        Workload = 1

        ''' <summary>
        ''' Represents the reporting database instance.
        ''' </summary>
        Reporting = 2

        ''' <summary>
        ''' Represents the all database instances available.
        ''' </summary>
        All = 3
    End Enum

    ''' <summary>
    ''' Categorizes the various position types for an Vendor
    ''' </summary>
    Public Enum DEPPositionCategory

        FloatPP

        InventoryPP

    End Enum


    ''' <summary>
    ''' Categorizes the various position effects for a Vendor
    ''' </summary>
    Public Enum DEPPositionEffect

        Undefined

        Adjustment

        ''' <summary>
        ''' Option is bracketed for the same keyword reason. Here it takes 2, after Undefined and
        ''' Adjustment.
        ''' </summary>
        [Option]

        INTDividend

        Dividend

        Dividend_TaxWithheld

        Coupon_TaxWithHeld

        Coupon

    End Enum


    ''' <summary>
    ''' Categorizes the various position types for a Vendor
    ''' </summary>
    Public Enum DEPPositionType

        StockPositions

        AddCash

        CurrencyPairs

        SecuritiesBorrowedPledged

        CollateralMargin

        StockLoan

        DebitBalanceInterest

        OptionsLong

        OptionsShort

    End Enum

    ''' <summary>
    ''' The direction of a Deposit or Withdrawal
    ''' </summary>
    Public Enum DepositWithdrawalDirection

        Undefined

        ''' <summary>
        ''' A Deposit, Credit to Cash
        ''' </summary>
        Deposit

        ''' <summary>
        ''' A Withdrawal, Debit to Cash
        ''' </summary>
        Withdrawal

    End Enum

    ''' <summary>
    ''' The Status of a cash request
    ''' </summary>
    Public Enum DepositWithdrawalStatus

        ''' <summary>
        ''' Undefined takes 0. Open, Accepted, Rejected and Deleted are pinned to 1 through 4.
        ''' </summary>
        Undefined

        ''' <summary>
        ''' The cash request is open, it has not yet been either accepted or rejected
        ''' </summary>
        Open = 1

        ''' <summary>
        ''' The cash request was accepted by back office
        ''' </summary>
        Accepted = 2

        ''' <summary>
        ''' The cash request was rejected by back office
        ''' </summary>
        Rejected = 3

        ''' <summary>
        ''' 'Deleted' represents&  
        ''' IncomingCash        - Invitation is auto-rejected on expiration date.
        ''' OutgoingCash        - Invitation revoked on expiration date.
        ''' IncomingInvitation  - Invitation is revoked/deleted by user.
        ''' OutGoingInvitation  - Invitation is revoked/deleted by user.
        ''' </summary>
        Deleted = 4

    End Enum

    ''' <summary>
    ''' Values are positional and do not equal the aggregation size: Undefined 0, None 1, Agg2 2,
    ''' Agg5 3, Agg10 4, Agg20 5, Agg40 6, Agg100 7. Only Agg2 matches its number, so never read the
    ''' size from the value.
    ''' </summary>
    Public Enum DepthOfBookAggregationType

        Undefined

        None

        Agg2

        Agg5

        Agg10

        Agg20

        Agg40

        Agg100

    End Enum

    ''' <summary>
    ''' Categorizes the different Depth Of Book types
    ''' </summary>
    Public Enum DepthOfBookType

        Undefined

        Compact

        Standard

        Complete

        Script

    End Enum

    ''' <summary>
    ''' Specifies the source of device
    ''' </summary>
    <Serializable>
    Public Enum DeviceSource

        Undefined

        PriceChart

        Runbook

        Broadcast

        Bookmark

        Desktop

        ActivityLog

    End Enum

    ''' <summary>
    ''' Specifies different dialog types
    ''' </summary>
    Public Enum DialogType
        Undefined

        All

        ConfigurationBased

        NonConfigurationBased

        HasAttachedControl

        HasNoAttachedConrol
    End Enum

    ''' <summary>
    ''' Specifies SEE or HIDE state
    ''' </summary>
    <Serializable>
    Public Enum DisplayState
        ''' <summary>
        ''' Undefined is 0, so a state that was never set is neither Shown nor Hidden.
        ''' </summary>
        Undefined
        Shown
        Hidden
    End Enum

    ''' <summary>
    ''' Represents Order Id Type
    ''' </summary>
    Public Enum DisplayType
        [Undefined]
        [OrderId]
        [T4OrderId]
        [ExchangeOrderId]
        [ApiOrderId]
        [ExchangeRequestId]
        [ExchangeOrderType]
    End Enum

    ''' <summary>
    ''' Type of the dividend payment or received for the stock.
    ''' </summary>
    Public Enum DividendType

        Undefined

        ''' <summary>
        ''' Cash Dividend
        ''' </summary>
        NonReinvestment

        ''' <summary>
        ''' Stock Divident
        ''' </summary>
        Reinvestment

    End Enum

    ''' <summary>
    ''' Specifies document status
    ''' </summary>
    Public Enum DocumentStatus

        ''' <summary>
        ''' To represent 'Not Submitted' certification status
        ''' </summary>
        Undefined = 0

        ''' <summary>
        ''' To represent 'Not Verified' certification status
        ''' </summary>
        NotVerified = 1

        ''' <summary>
        ''' To represent 'Verified' certification status
        ''' </summary>
        Verified = 2

    End Enum

    ''' <summary>
    ''' Two choices for downsizing order when using Mimic mode
    ''' </summary>
    Public Enum DownsizeMode

        ''' <summary>
        ''' There is no Undefined member, so an unassigned mode reads as Always (0).
        ''' </summary>
        Always

        PricePoint

    End Enum

    ''' <summary>
    '''       User selectable options to handle Tag-9143 Contract Group.
    ''' </summary>
    Public Enum EBContractGroupAction

        ''' <summary>
        '''         Contract Group option is not set.
        ''' </summary>
        Undefined = 0


        ''' <summary>
        '''         Contract Group strategy option 'High misprice'.
        ''' </summary>
        ContractGroupAction_HighMisprice = 1


        ''' <summary>
        '''         Contract Group strategy option 'Manual trading'.
        ''' </summary>
        ContractGroupAction_HideManualTrade = 2

    End Enum


    ''' <summary>
    '''         Electronic User License status for the application.
    ''' </summary>
    Public Enum EBUserLicenseStatus
        ''' <summary>
        '''         License status is not set.
        ''' </summary>
        Undefined = 0

        ''' <summary>
        '''         License status is active.
        ''' </summary>
        Active = 1

        ''' <summary>
        '''         License status is suspended and applicable route might not be connected.
        ''' </summary>
        Suspended = 2
    End Enum


    ''' <summary>
    ''' Specifies electronic book status change option
    ''' </summary>
    Public Enum ElectronicBookDisabledReasonType

        ''' <summary>
        ''' There is no Undefined member, so an unassigned reason reads as OptOut (0).
        ''' </summary>
        OptOut

        Liquidation

        Suspended

        OutOfHours

    End Enum

    ''' <summary>
    ''' The implied execution state of the market at current date and time
    ''' </summary>
    Public Enum ExecutionState

        ''' <summary>
        ''' We don't know if the market is open or closed
        ''' </summary>
        Unknown = 0

        ''' <summary>
        ''' Now is inside the active times for the market
        ''' </summary>
        Open = 1

        ''' <summary>
        ''' Now is outside the active times for the mark, or another calendar causes the market to be closed
        ''' </summary>
        Closed = 2

    End Enum

    ''' <summary>
    ''' Specifies possible execution venue value.
    ''' </summary>
    <Obsolete("This enum doesn't represent a valid execution venue. Use the two properties on Market object that define the route of an exchange route. ExternalMarketID and GUIDisplayName")>
    Public Enum ExecutionVenue

        ''' <summary>
        ''' The whole enum is obsolete. Members keep their positional values (Undefined 0 to
        ''' LIFFE_JP 16) only so existing references still compile and read the same.
        ''' </summary>
        Undefined

        CME_GlobexDir

        CME_GlobexDirEU

        CME_Examplar

        ICE_Canada

        ICE_USA

        IPE_Guardian

        IPE_Direct

        CME

        EBS

        IDEX

        IDEX_UAT

        [FM]

        TimeBasedXChange

        LIFFE_EUR

        LIFFE_HK

        LIFFE_JP

    End Enum

    ''' <summary>
    ''' The external symbol types - note that in the T4 system Contracts do not have "symbols", one reason for this is that generally
    ''' one exchange contract can correspond or be ssociated with different external symbols depending on the information source
    ''' </summary>
    Public Enum ExternalSymbolType

        [ExternalSymbol]

        [WELVANIXSymbol]

        [ContractIdentifier]

        [InstrumentIdentifier]

    End Enum

    ''' <summary>
    ''' Indicates whether a rate or price is inverted relative to standard convention.
    ''' </summary>
    Public Enum FIAdjustmentType

        Undefined

        ''' <summary>
        ''' The rate is in standard convention
        ''' </summary>
        NotAdjusted

        ''' <summary>
        ''' The rate is inverted from standard convention
        ''' </summary>
        Inverted

    End Enum

    ''' <summary>
    ''' Device types
    ''' </summary>
    Public Enum FieldCompare

        ''' <summary>
        '''  no filed permit to create this compare rule.
        ''' </summary>
        None

        ''' <summary>
        '''  Order field to compare
        ''' </summary>
        OCField

        ''' <summary>
        '''  Packgae field to compare
        ''' </summary>
        PackageField

    End Enum

    Public Enum FieldType

        Undefined

        FirmSpecific

        System

    End Enum


    ''' <summary>
    ''' There is no Undefined member, so an unassigned location reads as Local (0).
    ''' </summary>
    Public Enum FileLocation

        Local

        Temp

        Remote

    End Enum

    ''' <summary>
    ''' There is no Undefined member, so an unassigned match reads as NoMatch (0).
    ''' </summary>
    Public Enum FillMatchType

        ''' <summary>
        ''' Fill did not match to any order
        ''' </summary>
        NoMatch

        ''' <summary>
        ''' Fill match to an outstanding order
        ''' </summary>
        Outstanding

        ''' <summary>
        ''' Fill match to an order in the carried inventory
        ''' </summary>
        CarriedInventory

        ''' <summary>
        ''' Fill matched to an order sent on to a child firm in the hierarchy but the child firm did not carry the order 
        ''' </summary>
        ChildSpawnAndAbandon

        ''' <summary>
        ''' Fill matched to a trade in RTD
        ''' </summary>
        Trade

        ''' <summary>
        ''' The order that this fill was matched to can not be associated with a book
        ''' </summary>
        NoBook

    End Enum

    ''' <summary>
    ''' Describes ways to participate in additional orders
    ''' </summary>
    <Serializable>
    Public Enum FlightPlanningType

        ''' <summary>
        ''' Undefined 0, All 1, ParticipateLarge 2, ParticipateSmall 3, ParticipateLargeSmall 4.
        ''' ParticipateLargeSmall is a value of its own, not ParticipateLarge Or ParticipateSmall
        ''' (which is 3).
        ''' </summary>
        Undefined

        ''' <summary>
        ''' Participate in all orders
        ''' </summary>
        All

        ''' <summary>
        ''' Participate only in large order and ignore the rest
        ''' </summary>
        ParticipateLarge

        ''' <summary>
        ''' Participate only in small order and ignore the rest
        ''' </summary>
        ParticipateSmall

        ''' <summary>
        ''' Participate only in large and small order oder and ignore the rest
        ''' </summary>
        ParticipateLargeSmall

    End Enum


    ''' <summary>
    ''' Describes the Future and Option types
    ''' </summary>
    Public Enum FutureOptionType

        ''' <summary>
        ''' Description supplies the display text apart from the member name. Renaming a member
        ''' leaves its text unchanged, and changing the text leaves the stored value unchanged.
        ''' </summary>
        <Description("")>
        Undefined = 0

        <Description("Future")>
        Future

        ''' <summary>
        ''' Option is a Visual Basic keyword, so it is bracketed. Its value is 2, after Future at 1.
        ''' </summary>
        <Description("Option")>
        [Option]

    End Enum

    ''' <summary>
    ''' In order to calculate the price of settlement price, the Exchanges use price data from 5 to 15 futures contracts of this 
    ''' futures product. The different methods to reconstruct prices and get the settlement prices are called 
    ''' "Futures Price Routing"
    ''' </summary>
    Public Enum FuturesPriceCalculationScopeType

        ''' <summary>
        ''' Represent "Not defined" price Routing.
        ''' </summary>
        <Description("")>
        Undefined = 0

        ''' <summary>
        '''The condition of Tick Size of 1 has priority over nearest Matched and Implied price.
        '''Price aggregation is only local to the buy/sell monitor. BBO is defined by Tick Size of 1 only
        '''</summary>
        <Description("Independent Live")>
        LocalLive = 2

        ''' <summary>
        '''The condition of Tick Size of 1 is not considered over here, only the price that is closest
        '''will be considered as a continuation flag. If Buy and Sell of prices are equidistant
        '''then the last traded price has the preference or the spot has the preference among them.
        '''</summary>
        <Description("Global")>
        GlobalMarketPrice = 3

    End Enum

    ''' <summary>
    ''' In order to calculate the settlement price, the Exchanges use different formulas (method) from 5 to 15 different futures contracts
    ''' This Enum describes the method
    ''' </summary>
    Public Enum FuturesPriceCalculationType

        ''' <summary>
        ''' Undefined is 0, and BidOfferMidPoint is pinned to 2. The members after it count on, so
        ''' BidPoint is 3, OfferPoint 4, Settlement 5, Last 6 and LastWithinMarket 7, and no member
        ''' has the value 1.
        ''' </summary>
        <Description("")>
        Undefined = 0

        ''' <summary>
        ''' Midpoint of the current Bid and Ask futures price at a specific time (if no current bid and ask, we take current last price)
        ''' </summary>
        <Description("Midpoint")>
        BidOfferMidPoint = 2

        ''' <summary>
        ''' Current Bid futures price
        ''' </summary>
        <Description("Bid")>
        BidPoint

        ''' <summary>
        ''' Current Ask futures price
        ''' </summary>
        <Description("Offer")>
        OfferPoint

        ''' <summary>
        ''' Current Settlement futures price
        ''' </summary>
        <Description("Settlement")>
        Settlement

        ''' <summary>
        ''' Current Last futures price (traded price)
        ''' </summary>
        <Description("Last")>
        Last

        ''' <summary>
        ''' Current Last futures price (traded price) within the price band
        ''' </summary>
        <Description("Last Within Market")>
        LastWithinMarket

    End Enum

    ''' <summary>
    ''' Indicates whether to use the regular hedge correlation or the Iterative Delta
    ''' </summary>
    Public Enum HedgeDeltaType

        ''' <summary>
        ''' Undefined is pinned to 0. Delta is 1 and IterDelta is 2, shown as "Iterative Delta".
        ''' </summary>
        <Description("")>
        Undefined = 0

        <Description("Delta")>
        Delta

        <Description("Iterative Delta")>
        IterDelta

    End Enum

    ''' <summary>
    ''' This is a internal flag for the market depth. Specifies whether the price data comes from external vendor or form internal market.
    ''' </summary>
    Public Enum ICEMarketDataType

        ''' <summary>
        ''' Price data comes from external source.
        ''' </summary>
        External

        ''' <summary>
        ''' Price data comes from internal market.
        ''' </summary>
        Internal

    End Enum

    ''' <summary>
    ''' Describes the complete list of known (2-CHAR) Country Codes
    ''' </summary>
    Public Enum ISOCountryCode

        ''' <summary>
        ''' US is listed first, so it takes 0, the value of an unassigned country. Every other code
        ''' takes its position in the list, from AF at 1 to ZW last, so add new codes only at the
        ''' end to keep the existing values.
        ''' </summary>
        <Description("USA")>
        US

        <Description("Afghanistan")>
        AF

        <Description("Aland Islands")>
        AX

        <Description("Albania")>
        AL

        <Description("Algeria")>
        DZ

        ''' <summary>
        ''' AS is a Visual Basic keyword, so its declaration needs brackets. After a dot it can be
        ''' written without them, as ISOCountryCode.AS.
        ''' </summary>
        <Description("American Samoa")>
        [AS]

        <Description("Andorra")>
        AD

        <Description("Angola")>
        AO

        <Description("Anguilla Isles")>
        AI

        <Description("Antarctica")>
        AQ

        <Description("Antigua &amp; Barduda")>
        AG

        <Description("Argentina")>
        AR

        <Description("Armenia")>
        AM

        <Description("Aruba")>
        AW

        <Description("Australia")>
        AU

        <Description("Austria")>
        AT

        <Description("Auzerbaijan")>
        AZ

        <Description("Bahamas")>
        BS

        <Description("Bahrain")>
        BH

        <Description("Bangladesh")>
        BD

        <Description("Barbados")>
        BB

        <Description("Belarus")>
        BY

        <Description("Belgium")>
        BE

        <Description("Belize")>
        BZ

        <Description("Benin")>
        BJ

        <Description("Bermuda")>
        BM

        <Description("Bhutan")>
        BT

        <Description("Bolivia")>
        BO

        <Description("Bosnia and Herzegovina")>
        BA

        <Description("Botswana")>
        BW

        <Description("Bouvet Island")>
        BV

        <Description("Brazil")>
        BR

        <Description("British Indian Ocean Territory")>
        IO

        <Description("British Virgin Islands")>
        VG

        <Description("Brunei")>
        BN

        <Description("Bulgaria")>
        BG

        <Description("Burkina Faso")>
        BF

        <Description("Burundi")>
        BI

        <Description("Cambodia")>
        KH

        <Description("Cameroon")>
        CM

        <Description("Canada")>
        CA

        <Description("Cape Verde")>
        CV

        <Description("Cayman Islands")>
        KY

        <Description("Central African Republic")>
        CF

        <Description("Chad")>
        TD

        <Description("Channel Islands")>
        CS

        <Description("Chile")>
        CL

        <Description("China")>
        CN

        <Description("Christmas Island")>
        CX

        <Description("Cocos Islands")>
        CC

        <Description("Columbia")>
        CO

        <Description("Comoros")>
        KM

        <Description("Congo")>
        CG

        <Description("Cook Island")>
        CK

        <Description("Costa Rica")>
        CR

        <Description("Cote D'Ivoire")>
        CI

        <Description("Croatia")>
        HR

        <Description("Cuba")>
        CU

        <Description("Cyprus")>
        CY

        <Description("Czech Republic")>
        CZ

        <Description("Denmark")>
        DK

        <Description("Djibouti")>
        DJ

        <Description("Dominica Islands")>
        DM

        ''' <summary>
        ''' DO is a Visual Basic keyword, so its declaration is bracketed.
        ''' </summary>
        <Description("Dominican Republic")>
        [DO]

        <Description("Ecuador")>
        EC

        <Description("Egypt")>
        EG

        <Description("El Salvador")>
        SV

        <Description("Equatorial Guinea")>
        GQ

        <Description("Eritrea")>
        ER

        <Description("Estonia")>
        EE

        <Description("Ethiopia")>
        ET

        <Description("Falkland Islands")>
        FK

        <Description("Faroe Islands")>
        FO

        <Description("Federated States of Micronesia")>
        FM

        <Description("Fiji")>
        FJ

        <Description("Finland")>
        FI

        <Description("France")>
        FR

        <Description("French Guiana")>
        GF

        <Description("French Polynesia")>
        PF

        <Description("French Southern Territories")>
        TF

        <Description("Gabon")>
        GA

        <Description("Gambia")>
        GM

        <Description("Georgia")>
        GE

        <Description("Germany")>
        DE

        <Description("Ghana")>
        GH

        <Description("Gibraltar")>
        GI

        <Description("Greece")>
        GR

        <Description("Greenland")>
        GL

        <Description("Grenada")>
        GD

        <Description("Guadeloupe Islands")>
        GP

        <Description("Guam")>
        GU

        <Description("Guatemala")>
        GT

        <Description("Guernsey ")>
        GG

        <Description("Guinea")>
        GN

        <Description("Guinea-Bissau")>
        GW

        <Description("Guyana")>
        GY

        <Description("Haiti")>
        HT

        <Description("Holy See (Vacation City State)")>
        VA

        <Description("Hondouras")>
        HN

        <Description("Hong Kong")>
        HK

        <Description("Hungary")>
        HU

        ''' <summary>
        ''' IS is a Visual Basic keyword, so its declaration is bracketed.
        ''' </summary>
        <Description("Iceland")>
        [IS]

        ''' <summary>
        ''' IN is a Visual Basic keyword, so its declaration is bracketed.
        ''' </summary>
        <Description("India")>
        [IN]

        <Description("Indonesia")>
        ID

        <Description("Iran")>
        IR

        <Description("Iraq")>
        IQ

        <Description("Ireland")>
        IE

        <Description("Isle of Man")>
        IM

        <Description("Israel")>
        IL

        <Description("Italy")>
        IT

        <Description("Jamaica")>
        JM

        <Description("Japan")>
        JP

        <Description("Jersey")>
        JE

        <Description("Jordan")>
        JO

        <Description("Kazakhstan")>
        KZ

        <Description("Keard Island")>
        HM

        <Description("Kenya")>
        KE

        <Description("Kiribati")>
        KI

        <Description("Kuwait")>
        KW

        <Description("Kyrgyzstan")>
        KG

        <Description("Lao")>
        LA

        <Description("Latvia")>
        LV

        <Description("Lebanon")>
        LB

        <Description("Lesotho")>
        LS

        <Description("Liberia")>
        LR

        <Description("Libya")>
        LY

        <Description("Liechtenstein")>
        LI

        <Description("Lithuania")>
        LT

        <Description("Luxembourg")>
        LU

        <Description("Macau")>
        MO

        <Description("Macedonia")>
        MK

        <Description("Madagascar")>
        MG

        <Description("Malawi")>
        MW

        <Description("Malaysia")>
        MY

        <Description("Maldives")>
        MV

        <Description("Mali")>
        ML

        <Description("Malta")>
        MT

        <Description("Marshall Islands")>
        MH

        <Description("Martinique Island")>
        MQ

        <Description("Mauritania")>
        MR

        <Description("Mauritius")>
        MU

        <Description("Mayotte")>
        YT

        <Description("Mexico")>
        MX

        <Description("Monaco")>
        MC

        <Description("Mongolia")>
        MN

        ''' <summary>
        ''' ME collides with the Me keyword, so its declaration is bracketed.
        ''' </summary>
        <Description("Montenegro")>
        [ME]

        <Description("Montserrat")>
        MS

        <Description("Morocco")>
        MA

        <Description("Mozambique")>
        MZ

        <Description("Myanmar")>
        MM

        <Description("Namibia")>
        NA

        <Description("Nauru")>
        NR

        <Description("Nepal")>
        NP

        <Description("Netherlands")>
        NL

        <Description("Netherlands Antilles")>
        AN

        <Description("New Calendonia")>
        NC

        <Description("New Zealand")>
        NZ

        <Description("Nicaragua")>
        NI

        <Description("Niger")>
        NE

        <Description("Nigeria")>
        NG

        <Description("Niue")>
        NU

        <Description("Norfolk Island")>
        NF

        <Description("North Korea")>
        KP

        <Description("Norway")>
        NO

        <Description("Nothern Mariana Islands")>
        MP

        <Description("Occupied Palestinian Territory")>
        PS

        <Description("Oman")>
        OM

        <Description("Pakistan")>
        PK

        <Description("Palau")>
        PW

        <Description("Panama")>
        PA

        <Description("Papua New Guinea")>
        PG

        <Description("Paraguay")>
        PY

        <Description("Peru")>
        PE

        <Description("Philipines")>
        PH

        <Description("Pitcairn")>
        PN

        <Description("Poland")>
        PL

        <Description("Portugal")>
        PT

        <Description("Puerto Rico")>
        PR

        <Description("Qatar")>
        QA

        <Description("Republic of Moldova")>
        MD

        <Description("Republic of the Congo")>
        CD

        <Description("Reunion")>
        RE

        <Description("Romania")>
        RO

        <Description("Russia")>
        RU

        <Description("Rwanda")>
        RW

        <Description("Saint Barthelemy")>
        BL

        <Description("Saint Helena")>
        SH

        <Description("Saint Kitts and Nevis")>
        KN

        <Description("Saint Martin")>
        MF

        <Description("Saint Pierre and Miquelon")>
        PM

        <Description("Samoa")>
        WS

        <Description("San Marino")>
        SM

        <Description("Sao Tome and Principe")>
        ST

        <Description("Saudi Arabia")>
        SA

        <Description("Senegal")>
        SN

        <Description("Serbia")>
        RS

        <Description("Seychelles")>
        SC

        <Description("Sierra Leone")>
        SL

        <Description("Singapore")>
        SG

        <Description("Slovakia")>
        SK

        <Description("Slovenia")>
        SI

        <Description("Solomon Islands")>
        SB

        <Description("Somalia")>
        SO

        <Description("South Africa")>
        ZA

        <Description("South Georgia")>
        GS

        <Description("South Korea")>
        KR

        <Description("Spain")>
        ES

        <Description("Sri Lanka")>
        LK

        <Description("St. Lucia Island")>
        LC

        <Description("St. Vincent Island")>
        VC

        <Description("Sudan")>
        SD

        <Description("Suriname")>
        SR

        <Description("Svalbard and Jan Mayen")>
        SJ

        <Description("Swaziland")>
        SZ

        <Description("Sweden")>
        SE

        <Description("Switzerland")>
        CH

        <Description("Syria")>
        SY

        <Description("Taiwan")>
        TW

        <Description("Tajikistan")>
        TJ

        <Description("Tanzania")>
        TZ

        <Description("Thailand")>
        TH

        <Description("Timor-Leste")>
        TL

        <Description("Tirkmenistan")>
        TM

        <Description("Togo")>
        TG

        <Description("Tokelau")>
        TK

        ''' <summary>
        ''' TO is a Visual Basic keyword, so its declaration is bracketed.
        ''' </summary>
        <Description("Tonga")>
        [TO]


        <Description("Trinidad and Tobago")>
        TT

        <Description("Tunisia")>
        TN

        <Description("Turkey")>
        TR

        <Description("Turks &amp; Caicos Isld")>
        TC

        <Description("Tuvalu")>
        TV

        <Description("Uganda")>
        UG

        <Description("Ukraine")>
        UA

        <Description("United Arab Emirates")>
        AE

        <Description("United Kingdom")>
        GB

        <Description("Uruguay")>
        UY

        <Description("US Minor Outlying Islands")>
        UM

        <Description("US Virgin Islands")>
        VI

        <Description("Uzbekistan")>
        UZ

        <Description("Vanuatu")>
        VU

        <Description("Venezuela")>
        VE

        <Description("Vietnam")>
        VN

        <Description("Wallis and Futuna")>
        WF

        <Description("Western Sahara")>
        EH

        <Description("Yemen")>
        YE

        <Description("Zambia")>
        ZM

        <Description("Zimbabwe")>
        ZW

    End Enum

    ''' <summary>
    ''' Icon resources used by the application windows.
    ''' </summary>
    Public Enum IcoResource

        ''' <summary>
        ''' Values are explicit, with gaps at 1, 12, 20 and 25. Members can therefore be moved
        ''' without changing their numbers. A new member must take a number that is not already
        ''' assigned.
        ''' </summary>
        None = 0

        Chart_32 = 2

        Contract_32 = 3

        AccountContract_32 = 4

        MarketHistory_32 = 5

        Account_32 = 6

        OrderBook_32 = 7

        QuoteBoard_32 = 8

        News_32 = 9

        AccountGroup_32 = 10

        AccountActivity_32 = 11

        Help_32 = 13

        AccountReports_32 = 14

        WindowManagement_32 = 15

        MarketProfile_32 = 16

        FirmBoard_32 = 17

        OptionBoard_32 = 18

        Depth_32 = 19

        Spreader_32 = 21

        OptionHistory_32 = 22

        SpreadMatrix_32 = 23

        VolatilityBuilder_32 = 24

        OptionANTS_32 = 26

        FastBoard_32 = 27

        FillBook_32 = 28

        OptionStrategies_32 = 29

        OptionStrategyBoard_32 = 30

        PortfolioAnalysis_32 = 31

        StrategySolver_32 = 32

        ForwardCurves_32 = 33

        AlertManagement_32 = 34

        ''' <summary>
        ''' WELVANIX and WELVANIX_Simulator sit at 100 and 101, well apart from the window icons that run up
        ''' to 34.
        ''' </summary>
        WELVANIX = 100

        WELVANIX_Simulator = 101

    End Enum

    ''' <summary>
    ''' Result of an identity verification.
    ''' </summary>
    Public Enum IdentityResult

        ''' <summary>
        ''' The values are explicit. Unknown = 0 is what an unassigned result holds, so check for it
        ''' before reading Verified or Failed.
        ''' </summary>
        Unknown = 0

        Verified = 1

        Failed = 2

        Retry = 3

    End Enum

    ''' <summary>
    ''' Progress of an identity verification.
    ''' </summary>
    Public Enum IdentityStatus

        ''' <summary>
        ''' NotStarted = 0 is what an unassigned status holds. The values rise with progress up to
        ''' Complete at 3.
        ''' </summary>
        NotStarted = 0

        Incomplete = 1

        Pending = 2

        Complete = 3

    End Enum

    ''' <summary>
    ''' Undefined = 0 is kept separate from None = 1, so "no background" is an explicit choice
    ''' rather than a default.
    ''' </summary>
    Public Enum ImageBackgroundStyle

        Undefined = 0

        None = 1

        Image = 2

        Inset = 3

    End Enum

    ''' <summary>
    ''' ShrinkOnly = 0 is what an unassigned scale mode holds.
    ''' </summary>
    Public Enum ImageScaleMode

        ShrinkOnly = 0

        Scale = 1

        NoScale = 2

    End Enum

    ''' <summary>
    ''' All = 0 is also the value of an unassigned ImpliedPriceType, so a field that was never set
    ''' includes every implied price.
    ''' </summary>
    Public Enum ImpliedPriceType

        <Description("All")>
        All = 0

        <Description("Exchange Matched")>
        ExchangeMatched = 1

        <Description("None")>
        None = 2

        NotImplied = ExchangeMatched
        MidMarket = 3
        Implied = 4
        ImpliedTrade = 5
    End Enum

    ''' <summary>
    ''' ExchangeDefined = 0 is the value an unassigned pricing type holds. The values run explicitly
    ''' to ImplyAllOver3MonthsOut at 4.
    ''' </summary>
    Public Enum ImpliedPricingType

        ExchangeDefined = 0

        ExchangeDefinedAndImplyOthers = 1

        ImplyAll = 2

        SpreadsAndImplyOthers = 3

        ImplyAllOver3MonthsOut = 4

    End Enum

    ''' <summary>
    ''' Specifies which trades make up the inventory.
    ''' </summary>
    Public Enum InventoryType

        ''' <summary>
        ''' Undefined, CurrentDay and PreviousDay are pinned to 0, 1 and 2. All sits apart at -1.
        ''' </summary>
        <Description("")>
        Undefined = 0

        <Description("Current Day Trades")>
        CurrentDay = 1

        <Description("Previous Day Trades")>
        PreviousDay = 2

        ''' <summary>
        ''' All is -1, which sets every bit, and is not CurrentDay Or PreviousDay (1 Or 2 = 3). The
        ''' enum has no Flags attribute, so test for All by equality rather than by combining the
        ''' other members.
        ''' </summary>
        <Description("All Trades")>
        All = -1

    End Enum

    ''' <summary>
    ''' MultiStdDevDTE is shown as "Standard Deviation" through its Description. The values run from
    ''' 0 to 3 by position.
    ''' </summary>
    Public Enum KnotCreateMethodType

        <Description("Undefined")> Undefined = 0

        <Description("Volatility Per Strike")> VolPerStrike

        <Description("Multiple Slopes")> MultiSlope

        <Description("Standard Deviation")> MultiStdDevDTE

    End Enum

    ''' <summary>
    ''' Values run from Undefined at 0 to Curves at 5. Curves is shown as "Smooth Curves".
    ''' </summary>
    Public Enum KnotInterpolationMethodType

        <Description("Undefined")> Undefined = 0

        <Description("Linear")> Linear

        <Description("Monotone")> Monotone

        <Description("Catmull-Rom")> CatmullRom

        <Description("Cubic Spline")> CubicSpline

        <Description("Smooth Curves")> Curves

    End Enum

    ''' <summary>
    '''   Describes relation between contract and order.
    ''' </summary>
    Public Enum LiquidateCancelType

        ''' <summary>
        ''' The values are explicit (0, 1, 2), so the members can be moved without changing them.
        ''' </summary>
        Undefined = 0

        Liquidate = 1

        Cancel = 2

    End Enum

    ''' <summary>
    ''' Defines the various conditions which can cause a forced closeout
    ''' </summary>
    <Flags>
    Public Enum LiquidateType

        ''' <summary>
        ''' The account is not eligible for liquidation
        ''' </summary>
        None = 0

        ''' <summary>
        ''' If enabled, new or increased orders will be cancelled
        ''' </summary>
        IncreasingWorkingOrders = 1 ' 2^0

        ''' <summary>
        ''' If Enabled, any working order will be cancelled if necessary
        ''' </summary>
        AnyWorkingOrders = 2 '2^1

        ''' <summary>
        ''' If Enabled, open positions will be liquidated if necessary
        ''' </summary>
        Position = 4 '2^2

    End Enum

    ''' <summary>
    ''' Determines the radio button to select on the dialog to set the DB alert
    ''' settings below the contract exposure grid.
    ''' </summary>
    Public Enum LiquidationNotificationType
        ''' <summary>
        ''' Unspecified is 0, so a default value leaves every radio button unchecked. The other
        ''' members are 1 to 6 in the listed order.
        ''' </summary>
        Unspecified        'Leave all radio buttons unchecked.
        MarginViolation
        MarketExpiring
        PriceLimit
        LossLimitExceeded
        MinimumEquity
        MarketClose        'Currently not used for liquidation alert.
    End Enum

    ''' <summary>
    ''' NotOpen is 0, so an unassigned priority reads as NotOpen. PriceLimit is the last, at 4.
    ''' </summary>
    Public Enum LiquidationPriorityType

        NotOpen

        ''' <summary>
        ''' The commission plan has some day trading requirements
        ''' </summary>
        DayTrading

        ''' <summary>
        ''' Monitoring overnight trading
        ''' </summary>
        OvernightTrading

        ''' <summary>
        ''' The Interlike market is about to expire
        ''' </summary>
        MarketExpiring

        ''' <summary>
        ''' Running Price Limits
        ''' </summary>
        PriceLimit

    End Enum

    ''' <summary>
    ''' Next Step to take regarding liquidating equity in the account and whether they are in an Alerting Period
    ''' </summary>
    Public Enum LiquidationStatus

        ''' <summary>
        ''' Unknown is 0 and NothingToDo is 1. The obsolete LiquidateWaiting is last, at 4, so
        ''' removing it would shift no other status.
        ''' </summary>
        Unknown

        ''' <summary>
        ''' Fine, nothing to do for now
        ''' </summary>
        NothingToDo

        ''' <summary>
        ''' Alerting for Pending Liquidation if running late in time
        ''' </summary>
        AlertPeriod

        ''' <summary>
        ''' Liquidating
        ''' </summary>
        Liquidating

        ''' <summary>
        ''' Waiting for orders to cancel before issuing exit orders
        ''' </summary>
        <Obsolete("This shouldn't be used")>
        LiquidateWaiting

    End Enum

    ''' <summary>
    ''' Describes the Liquidation Types
    ''' </summary>
    Public Enum LiquidationType

        ''' <summary>
        ''' Undefined is pinned to 0. Margin, PriceLimit and MarketExpiration follow at 1, 2 and 3.
        ''' </summary>
        <Description("")>
        Undefined = 0

        <Description("Margin")>
        Margin

        <Description("Price Limit")>
        PriceLimit

        <Description("Market Expiration")>
        MarketExpiration

    End Enum

    ''' <summary>
    ''' Defines reason live account creation is rejected.
    ''' </summary>
    Public Enum LiveAccountRejectReason

        ''' <summary>
        ''' Reason unknown
        ''' </summary>
        None = 0

        ''' <summary>
        ''' If user is less then 18 years of age.
        ''' </summary>
        AgeRequirement = 2

        ''' <summary>
        ''' If IDF does not send successful response then reject request for creating live user.
        ''' </summary>
        IdentityVerification = 5

        ''' <summary>
        ''' Legal documents validation check failed.
        ''' </summary>
        Unknown = 10

    End Enum

    ''' <summary>
    ''' Defines types of message logged in the session log of an API server
    ''' </summary>
    Public Enum LogMessageType

        ''' <summary>
        ''' Represents a message sent by an API server
        ''' </summary>
        [Send]

        ''' <summary>
        ''' Represents a message received by an API server
        ''' </summary>
        Receive

        ''' <summary>
        ''' Represents a unique name, a user assigned to the session log file to associate with
        ''' </summary>
        Rename

        RequestScrubbedBytes = Rename
    End Enum

    ''' <summary>
    ''' ApplicationLoginMode is used to specify the mode for Login.aspx page.
    ''' </summary>
    Public Enum LoginMode

        Login

        CreateDemo

        CreateReal

        Normal = Login
    End Enum

    ''' <summary>
    ''' This enumeration will be sent to the UI telling it whether the login succeeded or not
    ''' </summary>
    Public Enum LoginResult

        ''' <summary>
        ''' Unknown is pinned to -1, so Success takes 0. A LoginResult field that was never assigned
        ''' therefore reads as Success, not Unknown, so set the field before relying on it. From
        ''' Success the count runs up: Failed is 1, ApplicationNotValid 2, and so on to
        ''' PasswordExpired at 14.
        ''' </summary>
        Unknown = -1

        ''' <summary>
        ''' The login went OK
        ''' </summary>
        Success

        ''' <summary>
        ''' A generic error
        ''' </summary>
        Failed

        ''' <summary>
        ''' This application is not valid for use with this application
        ''' </summary>
        ApplicationNotValid

        ''' <summary>
        ''' The current firm is not allowed to login to this application
        ''' </summary>
        FirmNotAllowed

        ''' <summary>
        ''' The user is not allowed to log in to this application
        ''' </summary>
        UserNotAllowed

        ''' <summary>
        ''' The UI version was old and UI should shut off
        ''' </summary>
        IncorrectVersion

        ''' <summary>
        ''' The user is already logged in elsewhere
        ''' </summary>
        LoggedInElsewhere

        ''' <summary>
        ''' The back office implicitly logged this user out
        ''' </summary>
        Logout

        ''' <summary>
        ''' We didn't log the user out and yet we got disconnected from the back office
        ''' </summary>
        UnexpectedDisconnect

        ''' <summary>
        ''' This user tried to do something they are unauthorized to
        ''' </summary>
        Unauthorized

        ''' <summary>
        ''' Some other type of unexpected error
        ''' </summary>
        UnexpectedError

        ''' <summary>
        ''' Tried to connect to this application with the wrong role
        ''' </summary>
        RoleNotSupported

        ''' <summary>
        ''' The API is too backlogged to use
        ''' </summary>
        APIMessageBacklog

        ''' <summary>
        ''' The server (firm back office) is too backlogged to use
        ''' </summary>
        ServerMessageBacklog

        ''' <summary>
        ''' The user password has expired
        ''' </summary>
        PasswordExpired

        ''' <summary>
        ''' The user login password failed validation
        ''' </summary>
        PasswordChangeFailed = 16

        ''' <summary>
        ''' The password being changed to is the same as the previous password
        ''' </summary>
        PasswordAlreadyUsed

        ''' <summary>
        ''' The user is locked out of the host
        ''' </summary>
        LockedOut

        ''' <summary>
        ''' The user has a backup route configured, but some other system user is still logged in
        ''' </summary>
        AdditionalUsersNotAllowed

        ''' <summary>
        ''' The Market Data vendor has not been setup
        ''' </summary>
        MarketDataNotSetup

        ''' <summary>
        ''' PasswordChangeFailed is pinned to 16, which leaves 15 unused. The members after it count
        ''' on from 16, so this one is 21, TwoFactorAuthenticationFailed 22, FIXSessionError 23,
        ''' TwoFactorAuthenticationRequired 24 and UserExists 25. Add new results after UserExists
        ''' so these codes keep their values.
        ''' </summary>
        TwoFactorAuthenticationNotSetup

        ''' <summary>
        ''' Two factor authentication has failed
        ''' </summary>
        TwoFactorAuthenticationFailed

        ''' <summary>
        ''' BE has failed to establish a FIX session with the remote exchange
        ''' </summary>
        FIXSessionError

        ''' <summary>
        ''' Two factor authentication is required
        ''' </summary>
        TwoFactorAuthenticationRequired

        ''' <summary>
        ''' The firm attempted to create a new user on a secondary route but the same user name was taken on the primary route
        ''' </summary>
        UserExists

        ClientRequest
        NotLoggedIn = Logout
        UserLoggedOff = Logout
        Disconnected = UnexpectedDisconnect
        CantConnect = UnexpectedDisconnect
        ServerRejectedConnection = Unauthorized
        WrongVersion = IncorrectVersion
        LicenseRequired = ApplicationNotValid
        UserPasswordExpired = PasswordExpired
        ChangePasswordFailed = PasswordChangeFailed
        ChangePasswordReUsesPassword = PasswordAlreadyUsed
        UserAccountIsLocked = LockedOut
        MarketDataConfigIncomplete = MarketDataNotSetup
        UserMustEnableTwoFactorAuthentication = TwoFactorAuthenticationNotSetup
        TwoFactorRequired = TwoFactorAuthenticationRequired
        FailedCheckPasswordComplexity = PasswordChangeFailed
        UserMustAcceptLegalAgreement = 49
        ConnectionNotAvailable = 60
        FailedComplexity = PasswordChangeFailed
        ' Names 001 (MilaTro) uses: the four first stand for members above; the others have none and are new values (from 100).
        InvalidVersion = IncorrectVersion
        BadLicense = ApplicationNotValid
        SystemError = UnexpectedError
        ConnectionFailed = UnexpectedDisconnect
        BadUsername = 100
        BadPassword = 101
        PinRequired = 102
        ZeroRedundantConnectionsInPool = 103
        BadIPAddress = 104
        BadProgram = 105
        BadHardware = 106
        BadPin = 107
        InProgress = 108
        AdaptorDisabled = 109
        BadGatewayAccess = 110
        AuthenticationServerBufferFull = 111
        AuthenticationServerCommunicationFailed = 112
        AuthenticationServerMaxClientsExceeded = 113
        BadOS = 114
        BadAuthenticationServerAccess = 115
        BadAuthenticationServerUsername = 116
        BadAuthenticationServerPassword = 117
        BadAccountPin = 118
    End Enum

    ''' <summary>
    ''' Reports the state of a logger
    ''' </summary>
    Public Enum LoginState

        ''' <summary>
        ''' Initial State
        ''' </summary>
        Unknown

        ''' <summary>
        ''' The Login Schedule is not open, so we say out of hours quietly, without any backups trying to connect
        ''' </summary>
        OutOfActiveTime

        ''' <summary>
        ''' Informs GUI starting phase
        ''' </summary>
        Starting

        ''' <summary>
        ''' Informs GUI stopping phase
        ''' </summary>
        Stopping

        ''' <summary>
        ''' We are logged in, and the TradeMonitor is looking at activity
        ''' </summary>
        LoggedInOK

        ''' <summary>
        ''' We have a problem connecting
        ''' </summary>
        LoginFailed

        ''' <summary>
        ''' This logger stopped
        ''' </summary>
        Stopped

        ''' <summary>
        ''' Only one of the multiple Loggers is logged in
        ''' </summary>
        SomeLoggedInOK

        ''' <summary>
        ''' This Logger is logged in through backupType to a primary route
        ''' </summary>
        LoggedInOKPrimary

        ''' <summary>
        ''' This Logger is logged in through backupType to a secondary (backup) route
        ''' </summary>
        LoggedInOKBackup

        ''' <summary>
        ''' TradeMonitor Has an internal problem
        ''' </summary>
        DriverFailure

        ''' <summary>
        ''' Relevant only to Starter, slight delay for start-up
        ''' </summary>
        DelayingStart

        ''' <summary>
        ''' If there are no schedules pre-defined (in the design flag database table), we do not login, but do not complain.
        ''' </summary>
        NoActiveTimes

        ''' <summary>
        ''' Logged in only to Trade, no driver
        ''' </summary>
        LoggedInAOnly

        ''' <summary>
        ''' Logged in only to Driver, no a
        ''' </summary>
        LoggedInBOnly

        ''' <summary>
        '''   Gap recovery in process
        ''' </summary>
        GapRecovery

    End Enum

    ''' <summary>
    ''' There is no Undefined member, so an unassigned rate type reads as Trading (0). Full is the
    ''' last, at 4.
    ''' </summary>
    Public Enum MarginRateType

        Trading

        Alerting

        PreTrade

        Day

        Full

    End Enum


    ''' <summary>
    ''' None is 0, so an unassigned feed type means no market data. Realtime is 1 and Delayed is 2.
    ''' </summary>
    Public Enum MarketDataFeedType

        ''' <summary>
        ''' No market data feed from exchange route
        ''' </summary>
        None

        ''' <summary>
        ''' A realtime data feed from an exchange route
        ''' </summary>
        Realtime

        ''' <summary>
        ''' A delayed data feed from an exchange route
        ''' </summary>
        Delayed

    End Enum

    ''' <summary>
    ''' Describes the possible locations to store market data.
    ''' </summary>
    Public Enum MarketDataStorageType

        ''' <summary>
        ''' Undefined 0, UserDB 1, FirmDB 2. Description gives the display text for each location.
        ''' </summary>
        <Description("Undefined")>
        Undefined

        <Description("Stored at the user level in the DB")>
        UserDB

        <Description("Stored at the firm level in the DB")>
        FirmDB

    End Enum

    ''' <summary>
    ''' Market Data Type for external vendors (or internal markets)
    ''' Indicates whether the data vendor supports Market depth or only simple top of book
    ''' </summary>
    <Flags>
    Public Enum MarketDataType As Integer

        ''' <summary>
        ''' Not yet specified
        ''' </summary>
        NotSet = -1

        ''' <summary>
        ''' No data
        ''' </summary>
        None = 0

        ''' <summary>
        ''' Top of book prices
        ''' </summary>
        TOB = 1

        ''' <summary>
        ''' Depth prices
        ''' </summary>
        Depth = 2

        ''' <summary>
        ''' E-mini
        ''' </summary>
        EMini = 4

        ''' <summary>
        ''' Indicates that we are looking at the *DELAYED* feed for this exchange.
        ''' </summary>
        Delayed = 8

        EnergyTradeServer = 16
        QUAREVIA = 32
    End Enum

    ''' <summary>
    ''' Sets different states for a market, i.e.: Fast/Slow market, "closed" state, etc
    ''' </summary>
    <Obsolete("This enum has been replaced by MarketFlags2 bitfield", False)>
    Public Enum MarketFlags

        ''' <summary>
        ''' The values here match MarketFlags2: Fast is 1 in both enums. A stored MarketFlags value
        ''' therefore converts to MarketFlags2 by cast. The obsolete attribute is set not to error,
        ''' so existing code still builds.
        ''' </summary>
        Undefined = 0

        ''' <summary>
        ''' flag used to show the Executor that we are a Fast market
        ''' </summary>
        Fast = 1 ' 2^0

        ''' <summary>
        ''' PriceLimitsEnabled is 2 in both this enum and MarketFlags2, so the bit keeps its meaning
        ''' across the two.
        ''' </summary>
        PriceLimitsEnabled = 2 ' 2^1

    End Enum

    ''' <summary>
    ''' Sets different states for a market, i.e.: Fast/Slow market, "closed" state, etc
    ''' </summary>
    <Flags>
    Public Enum MarketFlags2

        ''' <summary>
        ''' Undefined = 0 means no bits are set. The members are single bits from 2^0 to 2^12, so a
        ''' market can carry several at once, and all thirteen together give 8191. Test a flag with
        ''' And, for example (flags And NoCancel) &lt;&gt; 0.
        ''' </summary>
        Undefined = 0

        ''' <summary>
        ''' flag used to show the Executor that we are a Fast market
        ''' </summary>
        Fast = 1 '2^0

        ''' <summary>
        ''' flag used to show track if PriceLimitsEnabled
        ''' </summary>
        PriceLimitsEnabled = 2 '2^1

        ''' <summary>
        ''' flag used to show that we can no longer cancel orders on this Market
        ''' </summary>
        NoCancel = 4 '2^2

        ''' <summary>
        ''' The best market in customer view is from the internal market book
        ''' </summary>
        ImpliedOff = 8 '2^3

        ''' <summary>
        ''' The Market has received a 245 trade cancel or correct
        ''' </summary>
        NewPriceIndication = 16 '2^4

        ''' <summary>
        ''' This Market is not available temporarily, but will be later
        ''' </summary>
        NotAvailableForTrading = 32 '2^5

        ''' <summary>
        ''' This flag indicates that the scheduler has a intraday schedule within the GroupSchedule
        ''' </summary>
        PostClose = 64 ' 2^6

        ''' <summary>
        ''' This flag indicates that the scheduler is currently in a closed period, and the GroupSchedule is true
        ''' </summary>
        GroupSchedule = 128 ' 2^7

        ''' <summary>
        ''' The instrument has been activated
        ''' </summary>
        InstrumentActivation = 256 ' 2^8

        ''' <summary>
        ''' The instrument has expired
        ''' </summary>
        InstrumentExpiration = 512 ' 2^9

        ''' <summary>
        ''' A market threshold activity occurred, market view held
        ''' </summary>
        MarketEvent = 1024 ' 2^10

        ''' <summary>
        ''' Winforce sends (81) message no gap at start, we need to disable trading
        ''' </summary>
        RecoveryInProcess = 2048 ' 2^11

        ''' <summary>
        ''' Winforce sends (61) message that prevents the resting of SS orders
        ''' </summary>
        SurveillanceIntervention = 4096 '2^12

    End Enum

    ''' <summary>
    ''' Reference data and status for GetMarkets and GetScheduleCalenders.
    ''' </summary>
    Public Enum MarketMode

        ''' <summary>
        ''' Undefined is 0, and each mode takes its position after it, from PreOpen at 1 to
        ''' NoPermission at 14.
        ''' </summary>
        <Description("")>
        Undefined

        <Description("Pre Open")>
        PreOpen

        <Description("Open")>
        Open

        <Description("Restricted Open")>
        RestrictedOpen

        <Description("Pre Closed")>
        PreClosed

        <Description("Closed")>
        Closed

        <Description("Suspended")>
        Suspended

        <Description("Halted")>
        Halted

        <Description("Failed")>
        Failed

        <Description("Pre Cross")>
        PreCross

        <Description("Cross")>
        Cross

        <Description("Expired")>
        Expired

        <Description("Rejected")>
        Rejected

        <Description("Unavailable")>
        Unavailable

        ''' <summary>
        ''' NoPermission is 14. The obsolete TrialExpired follows at 15 and sits last, so it shifts
        ''' nothing before it.
        ''' </summary>
        <Description("No Permission")>
        NoPermission

        ''' <summary>
        ''' Obsolete, is being replaced by the Delayed Flag in Market object
        ''' </summary>
        <Obsolete("TrialExpired is no longer used, Simulation Market data switches to Delayed data instead", False)>
        TrialExpired

        IndicativeOpen
        None = Undefined
        Unknown = Undefined
        [Call] = 26
    End Enum

    ''' <summary>
    ''' There is no Undefined member, so an unassigned market type reads as Real (0).
    ''' </summary>
    Public Enum MarketType

        Real

        Synthetic

    End Enum

    ''' <summary>
    ''' There is no Undefined member, so an unassigned type reads as Master (0).
    ''' </summary>
    Public Enum MasterType
        Master
        Child
        NotSet = -1
    End Enum

    ''' <summary>
    ''' Describes Implied Volatility Model rate types
    ''' </summary>
    Public Enum ModelRateType

        ''' <summary>
        ''' Values are positional from Undefined at 0 to Monthly at 6. Description gives the display
        ''' text.
        ''' </summary>
        <Description("")>
        Undefined

        <Description("Continuous")>
        Continuous

        <Description("Period")>
        Period

        <Description("Annual")>
        Annual

        <Description("Semi-Annual")>
        SemiAnnual

        <Description("Quarterly")>
        Quarterly

        <Description("Monthly")>
        Monthly

    End Enum

    ''' <summary>
    ''' Describes Implied Volatility Model types
    ''' </summary>
    Public Enum ModelType

        ''' <summary>
        ''' Values are positional from Undefined at 0 to Bachelier at 8. Description can differ from
        ''' the name, for example CRRBinomial shows as "Binomial".
        ''' </summary>
        <Description("")>
        Undefined

        <Description("Binomial")>
        CRRBinomial

        <Description("")>
        Black

        <Description("Black Scholes")>
        BlackScholes

        <Description("")>
        GarmanKohlhagen

        <Description("Whaley")>
        WhaleyQuadratic

        <Description("Bjerksund & Stensland 1993")>
        BjerksundStensland93

        <Description("Eurodollar Black")>
        EurodollarBlack

        <Description("Bachelier")>
        Bachelier

    End Enum


    Public Enum NewsIndicatorCategory

        <Description("Agriculture")>
        Agriculture

        <Description("Economy")>
        Economy

        <Description("Energy")>
        Energy

    End Enum

    ''' <summary>
    ''' Hints are single bits and combine freely. For example, LeadingPlusSign Or Percent = 5, and
    ''' ToString on that value lists both names because of the Flags attribute.
    ''' </summary>
    <Flags>
    Public Enum NewsIndicatorDisplayFormatHints
        ''' <summary>
        ''' None = 0 is the empty set. HasFlag(None) is true for every value, so check for no hints
        ''' with = None.
        ''' </summary>
        None = 0
        LeadingPlusSign = 1
        Currency = 2
        Percent = 4
    End Enum

    ''' <summary>
    ''' Levels are single bits and can be combined: Level1 Or Level2 = 3, which is a different value
    ''' from All at -1.
    ''' </summary>
    <Flags>
    Public Enum NewsIndicatorDisplayLevel

        <Description("High Impact")>
        Level1 = 1 '2^0

        <Description("Lesser Impact")>
        Level2 = 2 '2^1

        ''' <summary>
        ''' All is -1, which sets every bit. A test such as (All And Level2) = Level2 therefore
        ''' holds for every level, including levels added later.
        ''' </summary>
        [All] = -1

    End Enum


    ''' <summary>
    ''' Specifies possible open and close transactions.
    ''' </summary>
    Public Enum OpenClose

        ''' <summary>
        ''' Undefined is pinned to -1, so Open takes 0 and Close takes 1. An OpenClose that was
        ''' never assigned therefore reads as Open, not Undefined.
        ''' </summary>
        Undefined = -1

        [Open] = 0

        [Close] = 1

    End Enum

End Namespace
