Namespace T4
    ''' <summary>
    ''' Undefined is 0. Lessee106FEmployee is 4 and CBOEMember is 5.
    ''' </summary>
    Public Enum BillingFee
        Undefined
        Customer
        EquityMember
        Firm106HJ
        ''' <summary>
        ''' New Vendor QuickTrader/NanoTrader - Renamed from Employee106F to LesseeEmployee106F
        ''' </summary>
        Lessee106FEmployee
        CBOEMember
        None = Undefined
    End Enum

End Namespace
