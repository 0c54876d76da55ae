Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
''' <summary>
''' Each value is one letter's ASCII code, e.g. "O" is 79. Net level and component leg kinds pair up
''' as "S" with "M" and "C" with "L".
''' </summary>
Public Enum OnyxTradeType As Byte
    ''' <summary>
    ''' Outright
    ''' </summary>
    Outright = AscW("O")

    ''' <summary>
    ''' Strategy match net level trade
    ''' </summary>
    StrategyMatchNetLevelTrade = AscW("S")

    ''' <summary>
    ''' Strategy match component leg trade
    ''' </summary>
    StrategryMatchComponentLegTrade = AscW("M")

    ''' <summary>
    ''' Complex leggin net level trade
    ''' </summary>
    ComplexLeggingNetLevelTrade = AscW("C")

    ''' <summary>
    ''' Complex leggin component leg trade
    ''' </summary>
    ComplexLeggingComponentLegTrade = AscW("L")

    ''' <summary>
    ''' Adjusted/Late/Manual Trade (Time Stamp is of original trade time)
    ''' </summary>
    AdjustedLateManualTrade = AscW("A")
End Enum
End Namespace
