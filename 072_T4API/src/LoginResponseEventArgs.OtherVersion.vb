' Delivers a login or password-change outcome to callbacks and events. It carries the user, the
' result, a text message, and the two-factor message when the server asks for one, all set once in
' the constructor.
Option Explicit On

Public Class LoginResponseEventArgs
    Inherits EventArgs

    Public ReadOnly Property User() As User
    Public ReadOnly Property Result() As LoginResult
    Public ReadOnly Property Text() As String
    Public ReadOnly Property TwoFA() As T4.Messages.Msg2FactorAuthentication

    Public Sub New(ByVal User As User, _
                   ByVal Result As LoginResult, _
                   ByVal psText As String, po2FA As T4.Messages.Msg2FactorAuthentication)
        Me.User = User
        Me.Result = Result
        Me.Text = psText
        Me.TwoFA = po2FA
    End Sub

End Class
