''' <summary>
''' These use the same letters as the goodbye reasons, plus a space (32) for a graceful logout.
''' </summary>
Public Enum MIAXSesMLogoutReasonType As Byte
    GracefulLogout = Asc(" ")
    BadSesMPacket = Asc("B")
    LoginTimeout = Asc("L")
    ApplicationTerminating = Asc("A")
End Enum
