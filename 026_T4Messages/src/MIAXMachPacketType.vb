''' <summary>
''' Byte codes numbered 0 to 3 that identify the kind of Mach packet.
''' </summary>
Public Enum MIAXMachPacketType As Byte
    Heartbeat = 0
    StartOfSession = 1
    EndOfSession = 2
    ApplicationData = 3
End Enum
