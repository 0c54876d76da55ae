Namespace T4
    ''' <summary>Types of Commissions and Fees</summary>
    Public Enum CommissionAndFees
        ''' <summary>
        ''' None is 0, so an unset value means no commissions or fees.
        ''' </summary>
        None
        Customer
        Member
    End Enum
End Namespace
