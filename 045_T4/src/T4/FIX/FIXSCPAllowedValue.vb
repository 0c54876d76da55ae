Namespace T4.FIX
    ''' <summary> FIX SCP Allowed Value  </summary>
    Public Enum FIXSCPAllowedValue
        ''' <summary>
        ''' Only 0 and 100 are named, so any other number held in this type has no member. Each
        ''' description starts with its number.
        ''' </summary>
        <System.ComponentModel.Description("0-NotSet_Server Dynamic")> ' added 8213
        NotSet_Server_Dynamic = 0 ' added 8213

        <System.ComponentModel.Description("100-Fortress")> ' added 8213
        Fortress = 100 ' added 8213
    End Enum

End Namespace
