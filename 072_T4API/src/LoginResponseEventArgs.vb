''' <summary>
''' Delivers a login outcome to handlers, along with the optional two-factor message that came with
''' it. Without that message, TokenRequestType and TokenDeliveryMethod fall back to Login and
''' SendByEmail, and both methods trace an error and return without sending. SendTokenToEmail asks
''' for the code to be sent again by email, unless email was already the delivery method. It sends
''' an empty token and records email on the stored message. SetTokenCode sends only the first six
''' characters of the code, so "1234567" goes out as "123456". It reuses the stored request type and
''' delivery method and stores the given authorization type, so a later resend carries it.
''' </summary>
Public Class LoginResponseEventArgs
  Public ReadOnly User As User
  Public ReadOnly Result As LoginResult
  Public ReadOnly Text As String

  Private ReadOnly moToken As Messages.Msg2FactorAuthentication
  Public ReadOnly Property TokenRequestType As TwoFactorTokenRequestType
    Get
      Return If(moToken Is Nothing, TwoFactorTokenRequestType.Login, moToken.RequestType)
    End Get
  End Property
  Public ReadOnly Property TokenDeliveryMethod As TwoFactorAuthTokenDeliveryMethod
    Get
      Return If(moToken Is Nothing, TwoFactorAuthTokenDeliveryMethod.SendByEmail, moToken.DeliveryMethod)
    End Get
  End Property
  Friend Sub New(poUser As User, penReason As LoginResult, Optional psText As String = "", Optional po2FA As Messages.Msg2FactorAuthentication = Nothing)
    User = poUser
    Result = penReason
    Text = psText
    moToken = po2FA
  End Sub
  Public Sub SendTokenToEmail()
    If moToken Is Nothing Then
      Tracing.ErrorTrace("LoginResponseEventArgs::SendTokenToEmail No 2FA needed.")
      Exit Sub
    End If
    If moToken.DeliveryMethod = TwoFactorAuthTokenDeliveryMethod.SendByEmail Then
      Tracing.ErrorTrace("LoginResponseEventArgs::SendTokenToEmail Authorization code was originally sent to email. Not requesting a resend.")
      Exit Sub

    End If
    Dim loMsg As New Messages.Msg2FactorAuthentication
    loMsg.UserID = User.UserID
    loMsg.RequestType = moToken.RequestType
    loMsg.AuthorizationType = moToken.AuthorizationType
    loMsg.AuthorizationToken = ""
    loMsg.DeliveryMethod = TwoFactorAuthTokenDeliveryMethod.SendByEmail
    moToken.DeliveryMethod = loMsg.DeliveryMethod
    User.Host.SendMessage(loMsg, False)
  End Sub
  Public Sub SetTokenCode(psAuthCode As String, penAuthorizationType As TwoFactorAuthorizationType)
    If moToken Is Nothing Then
      Tracing.ErrorTrace("LoginResponseEventArgs::SetTokenCode No 2FA needed.")
      Exit Sub
    End If
    Dim loMsg As New Messages.Msg2FactorAuthentication
    loMsg.UserID = User.UserID
    loMsg.RequestType = moToken.RequestType
    loMsg.AuthorizationType = penAuthorizationType
    moToken.AuthorizationType = penAuthorizationType
    loMsg.DeliveryMethod = moToken.DeliveryMethod
    loMsg.AuthorizationToken = Left(psAuthCode, 6)
    User.Host.SendMessage(loMsg, False)
  End Sub

End Class
