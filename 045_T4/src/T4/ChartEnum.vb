Namespace T4
    ''' <summary>
    ''' Bar is 0, so an unset chart type reads as Bar.
    ''' </summary>
    Public Enum ChartType
        Bar
        HeikenAshi
        ThreeLineBreak
        Renko
        PointAndFigure
        Price
    End Enum

    ''' <summary>
    ''' Tick is 0, and Second to Week run 3 to 7.
    ''' </summary>
    Public Enum BarInterval
        Tick
        TickRange
        Volume
        Second
        Minute
        Hour
        Day
        Week
        Daily = Day
    End Enum

    ''' <summary>
    ''' Did not want to extend for more enums - overkill for separate data logger
    ''' </summary>
    Public Enum ChartDataRequestStatus
        ''' <summary>
        ''' The member names keep their spelling as written. Renaming one changes the text that
        ''' ToString and Parse use.
        ''' </summary>
        Pending
        Processinng
        Complete
        Failed
        RequestPending = Pending
        RequestInProcess = Processinng
        Processing = Processinng
        RequestComplete = Complete
        RequestFailed = Failed
        Initialized
        Loading
        ' Names 001 (MilaTro) uses: a failed request.
        [Error] = Failed
    End Enum

    ''' <summary>
    ''' Success is 0, so an unset status reads as success.
    ''' </summary>
    Public Enum ChartRequestStatus As Integer
        Success
        Failed
        ExceedsLimits
        NoPermission
        Unspecified = -1
        Complete = Success
        TooMuchData = ExceedsLimits
    End Enum

    ''' <summary>
    ''' Did not want to extend for more enums - overkill for separate data logger
    ''' </summary>
    Public Enum ChartDataRequestApplication
        Unknown
        Chart
        MarketProfile
        QuoteBoard
        API
        Spreader
        OptionSheet
        OptionHistory
        PortfolioAnalysis
        MarketHistory
        Unspecified = Unknown
        T4Dashboard = 18
    End Enum

    ''' <summary>
    ''' TickChange here is 6.
    ''' </summary>
    Public Enum ChartDataType
        Tick
        Second
        Minute
        Hour
        Day
        TPO

        ''' <summary>
        ''' These seperate out the generic section changes from the data point the change.
        ''' </summary>
        TickChange
        None = -1
        Trade = Tick
        MarketData = Tick
        Ticks = Tick
        Bars = Minute
        Quotes = 21
        Levels = 22
        ActiveMarket = 23
        ' Names 001 (MilaTro) uses: trades and one-unit time bars.
        Trades = Tick
        TimeSeconds = Second
        TimeMinutes = Minute
        TimeHours = Hour
        TimeDays = Day
    End Enum

    Public Enum ChartDataFormat
        CSV
        ''' <summary> Depreciated</summary>
        T4C
        ''' <summary>
        ''' T4C, though deprecated, still holds 1. Removing it would make T4Bin 1 instead of 2.
        ''' </summary>
        T4Bin
        Multi2BinaryStream = T4Bin
        CDT4BinaryIndicatorData = T4Bin
        Binary = T4Bin
    End Enum

    ''' <summary>
    ''' Values are implicit: Empty is 0 and NoCache is 1. A next member would get 2, and one after
    ''' that would get 3, which is NoCache plus that bit, so new flags need explicit powers of two.
    ''' </summary>
    <Flags>
    Public Enum ChartDataResponseFlags
        Empty
        NoCache
        None = Empty
    End Enum

    ''' <summary>
    ''' These seperate out the generic section changes from the data point the change.
    ''' </summary>
    Public Enum ChartDataChange
        ''' <summary>
        ''' TickChange here is 8, not the 6 of ChartDataType.TickChange, so the two types cannot be
        ''' cast into each other.
        ''' </summary>
        None
        Trade
        Quote
        MarketMode
        Settlement
        TradeBar
        TradeDate
        TPO
        TickChange
        RFQ
        HeldSettlement
        ClearedVolume
        OpenInterest
        VWAP
        MarketSwitch
        MarketDefinition
        SOF
        ModeChange = MarketMode
        ' Names 001 (MilaTro) uses: a trade, and a closed bar.
        Trades = Trade
        TimeBarClose = TradeBar
    End Enum

    ''' <summary>
    ''' None is 0, so an unset value means no reset.
    ''' </summary>
    Public Enum ChartResetInterval
        None
        TradingDay
        TradingWeek
        ExpiryChange
    End Enum
End Namespace
