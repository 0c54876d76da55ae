' Single-member byte enum naming the instrument ID source by ASCII code 'E'.
Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
Public Enum OnyxInstrumentIDSource As Byte
    ''' <summary>
    ''' Exchange
    ''' </summary>
    Exchange = AscW("E")
End Enum
End Namespace
