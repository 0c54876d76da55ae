' Two image set choices, Classic 0 and Monocrome 1, with display text.
Namespace T4
    Public Enum FrontendImagesType
        <ComponentModel.Description("Classic")>
        Classic
        <ComponentModel.Description("Monocrome")>
        Monocrome
    End Enum
End Namespace
