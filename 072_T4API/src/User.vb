' Holds one user's credentials, server-issued details and password policy, and turns server
' replies into callbacks and host events. A non-master user sends its own login in
' InitialiseConnectionData, while the master's login message is only built by GetLoginMaster.
' ProcessLoginResponse records ID, roles and policy and fills the account and exchange lists. On
' the first success it requests settings and reports success only when ProcessUserSettings runs.
' Each stored callback fires at most once and is then cleared, and login results also reach the
' host. A pending new password replaces the current one only after the server accepts it.
Option Explicit On

Public Class User
    Public ReadOnly Host As Host
    Private msUsername As String
    Private msPassword As String
    Private msNewPassword As String
    Private msUserID As String
    Private msRoles As String
    ''' <summary>
    ''' True until the first successful login; while true, a successful login requests user settings
    ''' and defers the success report to ProcessUserSettings.
    ''' </summary>
    Private mbFirstLogin As Boolean = True
    ''' <summary>
    ''' Reset to NotLoggedIn by ResetLoginAttempt; ChangePassword and Logoff act only when this is
    ''' Success.
    ''' </summary>
    Private menLoginResult As LoginResult = LoginResult.NotLoggedIn
    Private moUserSettings As New System.Xml.XmlDocument
    ''' <summary>
    ''' Master users skip the login send and logoff in this class, and a failed master login
    ''' disconnects the host.
    ''' </summary>
    Private mbMaster As Boolean = False

    Public ReadOnly Property Username() As String
        Get
            Return Me.msUsername
        End Get
    End Property

    Public ReadOnly Property UserID() As String
        Get
            Return Me.msUserID
        End Get
    End Property

    ''' <summary>
    ''' Splits the raw pipe-separated roles string, so a leading or trailing pipe yields empty
    ''' entries; e.g. "|Admin|Trader|" gives "", "Admin", "Trader", "".
    ''' </summary>
    Public ReadOnly Property Roles As String()
        Get
            Return Split(msRoles, "|")
        End Get
    End Property

    ''' <summary>
    ''' Always False before a login response has supplied a user ID.
    ''' </summary>
    Public Function IsInRole(ByVal psRole As String) As Boolean
        Dim lbInRole As Boolean = False
        If msUserID <> "" Then
            lbInRole = IsInRole(msRoles, psRole)
        End If
        Return lbInRole
    End Function

    ''' <summary>
    ''' Case-insensitive search for the trimmed role wrapped in pipes, so the roles string needs a
    ''' pipe before and after each role: "|Admin|Trader|" matches " trader ", but "Admin|Trader"
    ''' matches neither role.
    ''' </summary>
    Friend Shared Function IsInRole(ByVal psRoles As String, ByVal psRole As String) As Boolean
        Return (InStr(psRoles, "|" & Trim(psRole) & "|", CompareMethod.Text) > 0)
    End Function

    Public ReadOnly Property LoginResult As LoginResult
        Get
            Return Me.menLoginResult
        End Get
    End Property

    ''' <summary>
    ''' Loaded from the server in ProcessUserSettings and sent back by SaveUserSettings; replacing
    ''' it here changes what the next save sends.
    ''' </summary>
    Public Property UserSettings As System.Xml.XmlDocument
        Get
            Return Me.moUserSettings
        End Get
        Set(value As System.Xml.XmlDocument)
            Me.moUserSettings = value
        End Set
    End Property

    Public ReadOnly Property IsMaster As Boolean
        Get
            Return Me.mbMaster
        End Get
    End Property

    Public ReadOnly Property Accounts() As AccountList
        Get
            Return Me.moAccountList
        End Get
    End Property

    Public ReadOnly Property Exchanges() As UserExchangeList
        Get
            Return Me.moExchangeList
        End Get
    End Property

    Private moAccountList As AccountList
    Private moExchangeList As UserExchangeList

    Private msServerName As String = ""
    ''' <summary>
    ''' These password policy values are overwritten by every login response, whether or not it
    ''' succeeded, and feed the complexity check and descriptions below.
    ''' </summary>
    Private mbPwdComplexity As Boolean

    Private miPwdExpireDays As Integer
    Private miPwdHistoryDays As Integer
    Private mdPwdExpiresAt As Date

    ''' <summary>
    ''' Set by ChangePassword and cleared after its single call in RaisePasswordChangeResponse.
    ''' </summary>
    Private moPasswordCallback As OnLoginResponse
    ''' <summary>
    ''' Set at construction, by ResetLoginAttempt or by the callback overload of RaiseLoginResponse;
    ''' cleared after one call.
    ''' </summary>
    Private moLoginCallback As OnLoginResponse

    Public ReadOnly Property PwdComplexity() As Boolean
        Get
            Return Me.mbPwdComplexity
        End Get
    End Property

    Public ReadOnly Property PwdExpireDays() As Integer
        Get
            Return Me.miPwdExpireDays
        End Get
    End Property

    Public ReadOnly Property PwdHistoryDays() As Integer
        Get
            Return Me.miPwdHistoryDays
        End Get
    End Property

    Public ReadOnly Property PwdExpiresAt() As Date
        Get
            Return Me.mdPwdExpiresAt
        End Get
    End Property

    ''' <summary>
    ''' Creates the account and exchange lists here, and no code in this class reassigns them, so
    ''' Accounts and Exchanges stay set for the object's life; constructing sends no message.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, ByVal psUsername As String, ByVal psPassword As String, ByVal psNewPassword As String, ByVal pbMaster As Boolean, ByVal poCallback As OnLoginResponse)
        Me.Host = poHost
        Me.msUsername = psUsername
        Me.msPassword = psPassword
        Me.msNewPassword = psNewPassword
        Me.mbMaster = pbMaster
        Me.moLoginCallback = poCallback
        moAccountList = New AccountList(Me.Host, Me)
        moExchangeList = New UserExchangeList(Me.Host.MarketData)

    End Sub

    ''' <summary>
    ''' Builds, but does not send, the master user's login message, marked as not additional; unlike
    ''' InitialiseConnectionData it also sets the API system.
    ''' </summary>
    Friend Function GetLoginMaster() As T4.Messages.MsgLogin
        Dim loMessage As T4.Messages.MsgLogin
        loMessage = Me.Host.GenerateLoginMessage
        loMessage.Username = msUsername
        loMessage.Password = msPassword
        ' A new password is requested only when it is set and differs from the current one; equal
        ' values send an empty NewPassword.
        If msNewPassword <> "" AndAlso msNewPassword <> msPassword Then
            loMessage.NewPassword = msNewPassword
        Else
            loMessage.NewPassword = ""
        End If
        loMessage.FirstLogin = mbFirstLogin
        loMessage.AdditionalUser = False
        loMessage.APISystem = T4.APISystem.Configurator
        Return loMessage
    End Function

    ''' <summary>
    ''' Sends the login for a non-master user, flagged as an additional user; master users do
    ''' nothing here.
    ''' </summary>
    Friend Sub InitialiseConnectionData()
        If Not Me.mbMaster Then
            If goSwitchTrace.TraceInfo Then System.Diagnostics.Trace.WriteLine("User::InitialiseConnectionData Logging in [" & msUsername & "]", "T4API")
            Dim loMessage As T4.Messages.MsgLogin
            loMessage = Me.Host.GenerateLoginMessage
            loMessage.Username = msUsername
            loMessage.Password = msPassword
            If msNewPassword <> "" AndAlso msNewPassword <> msPassword Then
                loMessage.NewPassword = msNewPassword
            Else
                loMessage.NewPassword = ""
            End If
            loMessage.FirstLogin = mbFirstLogin
            loMessage.AdditionalUser = True
            Me.Host.SendMessage(loMessage)
        End If

    End Sub

    Friend Sub DeInitialiseConnectionData()
        If Not Me.mbMaster Then

        End If
    End Sub

    ''' <summary>
    ''' Prepares a retry with fresh credentials and a new callback; mbFirstLogin is kept, so a user
    ''' that once succeeded reports the next success without waiting for settings.
    ''' </summary>
    Friend Sub ResetLoginAttempt(ByVal psPassword As String, _
                                 ByVal psNewPassword As String, _
                                 ByVal poCallback As OnLoginResponse)
        Me.msPassword = psPassword
        Me.msNewPassword = psNewPassword
        Me.menLoginResult = LoginResult.NotLoggedIn
        Me.moLoginCallback = poCallback
    End Sub

    ''' <summary>
    ''' Copies the response fields before checking the result, so a failed response still updates
    ''' user ID, roles and password policy.
    ''' </summary>
    Friend Sub ProcessLoginResponse(ByVal poMessage As Messages.MsgLoginResponse2)
        Me.msUserID = poMessage.UserID
        Me.msRoles = poMessage.Roles
        Me.menLoginResult = poMessage.Result
        Me.msServerName = poMessage.ServerName

        Me.mbPwdComplexity = poMessage.PwdComplexity
        miPwdExpireDays = poMessage.PwdExpireDays
        miPwdHistoryDays = poMessage.PwdHistoryDays

        mdPwdExpiresAt = poMessage.PwdExpiresAt

        ' Success also needs a non-empty user ID; a Success result without one goes down the
        ' failure path.
        If poMessage.Result = LoginResult.Success AndAlso Me.msUserID <> "" Then
            If goSwitchTrace.TraceInfo Then System.Diagnostics.Trace.WriteLine("User::ProcessLoginResponse Login Succeeded for " & Me.msUsername, "T4API")
            ' The server accepted the new password, so it becomes the one used for later logins.
            If msNewPassword <> "" Then
                msPassword = msNewPassword
                msNewPassword = ""
            End If
            Accounts.ProcessLoginResponse(poMessage)
            Exchanges.ProcessLoginResponse(poMessage)
            ' After the first login, success is reported at once; the first time, the brand is set
            ' and an empty settings message is sent, and the reply handled in ProcessUserSettings
            ' raises the success.
            If Not mbFirstLogin Then
                RaiseLoginResponse(LoginResult.Success)
            Else
                Me.Host.Brand.SetBrandName(poMessage.BrandName)
                Dim loMsg As New Messages.MsgUserSettings
                loMsg.UserID = Me.msUserID
                loMsg.Settings = ""
                Me.Host.SendMessage(loMsg, False)
                If goSwitchTrace.TraceVerbose Then System.Diagnostics.Trace.WriteLine("User::ProcessLoginResponse Success, waiting for settings", "T4API")
            End If
            ' Cleared only after a success, so failed attempts keep the first-login path for the
            ' next try.
            mbFirstLogin = False
        Else
            If poMessage.Result = LoginResult.MarketDataConfigIncomplete Then
                Trace.WriteLine("User::ProcessLoginResponse Login Failed [" & poMessage.Result.ToString & "] for " & Me.msUsername & ". The user has not completed the market data setup and should login to www.accountportal.example and complete the setup page.", "Error")
            Else
                Trace.WriteLine("User::ProcessLoginResponse Login Failed [" & poMessage.Result.ToString & "] for " & Me.msUsername, "T4API")
            End If
            ' A failed master login drops the whole host connection before the result is reported.
            If Me.mbMaster Then
                Me.Host.Disconnect()
            End If
            RaiseLoginResponse(poMessage.Result)
        End If
    End Sub

    ''' <summary>
    ''' Reports TwoFactorRequired with the server's message attached; since this clears the stored
    ''' callback, a later result for the attempt reaches only the host event unless a callback is
    ''' supplied again.
    ''' </summary>
    Friend Sub Process2FAResponse(poMessage As Messages.Msg2FactorAuthentication)
        RaiseLoginResponse(LoginResult.TwoFactorRequired, po2FA:=poMessage)
    End Sub

    ''' <summary>
    ''' On success the pending new password is promoted; the result goes only to the password
    ''' callback, never to the host event.
    ''' </summary>
    Friend Sub ProcessChangePasswordResponse(ByVal poMessage As Messages.MsgChangePasswordResponse)
        If poMessage.Result = LoginResult.Success Then
            If goSwitchTrace.TraceInfo Then System.Diagnostics.Trace.WriteLine("User::ProcessChangePasswordResponse Change password Succeeded for " & Me.msUsername, "T4API")
            If msNewPassword <> "" Then
                msPassword = msNewPassword
                msNewPassword = ""
            End If
        Else
            ' A refused change keeps the current password, so later logins ask for no change.
            msNewPassword = ""
        End If
        RaisePasswordChangeResponse(poMessage.Result)
    End Sub

    ''' <summary>
    ''' Replaces the stored callback only when one is given, then reports as below; LoginUser uses
    ''' this to answer an already logged-in user at once.
    ''' </summary>
    Friend Sub RaiseLoginResponse(ByVal poCallback As OnLoginResponse, ByVal penResult As LoginResult)
        If poCallback IsNot Nothing Then
            moLoginCallback = poCallback
        End If
        RaiseLoginResponse(penResult)
    End Sub

    ''' <summary>
    ''' Invokes the stored callback once, logging any exception it throws so the host event is still
    ''' raised, then clears it; the host event fires even when no callback is stored.
    ''' </summary>
    Friend Sub RaiseLoginResponse(ByVal penResult As LoginResult, Optional ByVal psText As String = "", Optional po2FA As Messages.Msg2FactorAuthentication = Nothing)
        If moLoginCallback IsNot Nothing Then
            Try
                moLoginCallback.Invoke(New LoginResponseEventArgs(Me, penResult, psText, po2FA))
            Catch ex As Exception
                Trace.WriteLine("User::RaiseLoginResponse Error in user callback: " & ex.ToString, "Error")
            End Try
            moLoginCallback = Nothing
        End If
        Me.Host.RaiseLoginResponse(Me, penResult, psText, po2FA)
    End Sub

    Friend Sub RaisePasswordChangeResponse(ByVal penResult As LoginResult, Optional ByVal psText As String = "")
        If moPasswordCallback IsNot Nothing Then
            Try
                moPasswordCallback.Invoke(New LoginResponseEventArgs(Me, penResult, psText, Nothing))
            Catch ex As Exception
                Trace.WriteLine("User::RaisePasswordChangeResponse Error in user callback: " & ex.ToString, "Error")
            End Try
            moPasswordCallback = Nothing
        End If
    End Sub

    ''' <summary>
    ''' An empty settings string leaves the document as it is, and unparsable XML is only logged;
    ''' either way the deferred login success is raised.
    ''' </summary>
    Friend Sub ProcessUserSettings(ByVal poMessage As Messages.MsgUserSettings)
        If poMessage.Settings <> "" Then
            Try
                Me.moUserSettings.LoadXml(poMessage.Settings)
            Catch ex As Exception
                Trace.WriteLine("User::ProcessUserSettings Error parsing xml: " & ex.ToString & vbNewLine & poMessage.Settings, "Error")
            End Try
        End If
        Me.RaiseLoginResponse(LoginResult.Success)
    End Sub

    Friend Sub ProcessUserAccounts(ByVal poMessage As Messages.MsgUserAccounts)
        Accounts.ProcessUserAccounts(poMessage)
    End Sub

    ''' <summary>
    ''' Refuses settings of 1,000,000 characters or more without sending; otherwise returns whether
    ''' the host accepted the message.
    ''' </summary>
    Public Function SaveUserSettings() As Boolean
        Dim lbOK As Boolean
        If Me.moUserSettings.InnerXml.Length < 1000000 Then
            Dim loMessage As New Messages.MsgUserSettings
            loMessage.UserID = Me.msUserID
            loMessage.Settings = Me.moUserSettings.InnerXml
            lbOK = Me.Host.SendMessage(loMessage, True)
        Else
            lbOK = False
        End If
        Return lbOK
    End Function

    ''' <summary>
    ''' Stores the callback first so every outcome, including failures found here, is reported
    ''' through it; the new password is recorded before sending so the server's reply can promote
    ''' it, and cleared again if the send fails.
    ''' </summary>
    Public Sub ChangePassword(ByVal psOldPassword As String,
                              ByVal psNewPassword As String,
                              ByVal poCallback As OnLoginResponse)
        If poCallback Is Nothing Then
            Throw New ArgumentNullException("poCallback")
        Else
            Me.moPasswordCallback = poCallback
            If Me.LoginResult = T4.LoginResult.Success Then
                Dim lsMessage As String = Me.CheckPasswordComplexity(Me.Username, psNewPassword)
                If lsMessage = "" Then
                    Me.msNewPassword = psNewPassword
                    Dim loMessage As New T4.Messages.MsgChangePassword
                    loMessage.UserID = Me.UserID
                    loMessage.Password = psOldPassword
                    loMessage.NewPassword = psNewPassword
                    If Not Me.Host.SendMessage(loMessage) Then
                        Me.msNewPassword = ""
                        RaisePasswordChangeResponse(T4.LoginResult.ConnectionNotAvailable, "Not connected")
                    End If
                Else
                    RaisePasswordChangeResponse(T4.LoginResult.FailedComplexity, "Password does not meet complexity requirements")
                End If
            Else
                RaisePasswordChangeResponse(T4.LoginResult.ConnectionNotAvailable, "User is not currently logged in")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string when the password passes; any other text is treated by
    ''' ChangePassword as a failure.
    ''' </summary>
    Friend Function CheckPasswordComplexity(ByVal psUsername As String, ByVal psNewPassword As String) As String
        Return Password.CheckComplexity(psNewPassword, psUsername, Me.PwdComplexity)
    End Function

    Friend Function GetPasswordComplexityDescription() As System.Xml.XmlDocument
        Return Password.ComplexityDescription(Me.PwdComplexity, Me.PwdExpireDays, Me.PwdHistoryDays)
    End Function

    Friend Function GetPasswordComplexityDescriptionDisplay() As String
        Return Password.ComplexityDescriptionDisplay(Me.PwdComplexity, Me.PwdExpireDays, Me.PwdHistoryDays)
    End Function

    ''' <summary>
    ''' Only a logged-in non-master user can log off; the state changes and the logoff is reported
    ''' only if the host accepted the message, otherwise nothing happens.
    ''' </summary>
    Public Sub Logoff()
        If Not Me.mbMaster Then
            If Me.LoginResult = LoginResult.Success Then
                Dim loLogoff As New T4.Messages.MsgLoginResponse2
                loLogoff.UserID = Me.msUserID
                loLogoff.Result = LoginResult.UserLoggedOff
                If Me.Host.SendMessage(loLogoff) Then
                    Me.menLoginResult = LoginResult.UserLoggedOff
                    Me.RaiseLoginResponse(Me.menLoginResult)
                End If
            End If
        End If
    End Sub

End Class
