' Byte enum for instrument type, each value the ASCII code of a letter.
Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
Public Enum OnyxInstrumentType As Byte
    ''' <summary>
    ''' Futures
    ''' </summary>
    Futures = AscW("F")
    OptionsOnFutures = AscW("O")
End Enum
End Namespace
