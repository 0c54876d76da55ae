' Customer order handling instruction choices whose DescriptionAttribute text begins with a
' one-letter code and a dash. The enum values are positions, not those letters: Desk is 1 with the
' text "W - Desk", and Other is 6 with a text starting "D -". The letter therefore has to come
' from the description, not from the number.
Namespace T4
    Public Enum CustOrderHandlingInstType
        <ComponentModel.Description("None")>
        None
        <ComponentModel.Description("W - Desk")>
        Desk
        <ComponentModel.Description("Y - Electronic")>
        Electronic
        <ComponentModel.Description("C - Vendor-provided Platform billed by Executing Broker")>
        VendorProvidedPlatform
        <ComponentModel.Description("G - Sponsored Access via Exchange API or FIX provided by Executing Broker")>
        SponsoredAccessViaAPIorFIX
        <ComponentModel.Description("H - Premium Algorithmic Trading Provider billed by Executing Broker")>
        PremiumAlgoTradingProvider
        <ComponentModel.Description("D - Other, including Other-provided Screen")>
        Other
    End Enum

End Namespace
