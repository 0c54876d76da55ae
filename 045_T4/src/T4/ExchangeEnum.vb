Namespace T4
    ''' <summary>
    ''' NewTrade is 0, so an unset trade type reads as a new trade.
    ''' </summary>
    Public Enum ExTradeType
        NewTrade
        PossibleDuplicate
        RevisionByExchangeTradeID ' we want to remove the revision aspect , 
        '' for revision since TT want to use opposite transaction instead, 
        '' this will remove reopen aspect in AH TradeBlock
        ImportNew
        ImportCancel
        ImportChange
    End Enum

    ''' <summary>
    ''' Undefined is 0, and GMI, RN and UBI are 1 to 3.
    ''' </summary>
    Public Enum BOType
        Undefined = 0
        GMI
        RN
        UBI
    End Enum
End Namespace
