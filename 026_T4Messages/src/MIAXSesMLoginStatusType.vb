''' <summary>
''' Login status codes stored as single ASCII character bytes; Success is the space character, byte
''' 32.
''' </summary>
Public Enum MIAXSesMLoginStatusType As Byte
    Success = Asc(" ")
    Rejected = Asc("X")
    SessionNotAvailible = Asc("S")
    InvalidStartSeqeunceNumber = Asc("N")
    IncompatibleSessionProtocol = Asc("I")
    IncompatiableApplicationProtocol = Asc("A")
    RejectedAsAlreadyLoggedIn = Asc("L")
End Enum
