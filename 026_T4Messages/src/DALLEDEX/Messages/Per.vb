' Assembly-internal Integer enum with values Hour 0, Day 1 and Ever 2.
Imports T4.Messages
Namespace Global.T4.Messages
Friend Enum Per As Integer
    Hour = 0
    Day = 1
    Ever = 2
End Enum
End Namespace
