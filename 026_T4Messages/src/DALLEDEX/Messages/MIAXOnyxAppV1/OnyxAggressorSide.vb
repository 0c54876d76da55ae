Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
''' <summary>
''' Each value is the ASCII code of one letter, e.g. AscW("B") is 66.
''' </summary>
Public Enum OnyxAggressorSide As Byte
    ''' <summary>
    ''' Buy-side aggressor
    ''' </summary>
    BuySide = AscW("B")

    ''' <summary>
    ''' Sell-side aggressor
    ''' </summary>
    SellSide = AscW("S")

    ''' <summary>
    ''' Not Applicable
    ''' </summary>
    NotApplicable = AscW("N")
End Enum
End Namespace
