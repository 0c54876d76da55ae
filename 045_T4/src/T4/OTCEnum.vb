Namespace T4
    ''' <summary>
    ''' Values are implicit, 0 to 8 in declaration order, so inserting or moving a member renumbers
    ''' every later one. Members with an empty Description show no text.
    ''' </summary>
    Public Enum DepthBuffer
        <ComponentModel.Description("")> ' old name NoBuffer
        NoSubscription
        <ComponentModel.Description("")> ' old name SlowBuffer
        SlowTrade
        <ComponentModel.Description("")> ' old name SmartBuffer
        SmartTrade  '   Send only 5 sec
        <ComponentModel.Description("Slow")>
        SlowSmart   '   Slow Trades and Smart Quote 
        <ComponentModel.Description("Normal")>
        Smart ' Send Trades on run for all Trades and Optimized Quotes on 1/2 sec interval by First, Best and Last Level changed
        <ComponentModel.Description("Fast - requires advanced charting role")>
        FastSmart ' Fast Trades and Smart Quote 
        <ComponentModel.Description("")>
        All
        <ComponentModel.Description("")>
        FastTrade
        <ComponentModel.Description("")>
        TradeOnly
        None = NoSubscription
        _5s = SmartTrade
        Off = NoSubscription
        Full = All
        SETSLevel2 = 24
        SETSLevel3 = 25
        ShenzhenLevel2 = 26
        Trades = TradeOnly
        NoDepth = TradeOnly
        ' Names 001 (MilaTro) uses: the normal (smart) buffer.
        Aggregated = Smart
    End Enum
    ''' <summary>
    ''' Obsolete with the error flag set to True, so any reference to this type stops the build.
    ''' </summary>
    <Obsolete("This enum not needed when all users are required to have completed Market Data Setup.", True)>
    Public Enum AppTypeRequired
        No
        Yes
        NewOnly
    End Enum

    ''' <summary>
    ''' Each member's value is its interval number, for example Medium is 150. Changing a value
    ''' changes the timing, not only the identity.
    ''' </summary>
    Public Enum ContractWindowFlushTimerIntervalType
        <ComponentModel.Description("Disabled")> ' Only used on App side - not allowed setting in Assistant
        Undefined = 0
        <ComponentModel.Description("Fastest - High Performance Workstation - Fewer Markets")>
        Fastest = 10
        <ComponentModel.Description("Faster - High Performance Workstation - More Markets")>
        Faster = 50
        <ComponentModel.Description("Medium - Midgrade PC - Fewer Markets")>
        Medium = 150
        <ComponentModel.Description("Slower - Midgrade PC - More Markets")>
        Slower = 250
        <ComponentModel.Description("Slowest - Midgrade PC - Many Markets")>
        Slowest = 350
    End Enum

    ''' <summary>
    ''' Undefined is 0 and is what an unset field holds.
    ''' </summary>
    Public Enum DynamicImageMode
        Undefined
        ThemeForecolor
        ThemeCheckedForecolor
        ThemeCheckedImportantForecolor
        NonClassicThemeForecolor
        NonClassicThemeCheckedImportantForecolor
        ThemeOverrideForecolor
        ThemeOverrideCheckedImportantForecolor
    End Enum

End Namespace
