' Result, rollover and server-state enums. ConnectionSvrState shares the first four values of
' LoginSvrState and adds Web at 4. Open, PartialOpen and Closed are second names for 3, 2 and 1,
' and Closing is set explicitly to 5.
Namespace T4
    Public Enum CreateMarketResult
        Unknown
        Success
        Failed
        AlreadyExists
    End Enum

    Public Enum ContinuationType
        Volume
        Expiration
        Undefined
        NoRollover
    End Enum

    Public Enum LoginSvrState
        Unknown
        AllDown
        SomeOK
        AllOK
    End Enum

    Public Enum ConnectionSvrState
        Unknown
        AllDown
        SomeOK
        AllOK
        Web ' for HTML LOGIN
        Open = AllOK
        PartialOpen = SomeOK
        Closed = AllDown
        Closing = 5
    End Enum
End Namespace
