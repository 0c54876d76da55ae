' Back office enums for account mode, enablement, user deletion results and database kind. In
' AccountMode, T500 follows ByPortfolio and is 5, and None is a second name for Unknown at -1.
Namespace T4
    Public Enum AccountMode
        Unknown = -1
        ByMarket = 0
        ByContract = 1
        ByAccount = 2
        ByAccountDay = 3
        ByPortfolio = 4
        T500
        T500Demo
        AutoLiq 'future use - may delete
        None = Unknown
    End Enum

    Public Enum AccountEnabled
        Disabled = 0
        Enabled = 1
        BackOfficeOnly = 2
        PitTradeOnly = 3
        ''' <summary>
        ''' [True] is 1, not the -1 that CInt(True) gives in Visual Basic, so a Boolean cannot be
        ''' cast straight to AccountEnabled.
        ''' </summary>
        [False] = Disabled
        [True] = Enabled
    End Enum

    Public Enum DeleteUserStatus
        Success = 0

        ''/////Failed
        FailedHasPositionOrOrder = 1
        FailedHasBalance = 2
        FailedHasPendingWithdrawal = 3
        FailedHasRecentDeposit = 4

        FailedOther = 5
    End Enum

    Public Enum DBSystem
        Unknown
        SQL2005
        MySQL = 3 ' from T3
        SQLite    '#10129
    End Enum

End Namespace
