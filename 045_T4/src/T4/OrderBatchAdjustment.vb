' Batch order adjustment modes: None 0, Skew 1 and Random 2.
Namespace T4
    Public Enum OrderBatchAdjustment
        None
        Skew
        Random
    End Enum
End Namespace
