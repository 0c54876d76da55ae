' Two implicitly numbered enums: AutoPullType, with None, Account and User as 0 to 2, and
' AutomationChange, whose values 0 to 12 report submit, revise, pull and control outcomes, plus
' Triggered.
Namespace T4
    Public Enum AutoPullType
        None
        Account
        User
    End Enum

    Public Enum AutomationChange
        None
        Failed
        SubmissionSuccess
        SubmissionRejected
        SubmissionFailed
        RevisionSuccess
        RevisionRejected
        RevisionFailed
        PullSuccess
        PullRejected
        ControlSuccess
        ControlFailed
        Triggered
    End Enum
End Namespace
