' Spread kinds as ASCII bytes, with None as zero rather than a letter.
Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
Public Enum OnyxSpreadType As Byte
    None = 0
    Standard = AscW("S")
    Equity = AscW("E")
    Butterfly = AscW("B")
End Enum
End Namespace
