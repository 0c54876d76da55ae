' Byte enum of order kinds, stored as ASCII codes of 'S', 'C' and 'D'.
Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
Public Enum OnyxMarketOrderType As Byte
    SimpleOrder = AscW("S")
    ComplexOrder = AscW("C")
    DerivedOrder = AscW("D")
End Enum
End Namespace
