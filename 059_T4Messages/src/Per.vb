''' <summary>
''' Friend enum of three periods whose members get the implicit values 0, 1 and 2.
''' </summary>
Friend Enum Per
    Hour
    Day
    Ever
End Enum
