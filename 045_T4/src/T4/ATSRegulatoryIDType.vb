' Names order-handling features and auto-liquidate and group-account actions as implicitly
' numbered values from None = 0 to GroupAccountSubmit = 19, so inserting a member renumbers every
' later one.
Namespace T4
    Public Enum ATSRegulatoryIDType
        None
        Trailing
        MIT
        [Stop]
        Join
        Hit
        OCO
        AutoOCO
        ActivationTime
        ActivationPrice
        ActivationMode
        Flatten
        Spark
        Chain
        ActivationQueue
        CustomStrategies

        AutoLiquidateSubmit
        AutoLiquidateRevise
        AutoLiquidatePull

        GroupAccountSubmit
    End Enum
End Namespace
