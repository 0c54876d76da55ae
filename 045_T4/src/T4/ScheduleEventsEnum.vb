Namespace T4
    ''' <summary>
    ''' False is 0, True is 1 and Purged is 2. In Visual Basic CInt(True) is -1, so a Boolean
    ''' converted to a number does not give [True].
    ''' </summary>
    Public Enum Deleted
        [False]
        [True]
        Purged
        Current = [False]
        Deleted = [True]
    End Enum

    ''' <summary>
    ''' [ID7820]
    ''' Added New Type 
    ''' DASMaturitySpecifier -  MATURITY_SPECIFY = Zero Coupon Bond - Maturity Specification.
    ''' ZD_ = Zero Coupon Bond  CouponTermZcb = 7
    ''' </summary>
    ''' <remarks>New types must be appended to xcode rather than inserted 
    ''' </remarks>
    Public Enum ScheduleType
        ''' <summary>
        ''' Undefined is 0. DASMaturitySpecifier is 31 and BankHoliday is 36, so a new type placed
        ''' after it becomes 37.
        ''' </summary>
        Undefined
        DeliveryDate
        ExpirationDate
        FirstDeliveryDate
        LastDeliveryDate
        FirstNoticeDate
        FirstTradeDate
        LastTradeDate
        LastTradeTime
        HalfDayTradeStartTime
        HalfDayTradeEndTime
        AdminFee
        SettlementDate
        SwamTime
        SwamPrice
        FinalSwamDate
        LifeSpanEndDate
        LifeSpanBeginDate
        EndOfWeekDate
        ExerciseOnDate
        ExerciseOnTime
        ExerciseEuroOnDate
        ExerciseEuroOnTime
        AuctionOnDate
        AuctionOnTime
        AllocationOnDate
        AllocationOnTime
        ExerciseAmRollOnDate
        ExerciseAmRollOnTime
        AutoLiquidateOnDate
        CreateDate
        DASMaturitySpecifier ' MATURITY_SPECIFY = Zero Coupon Bond - Maturity Specification.
        LastPriceDate
        BifurcationStartDate
        MaturityDate
        FirstEStablishLimitDate
        BankHoliday
    End Enum

    ''' <summary>
    ''' Not used for now, this is come from Schedule Button Page of Com
    ''' </summary>
    Public Enum ScheduleButtonType
        ''' <summary>
        ''' None is 0 and is what an unset field holds.
        ''' </summary>
        None ' Not used
        LastTrade
        Order
        Expiration
        Settlement
        FirstNotice
        Trace
        [Default]
    End Enum

End Namespace
