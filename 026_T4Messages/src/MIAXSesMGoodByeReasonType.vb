''' <summary>
''' Goodbye reason codes, each the ASCII byte of a letter, e.g. "B" is 66.
''' </summary>
Public Enum MIAXSesMGoodByeReasonType As Byte
    BadSesMPacket = Asc("B")
    LoginTimeout = Asc("L")
    ApplicationTerminating = Asc("A")   '&H41 = A
End Enum
