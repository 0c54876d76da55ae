Namespace T4
    ''' <summary>
    ''' Order Account Assignment Type
    ''' </summary>
    Public Enum AssignedType
        ''' <summary>
        ''' Explicit is 0, so an unset assignment type reads as Explicit.
        ''' </summary>
        Explicit = 0
        AdminRiskAll
        CrossFirm
        AT
    End Enum
End Namespace
