' Reject reasons with explicit numeric codes 0 to 11, then 18 and 99. Casting any other integer,
' such as 13, gives an unnamed value rather than an error.
Namespace T4
    Public Enum FIXRejectType
        TagInvalid = 0
        TagMissing = 1
        TagUndefinedForMessage = 2
        TagUndefined = 3
        TagNoValue = 4
        TagValueRange = 5
        TagValueFormat = 6
        Decryption = 7
        Signature = 8
        CompID = 9
        TimeAccuracy = 10
        MessageTypeInvalid = 11
        InvalidTrader = 18
        Undetermined = 99
    End Enum
End Namespace
