Namespace T4
    ''' <summary> Type of irregluar day that happens at exchange or revised Exchange trading hours/Irregular time </summary>
    Public Enum ClearingTradePriceType
        ''' <summary>
        ''' ExecutionPrice is 0, so an unset value reads as execution price.
        ''' </summary>
        <ComponentModel.Description("Execution Price")> ' old name Undefined 
        ExecutionPrice = 0
        ''' <summary>
        ''' Implicitly 1.
        ''' </summary>
        <ComponentModel.Description("Alternate Clearing Price")>
        AlternateClearingPrice
        NA = -1
        None = NA
        NoClearingTradePriceType = NA
    End Enum

End Namespace
