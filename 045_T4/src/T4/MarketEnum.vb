' Market-side and contract enumerations. BidOffer, BuySell and CallPutType put one side at 1 and
' the other at -1, with Undefined at 0, so the sign alone tells the side and negating one side
' gives the other. DepthLevels and ContractType give many names to one value, and converting such
' a value back to a name may give any of them.
Namespace T4
    ''' <summary>Depth of a maket </summary>
    Public Enum DepthLevels
        ''' <summary>
        ''' Undefined is 0, BestOnly is 1, _2 is 2 and Normal is 10, matching the alias names One
        ''' and Ten; All is 255 and Auto is -1.
        ''' </summary>
        Undefined
        BestOnly
        Normal = 10
        All = 255
        AllLevels = All
        Auto = -1
        _2 = 2
        One = BestOnly
        OneLevel = BestOnly
        Ten = Normal
        TenLevel = Normal
    End Enum

    ''' <summary>Possible Bid or Offer </summary>
    Public Enum BidOffer
        Undefined
        ''' <summary>
        ''' For example, -CInt(BidOffer.Bid) is -1, which is Offer; None and Ask are second names
        ''' for 0 and -1.
        ''' </summary>
        Bid = 1
        Offer = -1
        None = Undefined
        Ask = Offer
    End Enum

    Public Enum BuySell
        <System.ComponentModel.Description(" ")>
        Undefined

        <System.ComponentModel.Description("Buy")>
        Buy = 1

        <System.ComponentModel.Description("Sell")>
        Sell = -1
    End Enum

    Public Enum CallPutType
        <System.ComponentModel.Description("")>
        Undefined

        <System.ComponentModel.Description("Call")>
        [Call] = 1

        <System.ComponentModel.Description("Put")>
        Put = -1
    End Enum

    Public Enum CategoryType
        Unknown
        Currency
        InterestRate
        FXCurrency
        SSF
        None = Unknown
    End Enum

    Public Enum CTI
        <System.ComponentModel.Description("None")>
        None = -1
        <System.ComponentModel.Description("")>
        Undefined

        <System.ComponentModel.Description("Member")>
        Member = 1

        <System.ComponentModel.Description("Proprietary")>
        Proprietary = 2

        <System.ComponentModel.Description("Broker Member")>
        BrokerMember = 3

        <System.ComponentModel.Description("Broker Customer")>
        BrokerCustomer = 4
    End Enum

    Public Enum ContractType
        ''' <summary>
        ''' Any is -1, so Unknown is 0, the default for an unset field; All is a second name for
        ''' Any.
        ''' </summary>
        Any = -1
        Unknown
        [Option]
        OptionCall
        OptionPut
        Stock
        Future
        Index

        Synthetic
        BinaryOption

        UDS       '//// Added 8111
        FXSpot    '//// FX Spot

        Spot = FXSpot
        ''' <summary>
        ''' Strategy follows the alias Spot, which is 10, so Strategy is 11, and ComFuture through
        ''' Strategy_Futures run from 12 to 16. No member takes 17 to 32 before DFT at 33.
        ''' </summary>
        Strategy
        ComFuture
        StrikeCall
        StrikePut
        StrikePutCall
        Strategy_Futures
        All = Any
        Options = [Option]
        CallOption = OptionCall
        PutOption = OptionPut
        Spread = UDS
        DFT = 33
        DailyBet = 34
        Spreadbet = 35
        [Call] = OptionCall
        Put = OptionPut
        CallFuture = 36
        CFDOption = 37
        ' Names 001 (MilaTro) uses: the first five stand for members above; the last three have no member above and are new values.
        CONTRACT_TYPE_CALL_OPTION = OptionCall
        CONTRACT_TYPE_PUT_OPTION = OptionPut
        ''' <summary>
        ''' CONTRACT_TYPE_STOCK_OPTION equals [Option], which is 1, not Stock at 4.
        ''' </summary>
        CONTRACT_TYPE_STOCK_OPTION = [Option]
        CONTRACT_TYPE_FUTURE = Future
        CONTRACT_TYPE_INDEX = Index
        ''' <summary>
        ''' These new values, 38 to 40, follow CFDOption at 37, the highest value set before them.
        ''' </summary>
        CONTRACT_TYPE_ECONOMIC_ACTUAL = 38
        CONTRACT_TYPE_STOCK_CFD = 39
        CONTRACT_TYPE_CRYPTO_CURRENCY = 40
    End Enum

    Public Enum EuronextMarketDataType
        External
        Internal
    End Enum

    Public Enum ContractDisplayMode
        <System.ComponentModel.Description("Description")>
        Description
        <System.ComponentModel.Description("Contract Code")>
        ContractID
        <System.ComponentModel.Description("Clearing Code")>
        ClearingCode
        ''' <summary>
        ''' FN1 is 3 and, unlike the other three members, has no DescriptionAttribute;
        ''' ExpiryDisplayMode.Auto is likewise 3 without one.
        ''' </summary>
        FN1
    End Enum

    Public Enum ExpiryDisplayMode
        <System.ComponentModel.Description("Short name and 2 digit year")>
        ShortNameAnd2DigitYear
        <System.ComponentModel.Description("Month code and 1 digit year")>
        MonthCodeAnd1DigitYear
        <System.ComponentModel.Description("Month code and 2 digit year")>
        MonthCodeAnd2DigitYear
        Auto
    End Enum

    Public Enum DaysToExpiryRateType
        <System.ComponentModel.Description("Once Daily")>
        Daily
    End Enum

    Public Enum DaysToExpiryCalculationType
        <System.ComponentModel.Description("Calendar")>
        Calendar
        <System.ComponentModel.Description("Week Days Only")>
        Weekdays
    End Enum

    Public Enum ExpirationDateType
        <System.ComponentModel.Description("Last Trading Date")>
        LastTradingDate
        <System.ComponentModel.Description("Settlement Date")>
        SettlementDate
    End Enum
End Namespace
