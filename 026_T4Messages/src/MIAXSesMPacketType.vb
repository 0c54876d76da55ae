''' <summary>
''' Packet type codes, each one ASCII character byte. The heartbeats use the digit characters "0"
''' and "1", which are bytes 48 and 49, not the numeric values 0 and 1.
''' </summary>
Public Enum MIAXSesMPacketType As Byte
    ApplicationData = Asc("U")
    ApplicationDataSequenced = Asc("S")
    LoginRequest = Asc("L")
    LoginResponse = Asc("R")
    SynchronizationComplete = Asc("C")
    RetransmissionRequest = Asc("A")
    LogoutRequest = Asc("X")
    GoodBye = Asc("G")
    EndOfSession = Asc("E")
    ServerHeartbeat = Asc("0")
    ClientHeartbeat = Asc("1")
    DisconnectRequest = Asc("D")
End Enum
