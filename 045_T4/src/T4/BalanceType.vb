Namespace T4
    ''' <summary>
    ''' Undefined is 0. SEG, NSEG and SEQ are 1, 2 and 3, and their display text comes from the
    ''' Description attributes.
    ''' </summary>
    Public Enum BalanceType
        <ComponentModel.Description("Undefined")>
        [Undefined]

        ''' <summary>
        ''' Segregated
        ''' </summary>
        <ComponentModel.Description("Segregated")>
        SEG

        ''' <summary>
        ''' Non Segregated
        ''' </summary>
        <ComponentModel.Description("Non-Segregated")>
        NSEG

        ''' <summary>
        ''' Sequester Balance
        ''' </summary>
        <ComponentModel.Description("Sequestered")>
        SEQ
    End Enum
End Namespace
