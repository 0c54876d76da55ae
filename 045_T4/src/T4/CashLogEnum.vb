' Cash movement classifications with explicit values and display text. CashFlowType holds funding
' methods at 1 to 5. From Dividend at 6 onward it holds dividend, proceedings and fee entries, up
' to DebitCard at 14. Undefined, at 0, is what an unset field holds. CreditDebitType records the
' direction of a movement separately.
Namespace T4
    Public Enum CashFlowType
        <System.ComponentModel.Description("Undefined")>
        Undefined = 0

        <System.ComponentModel.Description("Paper Check")>
        PaperCheck = 1
        <System.ComponentModel.Description("E-Check")>
        ECHECK = 2
        <System.ComponentModel.Description("Wire Transfer")>
        WIRE = 3
        <System.ComponentModel.Description("ACH")>
        ACH = 4
        <System.ComponentModel.Description("Other")>
        Other = 5

        '////Fee
        <System.ComponentModel.Description("Dividend")>
        Dividend = 6
        ''' <summary>
        ''' The values are explicit, so inserting a line between members does not shift the later
        ''' codes.
        ''' </summary>
        <System.ComponentModel.Description("Split/Reversed Split Fractional shares")>
        SplitReversedSplitFractionalShares = 7
        <System.ComponentModel.Description("Stop Proceedings")>
        StopProceedings = 8
        <System.ComponentModel.Description("Delivery Proceedings")>
        DeliveryProceedings = 9
        <System.ComponentModel.Description("Wire Transfer Fee")>
        WireTransferFee = 10
        <System.ComponentModel.Description("Management Fee")>
        ManagementFee = 11
        <System.ComponentModel.Description("Currency Conversion Fee")>
        CurrencyConversionFee = 12
        <System.ComponentModel.Description("Liquidation Fee")> ' added 8203 - for MBS status audit trail
        LiquidationFee = 13 ' added 8203 - for MBS status audit trail
        <System.ComponentModel.Description("Debit Card")> ' added 8106 - for MBS status audit trail
        DebitCard = 14 ' added 8106 - for MBS status audit trail
    End Enum
    ''' <summary>
    ''' Undefined is 0, the default for an unset field, so an entry reads as neither credit nor
    ''' debit until one is set.
    ''' </summary>
    Public Enum CreditDebitType
        <ComponentModel.Description("Undefined")>
        Undefined = 0
        <ComponentModel.Description("Credit")>
        Credit = 1
        <ComponentModel.Description("Debit")>
        Debit = 2
    End Enum
End Namespace
