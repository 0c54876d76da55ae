' Gives each account-creation state a fixed integer from 0 to 8, with display text in a
' DescriptionAttribute. The values are explicit, so moving lines does not change them. The numbers
' are not a lifecycle order: OnboardingDataReceived is 7, and BackOfficeCreationAccountExists,
' another back office outcome, is 8.
Namespace T4
    Public Enum AccountCreationStatusType
        <ComponentModel.Description("Undefined")>
        Undefined = 0

        <ComponentModel.Description("Manual Back Office")>
        ManualBackOffice = 1
        <ComponentModel.Description("Manual T500")>
        ManualT500 = 2

        <ComponentModel.Description("Back Office Creation Pending")>
        BackOfficeCreationPending = 3
        <ComponentModel.Description("Back Office Creation Initiated")>
        BackOfficeCreationInitiated = 4
        <ComponentModel.Description("Back Office Creation Success")>
        BackOfficeCreationSuccess = 5
        <ComponentModel.Description("Back Office Creation Failed")>
        BackOfficeCreationFailed = 6

        <ComponentModel.Description("Onboarding Data Received")>
        OnboardingDataReceived = 7

        <ComponentModel.Description("Back Office Creation Account Exists")>
        BackOfficeCreationAccountExists = 8

    End Enum

End Namespace
