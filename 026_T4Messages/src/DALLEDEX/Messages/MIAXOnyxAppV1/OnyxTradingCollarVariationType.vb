Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
''' <summary>
''' Dollar is "D" (68) and Percent is "P" (80), one byte each.
''' </summary>
Public Enum OnyxTradingCollarVariationType As Byte
    ''' <summary>
    ''' Dollar
    ''' </summary>
    Dollar = AscW("D")

    ''' <summary>
    ''' Percent
    ''' </summary>
    Percent = AscW("P")
End Enum
End Namespace
