' Defines the enumerations shared across the namespace for accounts, order activation,
' applications and API connections. Some members carry a System.ComponentModel Description
' attribute whose display text differs from the member name, which is why that namespace is
' imported. Where a member has an explicit number that value is fixed; elsewhere Visual Basic
' numbers each member as the previous value plus one, so declaration order decides the value. An
' enum variable that is never assigned holds zero, so it reads as whichever member is numbered
' zero.
Imports System.ComponentModel

Namespace T4

    ''' <summary>
    ''' The error flag of Obsolete is True, so any reference to this type fails to compile rather
    ''' than just warning; the members are numbered No 0, Yes 1 and NewOnly 2.
    ''' </summary>
    <Obsolete("This enum not needed when all users are required to have completed Market Data Setup.", True)>
    Public Enum AppTypeRequired
        No
        Yes
        NewOnly
    End Enum

    ''' <summary>
    ''' Every member has an explicit number from 0 to 58, so reordering the source changes no value,
    ''' but giving an existing number a new meaning changes what any stored or transmitted value
    ''' decodes to; new codes go after 58.
    ''' </summary>
    Public Enum AccountCode
        ''' <summary>
        ''' Undefined is 0, which is the value of an AccountCode that is never assigned, and its
        ''' Description is empty, so it has no display text.
        ''' </summary>
        <Description("")> Undefined = 0
        <Description("None")> None = 1
        <Description("Give Up To Single Firm")> GiveUpToSingleFirm = 2
        <Description("Give Up To Multiple Firms")> GiveUpToMultipleFirms = 3
        <Description("Market Maker")> MarketMaker = 4
        <Description("Agent A1")> AgentA1 = 5
        <Description("Give Up G1")> GiveUpG1 = 6
        <Description("Give Up G2")> GiveUpG2 = 7
        <Description("Market Maker M1")> MarketMakerM1 = 8
        <Description("Market Maker M2")> MarketMakerM2 = 9
        <Description("Proprietary P1")> ProprietaryP1 = 10
        <Description("Proprietary P2")> ProprietaryP2 = 11
        <Description("Segregated (S)")> Segregated = 12
        <Description("Non Segregated")> NonSegregated = 13
        <Description("House")> House = 14
        <Description("Local")> Local = 15
        ''' <summary>
        ''' Default is a Visual Basic keyword, so the name is bracketed here; callers write
        ''' AccountCode.Default.
        ''' </summary>
        <Description("Default")> [Default] = 16
        <Description("Allocated")> Allocated = 17
        <Description("Split")> Split = 18
        <Description("Unassigned")> Unassigned = 19
        <Description("Gas Associate")> GasAssociate = 20
        <Description("Customer")> Customer = 21
        <Description("USCustomerFutures")> USCustomerFutures = 22
        <Description("US CustomerSwaps")> USCustomerSwaps = 23
        <Description("US Customer FBOT")> USCustomerFBOT = 24
        <Description("Firm")> Firm = 25
        <Description("Member Customer Segregated Account")> MemberCustomerSegregatedAccount = 26
        <Description("MemberHouseAccount")> MemberHouseAccount = 27
        <Description("Member SIPC Protected Account")> MemberSIPCProtectedAccount = 28
        <Description("User Proxy For Trader Customer Segregated Account")> UserProxyForTraderCustomerSegregatedAccount = 29
        <Description("User Proxy For Trader House Account")> UserProxyForTraderHouseAccount = 30
        <Description("User ProxyFor Trader SIPC Protected Account")> UserProxyForTraderSIPCProtectedAccount = 31
        <Description("Non Member House Account")> NonMemberHouseAccount = 32
        <Description("Non Member SIPC Protected Account")> NonMemberSIPCProtectedAccount = 33
        <Description("Customer Floor Broker Workstation")> CustomerFloorBrokerWorkstation = 34
        <Description("Agent A2")> AgentA2 = 35
        <Description("Agent A3")> AgentA3 = 36
        <Description("Agent A4")> AgentA4 = 37
        <Description("Agent A5")> AgentA5 = 38
        <Description("Agent A6")> AgentA6 = 39
        <Description("Agent A7")> AgentA7 = 40
        <Description("Agent A8")> AgentA8 = 41
        <Description("Agent A9")> AgentA9 = 42
        <Description("Client Segregated (E)")> ClientSegregatedE = 43
        <Description("Client Segregated (K)")> ClientSegregatedK = 44
        <Description("Client Segregated (R)")> ClientSegregatedR = 45
        <Description("Segregated (T)")> SegregatedT = 46
        <Description("Indirect clearing Gross ISOC - CASS")> IndirectClearingGrossISOC_CASS = 47
        <Description("Indirect clearing Gross ISOC - TTFCA")> IndirectClearingGrossISOC_TTFCA = 48
        <Description("Indirect Clearing - Gross CASS")> IndirectClearingGrossCASS = 49
        <Description("Indirect Clearing - Gross TTFCA")> IndirectClearingGrossTTFCA = 50
        <Description("Indirect Clearing - Net CASS")> IndirectClearingNetCASS = 51
        <Description("Indirect Clearing - Net TTFCA")> IndirectClearingNetsTTFCA = 52
        <Description("RO")> RO = 53
        <Description("LiquidityProvider")> LiquidityProvider = 54
        <Description("RelatedParty")> RelatedParty = 55
        <Description("StructuredProductMarketMaker")> StructuredProductMarketMaker = 56

        <Description("OmegaClient")> OmegaClient = 57
        <Description("CeresClient")> CeresClient = 58
    End Enum

    ''' <summary>
    ''' Only Undefined and Immediate have explicit numbers and the rest count up from Immediate, so
    ''' Hold is 1, Triggered 2, Queue 11 and MarketOnClose 18. Inserting a member anywhere but the
    ''' end shifts every later value.
    ''' </summary>
    Public Enum ActivationType
        ''' <summary>
        ''' Because Undefined is -1, an ActivationType that is never assigned reads as Immediate
        ''' (0), not Undefined.
        ''' </summary>
        Undefined = -1
        Immediate = 0
        Hold
        Triggered
        <Description("At Or After Time")> AtOrAfterTime
        <Description("At Or Above Trade")> AtOrAboveTradeTicks
        <Description("At Or Below Trade")> AtOrBelowTradeTicks
        <Description("On Market Mode")> OnMarketMode
        <Description("Triggered At Or After Time")> TriggeredAtOrAfterTime
        <Description("Triggered At Or Above Trade")> TriggeredAtOrAboveTradeTicks
        <Description("Triggered At Or Below Trade")> TriggeredAtOrBelowTradeTicks
        <Description("Triggered On Market Mode")> TriggeredOnMarketMode
        Queue
        <Description("Triggered Queued")> TriggeredQueue
        PitFilledQueue
        <Description("At Or Above")> AtOrAboveTicks
        <Description("At Or Below")> AtOrBelowTicks
        <Description("Triggered At Or Above")> TriggeredAtOrAboveTicks
        <Description("Triggered At Or Below")> TriggeredAtOrBelowTicks
        <Description("Market On Close")> MarketOnClose
    End Enum

    ''' <summary>
    ''' NoSubscription is 0, Buffered 1 and All 2, so NoSubscription is the unassigned value.
    ''' </summary>
    Public Enum AccountBuffer
        NoSubscription
        Buffered
        All
    End Enum

    ''' <summary>
    ''' Unknown is 0 and is what an unassigned AccountStatus reads as; the rest take 1 through 9 in
    ''' declaration order, ending with LossLimitExceeded at 9.
    ''' </summary>
    Public Enum AccountStatus
        Unknown
        Blocked
        OK
        Unrestricted 'Not used typically used except for accounts that are allowed in after LL
        Deleted
        Disabled 'Not to be allowed to trade in any way
        OutsideActiveTime 'Not allowed to trade due to UserActiveHours
        NotAccessible 'Not allowed net trade access due to non existent or otherwise unrecognized user role (or account override)
        PitTradeOnly 'Only allowed to trade through the pit application
        LossLimitExceeded 'PnL is over the limit - detected by HouseAccountPortSvc, not the server
    End Enum

    ''' <summary>
    ''' Disabled is 0, so an AccountEnabled that is never assigned reads as Disabled.
    ''' </summary>
    Public Enum AccountEnabled
        Disabled
        Enabled
        BackOfficeOnly 'Manager can configure, but user cannot trade
        PitTradeOnly 'Only allowed to trade through the pit application
    End Enum

    ''' <summary>
    ''' None is 0 and the rest count up in declaration order, so, for example, Sniper is 15 and
    ''' AutoLiquidate is 16.
    ''' </summary>
    Public Enum ATSRegulatoryIDType
        None
        Trailing
        MIT
        ''' <summary>
        ''' Stop is a Visual Basic statement keyword, so the member name needs brackets.
        ''' </summary>
        [Stop]
        Join
        Hit
        OCO
        AutoOCO
        ActivationTime
        ActivationPrice
        ActivationMode
        Flatten
        Spark
        Chain
        ActivationQueue
        Sniper
        AutoLiquidate
    End Enum

    ''' <summary>
    ''' Manual is 0 and is therefore the value of an unassigned ApplicationType.
    ''' </summary>
    Public Enum ApplicationType
        Manual
        ATS
        Professional
        NonProfessional
        Desk
        Wallboard
        SubVendor
        ATSDisplay
        FinancialProfessional
    End Enum

    ''' <summary>
    ''' None is set to -1, so API takes 0 and the rest follow in order up to AutomationHandler at
    ''' 19; an Application that is never assigned reads as API, not None.
    ''' </summary>
    Public Enum Application
        None = -1   'VB Doesn't like Nothing this way
        API
        UserHandler
        AccountHandler
        ExchangeHandler
        RemoteDataHandler
        AccountLoader
        DataImportHandler
        LicenseHandler
        ExchangeMaster
        NewsHandler
        Website
        SelfReg
        LetItTrade
        Simulator
        ChartServer
        Billing
        DataExport
        SkewHandler
        DataExtract
        AutomationHandler
    End Enum

    ''' <summary>
    ''' Unknown is 0, and FIX42Decimal is declared last and takes 6, so its value does not sit next
    ''' to FIX42 (3).
    ''' </summary>
    Public Enum APISystem
        Unknown
        API
        APIPlus
        FIX42
        Android
        iOS
        FIX42Decimal
    End Enum

    Public Enum APIServerType
        Unknown
        Live
        Simulator
        Test
        Mirror
        T500
        T500Test
    End Enum

    ''' <summary>
    ''' Values are explicit from -1 to 6, and ByMarket is 0, so an unassigned AccountMode reads as
    ''' ByMarket, not Unknown.
    ''' </summary>
    Public Enum AccountMode
        Unknown = -1
        ByMarket = 0
        ByContract = 1
        ByAccount = 2
        ByAccountDay = 3
        ByPortfolio = 4
        T500 = 5
        T500Demo = 6
    End Enum

    ''' <summary>
    ''' Spec is 0, HedgeOrMember 1 and FirmOrAccount 2, so Spec is the unassigned value.
    ''' </summary>
    Public Enum AccountMarginType
        Spec
        HedgeOrMember
        FirmOrAccount
    End Enum
End Namespace
