''' <summary>
''' Category values are distinct powers of two, so they can be combined with Or; MarketData is an
''' alias of Depth (4).
''' </summary>
Public Enum MessageCategory As Integer
    None = 0
    Order = 1
    Account = 2
    Depth = 4
    Misc = 8
    Automation = 16
    RTD = 32
    MarketData = Depth
End Enum
