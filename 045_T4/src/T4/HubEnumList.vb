Namespace T4
    ''' <summary>
    ''' QuoteOnly to All are 0 to 9. ExecuteAndQuotePro is set to 11, so 10 has no member and the
    ''' members after it run 12 to 17.
    ''' </summary>
    Public Enum DriverMode
        QuoteOnly
        ExecuteOnly
        ExecuteAndQuote
        ChartData
        Heartbeat   '///Do we need this ?
        TraceUsers
        WebTrader   '///Do we need this ?
        AdminUsers  '///Do we need this ?
        WebSite     '///Do we need this ?
        ''' <summary>
        ''' This is not a Flags enum, so All is a value of its own and does not take in the members
        ''' that follow.
        ''' </summary>
        All

        '////Only Applicable to EH for now
        ExecuteAndQuotePro = 11
        DelayedQuote ' We are using this for IBDC 
        '////Only Applicable to EH for now
        DownloadOnly
        AccountStreaming
        MarketStreaming
        ChartStreaming
        NewsStreaming
        Self
        Main = ExecuteAndQuote
        MainQuote = ExecuteAndQuote
        Quote = QuoteOnly
        ChartServer = ChartData
        Full = All
        MainLogical = 33
        ReducedMessages = 34
        API_ORDER = 35
        API_READONLY = 36
    End Enum

    ''' <summary>
    ''' None is 0, so an unset value means no netting.
    ''' </summary>
    Public Enum CMEMarketDataNetting
        None
        Netting
        Asia '/////BNY//iTickAsia

        ''''Asia -> BSE Exganges, they were migrated from triNet to triAsia in 2014, this flag is only applicable to products 
        ''''from the BSE Exchanges (17), its easier to do this transition in ice.xml rather than in the db. 
        ''''migrating these markets to triAsia tackled in specific markets only in ice.xml file, not the db.
    End Enum

    ''' <summary>
    ''' Manual is 0, so an unset value reads as Manual.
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
        Undefined = -1
        NotSet = Undefined
        Block = 18
    End Enum

    ''' <summary>
    ''' Automation control user command 
    ''' </summary>
    Public Enum AutomationControl
        ''' <summary>
        ''' Values start at 1, so 0, the value of an unset field, names no command.
        ''' </summary>
        Pause = 1
        Run = 2
        Cancel = 3
        Acknowledge = 4
    End Enum

    ''' <summary>
    ''' State of the entire automation
    ''' Used by Actionsub, Assitant
    ''' </summary>
    Public Enum AutomationRunState
        ''' <summary>
        ''' NotRunning is 0 and is what an unset state holds.
        ''' </summary>
        NotRunning
        PendingRunCondition
        AwaitingTrigger
        AwaitingReset
        Stopped
        Reset
    End Enum


    ''' <summary>
    ''' State of the specific task
    ''' Used by Actionsub, Assitant
    ''' </summary>
    Public Enum AutomationTaskState
        Created
        Initializing
        Running
        Paused
        Finished
        AlertTriggered
        EditingDraft
    End Enum

    Public Enum AutomationTaskType
        ''' <summary>
        ''' Values start at 1: ChartAlert is 2, AccountAlert 3 and GeneralAlert 4. 0 has no name.
        ''' </summary>
        MarketAlert = 1
        ChartAlert
        AccountAlert
        GeneralAlert
    End Enum

    ''' <summary>
    ''' Automation users user status
    ''' </summary>
    Public Enum AutomationUserStatus
        ''' <summary>
        ''' These are plain values, not flags. Disabled (5) shares the 4 bit with Deleted, so a bit
        ''' test for Deleted also matches Disabled.
        ''' </summary>
        Unknown
        OK = &H2
        Deleted = &H4
        Disabled = &H5
    End Enum

End Namespace
