' Bank transfer instrument kinds numbered 0 to 4; only Undefined, at 0, has no
' DescriptionAttribute.
Namespace T4
    Public Enum BankInstrumentType
        [Undefined]
        <System.ComponentModel.Description("ACH Individual")>
        ACHIndividual
        <System.ComponentModel.Description("ACH Corporate")>
        ACHCorporate
        <System.ComponentModel.Description("Domestic Wire")>
        DomesticWire
        <System.ComponentModel.Description("International Wire")>
        InternationalWire
    End Enum

End Namespace
