' Carries the outcome of an account registration request to event handlers. It holds the account,
' the ID of the request it answers, and the registration result, all fixed at construction and
' exposed read-only.
Option Explicit On
Option Strict On

Public Class AccountCompleteEventArgs
    Inherits EventArgs

    Private mrAccount As Account
    Private mbRequestID As String
    Private menReason As AccountRegistrationResult

    Public ReadOnly Property Account As Account
        Get
            Return mrAccount
        End Get
    End Property

    Public ReadOnly Property RequestID As String
        Get
            Return mbRequestID
        End Get
    End Property

    Public ReadOnly Property Reason As AccountRegistrationResult
        Get
            Return menReason
        End Get
    End Property

    ''' <summary>
    ''' Stores the three values as given; none is checked for Nothing.
    ''' </summary>
    Public Sub New(ByVal prAccount As Account, ByVal pbRequestID As String, ByVal penReason As AccountRegistrationResult)
        mrAccount = prAccount
        mbRequestID = pbRequestID
        menReason = penReason
    End Sub
End Class
