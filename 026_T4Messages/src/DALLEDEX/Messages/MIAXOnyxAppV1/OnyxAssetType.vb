Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
''' <summary>
''' Commodity is "A" (65), not "C"; each value is one ASCII byte.
''' </summary>
Public Enum OnyxAssetType As Byte
    ''' <summary>
    ''' Equity
    ''' </summary>
    Equity = AscW("E")

    ''' <summary>
    ''' Commodity
    ''' </summary>
    Commodity = AscW("A")
End Enum
End Namespace
