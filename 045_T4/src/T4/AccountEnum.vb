' Declares account, pricing, activation, status, contract-month, risk and buffering enumerations,
' most with a DescriptionAttribute holding display text. A member without an explicit value takes
' the previous member's value plus one, so inserting a line renumbers everything after it;
' wherever these values are stored as integers, new members belong at the end. Several enums give
' one value two names, and turning such a value back into a name can return either name.
' ContractMonths is the only bit-flag set here.
Namespace T4
    ''' <summary>
    ''' Deprecated - Currently not being used
    ''' </summary>
    Public Enum AccountMarginType
        Spec
        HedgeOrMember
        FirmOrAccount
    End Enum

    ''' <summary>
    ''' With True as its second argument, the Obsolete attribute makes any reference to
    ''' AuditTrailFormat a compile error rather than a warning.
    ''' </summary>
    <System.Obsolete("This value no longer used", True)> ' the values here need to be appended
    Public Enum AuditTrailFormat
        All
        Other
        CME
        ICE
    End Enum

    ''' <summary>
    ''' None is 0, the default for an unset field, and means no average pricing; the two pricing
    ''' kinds are 1 and 2.
    ''' </summary>
    Public Enum AvgPriceIndicatorType
        <ComponentModel.Description("No Average Pricing")>
        None
        <ComponentModel.Description("Average Price Group")>
        AveragePriceGroup
        <ComponentModel.Description("Notional Value Average Pricing")>
        NotionalValueAverage
    End Enum

    ''' <summary>
    ''' Undefined is -1, so Immediate gets 0; an ActivationType field that was never assigned reads
    ''' as Immediate, not Undefined.
    ''' </summary>
    Public Enum ActivationType
        Undefined = -1
        Immediate ' Triggered - Immediate - Immediate
        Hold '///OnManual 
        Triggered ' Triggered - Triggered - Store if Market on Hold, other trigger

        ''' <summary>
        ''' The four untriggered conditions are 3 to 6 and their triggered forms are 7 to 10, four
        ''' apart: AtOrAfterTime is 3 and TriggeredAtOrAfterTime is 7.
        ''' </summary>
        <ComponentModel.Description("At Or After Time")>
        AtOrAfterTime
        <ComponentModel.Description("At Or Above Trade")>
        AtOrAboveTradeTicks
        <ComponentModel.Description("At Or Below Trade")>
        AtOrBelowTradeTicks
        <ComponentModel.Description("On Market Mode")>
        OnMarketMode

        '////Triggered
        <ComponentModel.Description("Triggered At Or After Time")>
        TriggeredAtOrAfterTime
        <ComponentModel.Description("Triggered At Or Above Trade")>
        TriggeredAtOrAboveTradeTicks
        <ComponentModel.Description("Triggered At Or Below Trade")>
        TriggeredAtOrBelowTradeTicks
        <ComponentModel.Description("Triggered On Market Mode")>
        TriggeredOnMarketMode

        ''' <summary>
        ''' The queue members continue the numbering at 11, 12 and 13.
        ''' </summary>
        Queue '/////For ICE Queue when not filling from beginning
        <ComponentModel.Description("Triggered Queued")>
        TriggeredQueue '/////Not sure if this is used or not
        PitFilledQueue '///The first piece of the order that was filled

        '////For CME stop
        <ComponentModel.Description("At Or Above")>
        AtOrAboveTicks
        <ComponentModel.Description("At Or Below")>
        AtOrBelowTicks
        ''' <summary>
        ''' The tick stop conditions run from 14 to 17, and here each triggered form is two apart:
        ''' AtOrAboveTicks is 14 and pairs with TriggeredAtOrAboveTicks at 16.
        ''' </summary>
        <ComponentModel.Description("Triggered At Or Above")>
        TriggeredAtOrAboveTicks
        <ComponentModel.Description("Triggered At Or Below")>
        TriggeredAtOrBelowTicks

        '////CME There are only specific markets that allow it
        <ComponentModel.Description("Market On Close")> ' triggers on N session
        MarketOnClose

        ''' <summary>
        ''' None and Manual are second names for -1 and 1. MarketOnClose is 18 and AfterCurrent is
        ''' fixed at 30, so a twelfth member inserted after MarketOnClose would also get 30.
        ''' </summary>
        None = Undefined
        Manual = Hold
        AfterCurrent = 30
        AfterPrevious = 31
    End Enum

    ''' <summary>
    ''' Values run from 0 to 9 in order, and Unknown is the default for an unset field.
    ''' LossLimitExceeded is its own value, 9, even though its text starts with "Blocked", so a test
    ''' for Blocked (1) alone does not match it.
    ''' </summary>
    Public Enum AccountStatus
        <ComponentModel.Description("Unknown")>
        Unknown
        <ComponentModel.Description("Blocked")>
        Blocked
        <ComponentModel.Description("OK")>
        OK
        <ComponentModel.Description("Unrestricted")>
        Unrestricted
        <ComponentModel.Description("Deleted")>
        Deleted
        <ComponentModel.Description("Disabled")>
        Disabled
        <ComponentModel.Description("Outside Active Time")>
        OutsideActiveTime
        <ComponentModel.Description("Not Accessible")>
        NotAccessible
        <ComponentModel.Description("Pit Trade Only")>
        PitTradeOnly
        <ComponentModel.Description("Blocked - Loss Limit Exceeded")>
        LossLimitExceeded
    End Enum

    ''' <summary>
    ''' Undefined is 0 and None is 1, so an unset field is Undefined, not None.
    ''' </summary>
    Public Enum AccountCode
        <ComponentModel.Description("")>
        Undefined ' Remove not defined 
        <ComponentModel.Description("None")>
        None
        <ComponentModel.Description("Give Up To Single Firm")>
        GiveUpToSingleFirm
        <ComponentModel.Description("Give Up To Multiple Firms")>
        GiveUpToMultipleFirms
        <ComponentModel.Description("Market Maker")>
        MarketMaker
        ''' <summary>
        ''' AgentA1 is 5 but AgentA2 is 35, because the block of FIX codes lies between them; the
        ''' agent codes do not form one contiguous range.
        ''' </summary>
        <ComponentModel.Description("Agent A1")>
        AgentA1
        <ComponentModel.Description("Give Up G1")>
        GiveUpG1
        <ComponentModel.Description("Give Up G2")>
        GiveUpG2
        <ComponentModel.Description("Market Maker M1")>
        MarketMakerM1
        <ComponentModel.Description("Market Maker M2")>
        MarketMakerM2
        <ComponentModel.Description("Proprietary P1")>
        ProprietaryP1
        <ComponentModel.Description("Proprietary P2")>
        ProprietaryP2
        <ComponentModel.Description("Segregated (S)")>
        Segregated
        <ComponentModel.Description("Non Segregated")>
        NonSegregated
        <ComponentModel.Description("House")>
        House
        <ComponentModel.Description("Local")>
        Local
        <ComponentModel.Description("Default")>
        [Default]
        <ComponentModel.Description("Allocated")>
        Allocated
        <ComponentModel.Description("Split")>
        Split
        <ComponentModel.Description("Unassigned")>
        Unassigned
        <ComponentModel.Description("Gas Associate")>
        GasAssociate

        '================================================================================================
        '============= The codes below are used for receiving security regulatory data in FIX ============
        '================================================================================================
        <ComponentModel.Description("Customer")>
        Customer
        ''' <summary>
        ''' The FIX block runs from Customer at 21 through CustomerFloorBrokerWorkstation at 34.
        ''' </summary>
        <ComponentModel.Description("USCustomerFutures")>
        USCustomerFutures
        <ComponentModel.Description("US CustomerSwaps")>
        USCustomerSwaps
        <ComponentModel.Description("US Customer FBOT")>
        USCustomerFBOT
        <ComponentModel.Description("Firm")>
        Firm
        <ComponentModel.Description("Member Customer Segregated Account")>
        MemberCustomerSegregatedAccount
        <ComponentModel.Description("MemberHouseAccount")>
        MemberHouseAccount
        <ComponentModel.Description("Member SIPC Protected Account")>
        MemberSIPCProtectedAccount
        <ComponentModel.Description("User Proxy For Trader Customer Segregated Account")>
        UserProxyForTraderCustomerSegregatedAccount
        <ComponentModel.Description("User Proxy For Trader House Account")>
        UserProxyForTraderHouseAccount
        <ComponentModel.Description("User ProxyFor Trader SIPC Protected Account")>
        UserProxyForTraderSIPCProtectedAccount
        <ComponentModel.Description("Non Member House Account")>
        NonMemberHouseAccount
        <ComponentModel.Description("Non Member SIPC Protected Account")>
        NonMemberSIPCProtectedAccount
        <ComponentModel.Description("Customer Floor Broker Workstation")>
        CustomerFloorBrokerWorkstation
        '================================================================================================
        '================================================================================================

        <ComponentModel.Description("Agent A2")>
        AgentA2
        <ComponentModel.Description("Agent A3")>
        AgentA3
        <ComponentModel.Description("Agent A4")>
        AgentA4
        <ComponentModel.Description("Agent A5")>
        AgentA5
        <ComponentModel.Description("Agent A6")>
        AgentA6
        <ComponentModel.Description("Agent A7")>
        AgentA7
        <ComponentModel.Description("Agent A8")>
        AgentA8
        <ComponentModel.Description("Agent A9")>
        AgentA9

        ''' <summary>
        ''' The client segregated and indirect clearing codes run from 43 to 52.
        ''' </summary>
        <ComponentModel.Description("Client Segregated (E)")>
        ClientSegregatedE
        <ComponentModel.Description("Client Segregated (K)")>
        ClientSegregatedK
        <ComponentModel.Description("Client Segregated (R)")>
        ClientSegregatedR
        <ComponentModel.Description("Segregated (T)")>
        SegregatedT
        <ComponentModel.Description("Indirect clearing Gross ISOC - CASS")>
        IndirectClearingGrossISOC_CASS
        <ComponentModel.Description("Indirect clearing Gross ISOC - TTFCA")>
        IndirectClearingGrossISOC_TTFCA
        <ComponentModel.Description("Indirect Clearing - Gross CASS")>
        IndirectClearingGrossCASS
        <ComponentModel.Description("Indirect Clearing - Gross TTFCA")>
        IndirectClearingGrossTTFCA
        <ComponentModel.Description("Indirect Clearing - Net CASS")>
        IndirectClearingNetCASS
        <ComponentModel.Description("Indirect Clearing - Net TTFCA")>
        IndirectClearingNetsTTFCA

        <ComponentModel.Description("RO")>
        RO

        <ComponentModel.Description("LiquidityProvider")>
        LiquidityProvider
        <ComponentModel.Description("RelatedParty")>
        RelatedParty
        <ComponentModel.Description("StructuredProductMarketMaker")>
        StructuredProductMarketMaker

        <ComponentModel.Description("OmegaClient")>
        OmegaClient
        <ComponentModel.Description("CeresClient")>
        CeresClient

        ''' <summary>
        ''' Speculator, at 59, is the only member without a DescriptionAttribute.
        ''' </summary>
        Speculator
    End Enum

    ''' <summary>
    ''' Each month owns one bit, from Jan at bit 0 through Dec at bit 11, so months combine with Or.
    ''' For example, Mar Or Jun Or Sep Or Dec is 4 + 32 + 256 + 2048 = 2340. A month is present when
    ''' (value And month) is not zero.
    ''' </summary>
    <Flags>
    Public Enum ContractMonths
        <ComponentModel.Description("")>
        None = 0
        ''' <summary>
        ''' All is the Or of all twelve bits, 4095, and None is 0, meaning no months.
        ''' </summary>
        <ComponentModel.Description("")>
        All = Jan Or Feb Or Mar Or Apr Or May Or Jun Or Jul Or Aug Or Sep Or Oct Or Nov Or Dec

        <ComponentModel.Description("JAN")>
        Jan = 1 << 0
        <ComponentModel.Description("FEB")>
        Feb = 1 << 1
        <ComponentModel.Description("MAR")>
        Mar = 1 << 2
        <ComponentModel.Description("APR")>
        Apr = 1 << 3
        <ComponentModel.Description("MAY")>
        May = 1 << 4
        <ComponentModel.Description("JUN")>
        Jun = 1 << 5
        <ComponentModel.Description("JUL")>
        Jul = 1 << 6
        <ComponentModel.Description("AUG")>
        Aug = 1 << 7
        <ComponentModel.Description("SEP")>
        Sep = 1 << 8
        <ComponentModel.Description("OCT")>
        Oct = 1 << 9
        <ComponentModel.Description("NOV")>
        Nov = 1 << 10
        <ComponentModel.Description("DEC")>
        Dec = 1 << 11
    End Enum

    ''' <summary>
    ''' LiquidationWaiting keeps value 4, and its Obsolete attribute has no error flag, so uses only
    ''' raise a warning. Removing the line would move BlockExpirationLiquidation down from 5 and
    ''' PriceLimitLiquidation down from 6.
    ''' </summary>
    Public Enum ContractRiskStatus
        <ComponentModel.Description("")>
        None = 0
        <ComponentModel.Description("Day Trading")>
        DayTrading
        <ComponentModel.Description("Alerting")>
        Alerting
        <ComponentModel.Description("Liquidation")>
        Liquidation
        <Obsolete("This shouldn't be used")> <ComponentModel.Description("Liquidation Waiting")>
        LiquidationWaiting
        <ComponentModel.Description("Block Expiration Liquidation")>
        BlockExpirationLiquidation
        <ComponentModel.Description("Price Limit Liquidation")>
        PriceLimitLiquidation
    End Enum

    ''' <summary>
    ''' None and Complete are second names for NoSubscription (0) and All (2).
    ''' </summary>
    Public Enum AccountBuffer
        NoSubscription
        Buffered
        All
        None = NoSubscription
        Complete = All
    End Enum

    ''' <summary>
    ''' Holds the same three names at the same values, 0 to 2, as AccountBuffer, so converting one
    ''' enum to the other by integer keeps the name.
    ''' </summary>
    Public Enum AutomationUserBuffer
        NoSubscription
        Buffered
        All
    End Enum

    ''' <summary>
    ''' All values are explicit, from 0 to 5, so moving lines does not change them; Roth shows as
    ''' "Roth IRA".
    ''' </summary>
    Public Enum AccountType
        <ComponentModel.Description("Undefined")>
        Undefined = 0
        <ComponentModel.Description("Regular")>
        Regular = 1
        <ComponentModel.Description("Error")>
        [Error] = 2
        <ComponentModel.Description("IRA")>
        IRA = 3
        <ComponentModel.Description("Roth IRA")>
        Roth = 4
        <ComponentModel.Description("Custodial")>
        Custodial = 5
    End Enum

End Namespace
