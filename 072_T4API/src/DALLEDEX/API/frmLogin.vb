' Runs a modal login dialog that builds a Host connection from a firm, username and password. It
' can then push the user through a password change, take a six-digit two-factor code, and
' optionally subscribe every account while showing progress. Display stores the caller's
' arguments, calls InitDialog to prefill fields from per-user registry values, and shows the form
' modally. It returns whatever Host is still held in moHost once the dialog ends. Host events that
' may arrive on another thread are marshalled with BeginInvoke to LoginSuccess,
' TwoFactorAuthenticate or LoginFailure, and meLoginMode decides what OK does next. tmrTimer acts
' as a connect timeout, and tmrAccountLoad watches the account subscriptions until they finish or
' stall.
Imports T4.API
Imports System.Globalization
Imports System.Configuration

Imports T4
Imports T4.Messages

Namespace Global.T4.API
''' <summary>
''' Callers obtain the connected Host only through Display; the form itself owns that Host until
''' Display hands it back.
''' </summary>
Friend Class frmLogin
    Inherits System.Windows.Forms.Form

#Region "   Class Level Declarations"

    ''' <summary>
    ''' Login sends firm, username and password to the short Host constructor. ChangePassword sends
    ''' the old and new password to the longer one. TwoFactorAuthentication makes OK submit the auth
    ''' code instead of calling Login.
    ''' </summary>
    Public Enum LoginMode
        Login = 0
        TwoFactorAuthentication = 1
        ChangePassword = 2
    End Enum

    ''' <summary>
    ''' Application name and license are passed unchanged into every Host constructor call made by
    ''' Login.
    ''' </summary>
    Private msAppName As String
    Private msAppLicense As String
    ''' <summary>
    ''' None means the user picks the server from cboServer. The value also chooses which registry
    ''' subkey the per-server firm, username and culture are read from and written to.
    ''' </summary>
    Private menServer As APIServerType
    ''' <summary>
    ''' Makes the focus placement in the Paint handler run once only, on the first paint.
    ''' </summary>
    Private mbFirstPaint As Boolean = True
    ''' <summary>
    ''' Cleared at the start of each connect or token attempt. The first failure handler to run sets
    ''' it, so ConnectFailed and LoginFailed show at most one message per attempt, for example when
    ''' the timeout fires after a failure reply was already shown.
    ''' </summary>
    Private mbFailed As Boolean = False
    ''' <summary>
    ''' When set, a successful login stays on screen to subscribe every account before the dialog
    ''' closes.
    ''' </summary>
    Private mblnSubscribeToAccounts As Boolean
    ''' <summary>
    ''' Incremented once per completed account subscription; drives the progress bar and the stall
    ''' check in tmrAccountLoad_Tick.
    ''' </summary>
    Private miAccountsLoadedCount As Integer
    ''' <summary>
    ''' Count seen on the previous tmrAccountLoad tick; compared with miAccountsLoadedCount to tell
    ''' progress from a stall.
    ''' </summary>
    Private miLastAccountsLoadedCount As Integer
    ''' <summary>
    ''' Number of consecutive account-load ticks with no new completion; reset to zero whenever the
    ''' count moves.
    ''' </summary>
    Private miAccountLoadPass As Integer
    ''' <summary>
    ''' Current dialog state; read by cmdOK_Click, Login, LoginSuccess, TwoFactorAuthenticate and
    ''' the two-factor email fallback handlers.
    ''' </summary>
    Private meLoginMode As LoginMode = LoginMode.Login
    ''' <summary>
    ''' Set by ProcessLogin once a login is accepted; while it is True, FormClosing leaves moHost
    ''' alive so Display can return it.
    ''' </summary>
    Private mblnProcessLogin As Boolean = False
    Private moInitCultureInfo As System.Globalization.CultureInfo
    ''' <summary>
    ''' Last two-factor response from the Host. The entered code is handed back through
    ''' SetTokenCode, and the email fallback calls SendTokenToEmail on it.
    ''' </summary>
    Private mo2FA As LoginResponseEventArgs

#End Region

#Region "   Constructors"

    ''' <summary>
    ''' After the designer builds the controls, ApplyCulture sets the localized texts (the culture
    ''' combo is still empty, so only the texts change). Fixed sizes and positions then override the
    ''' designer layout for the login, change-password and two-factor panels.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Added to display language name using current culture
        ApplyCulture()

        'SA-1366 remove the non-functional forgot password link
        llForgotPassword.Visible = False

        ' These coordinates place the panels so that only one of login, change-password or
        ' two-factor is shown at a time, each switched by Visible in the later handlers.
        Me.pnlLogin.Height = 136
        Me.pnl2FactorAuthentication.Location = New System.Drawing.Point(0, 317)
        Me.pnlChangePass.Location = New System.Drawing.Point(0, 180)
        pnlLogin.Size = New System.Drawing.Size(289, 147)
        lblLocks.Location = New System.Drawing.Point(5, 97)
        cboCultureName.Location = New Drawing.Point(104, 102)
        cmdCultureName.Location = New Drawing.Point(248, 102)

        Me.pnlChangePass.Height = 124
        Me.pnl2FactorAuthentication.Height = 140


        ' Reading the UI culture is wrapped so that any error is only traced and construction
        ' continues.
        Try
            moInitCultureInfo = System.Globalization.CultureInfo.CurrentUICulture ' SA-2012

        Catch ex As Exception
            Trace.WriteLine("frmLogin::New Error: " & ex.ToString, "Error")
        End Try


        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

#Region "   Properties"

    ''' <summary>
    ''' Declared WithEvents so the Notification and LoginResponse handlers attach automatically to
    ''' whichever Host is assigned. A new Host created in Login is therefore wired without explicit
    ''' AddHandler calls.
    ''' </summary>
    Private WithEvents moHost As Host

#End Region

#Region "   Methods"

#Region "   Public Methods"

    ''' <summary>
    ''' Blocks in ShowDialog until the form is hidden or closed, then returns the Host left in
    ''' moHost, or Nothing when no connection survived. The Host is Nothing after a timeout, a
    ''' constructor failure, or a close that disposed it.
    ''' </summary>
    Public Function Display(ByVal penServer As T4.APIServerType, ByVal psAppName As String, ByVal psAppLicense As String, ByVal pblnSubscribeToAccounts As Boolean, ByVal pbIncludeTestEnvironments As Boolean) As Host
        ' SA-1135 Moved from Form_Load because Windows 2000 would not show the caps lock setting until user clicked on form
        If IsKeyLocked(Keys.CapsLock) Then
            'added localization
            lblLocks.Text = ResourceManager.GetResourceString(Me.GetType(), "CapsLock on")
        Else
            lblLocks.Text = ""
        End If

        msAppName = psAppName
        msAppLicense = psAppLicense

        menServer = penServer
        mblnSubscribeToAccounts = pblnSubscribeToAccounts

        ' Prefilling must happen before ShowDialog, because InitDialog reads menServer to pick the
        ' registry subkey and sizes the form before it appears.
        InitDialog(psAppName, pbIncludeTestEnvironments)
        ' Hiding a modal form ends this call, so every Hide() in this class is what returns
        ' control to Display.
        ShowDialog()

        If moHost Is Nothing Then
            Display = Nothing

        Else
            Display = moHost
        End If

        ' Clearing the field after copying the result means the form no longer refers to the Host
        ' it handed to the caller.
        moHost = Nothing

    End Function

#End Region

#Region "   Private Methods"

    ''' <summary>
    ''' Without a fixed server, InitDialog restores the last server type from the common registry
    ''' key and offers Live and Simulated, plus Test and Mirror when requested. It selects the
    ''' restored server or else the first entry. With a fixed server, the server panel is hidden and
    ''' the form shrinks by its height. It then resets to login mode, prefills firm and username for
    ''' menServer, and sets up the culture combo.
    ''' </summary>
    Private Sub InitDialog(ByVal psAppName As String, ByVal pbIncludeTestEnvironments As Boolean)

        Dim penLastLoginServerType As APIServerType

        ' Base size for the full dialog; the server panel height is subtracted from it below when
        ' that panel is hidden.
        Size = New Size(354, 306)

        'added localization
        Text = ResourceManager.GetResourceString(Me.GetType(), "Login")
        fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please enter your username and password")

        If menServer = APIServerType.None Then
            ' menServer is updated before the registry reads further down, so the firm and
            ' username shown belong to the server last used.
            penLastLoginServerType = GetLastServerType()

            If penLastLoginServerType <> APIServerType.None Then
                menServer = penLastLoginServerType
            End If

            cboServer.Items.Add(APIServerType.Live.ToString)
            cboServer.Items.Add(APIServerType.Simulated.ToString)

            ' Test and Mirror entries are added only on request, so by default the combo holds
            ' just two items.
            If pbIncludeTestEnvironments Then

                cboServer.Items.Add(APIServerType.Test.ToString)
                cboServer.Items.Add(APIServerType.Mirror.ToString)

            End If

            If menServer <> APIServerType.None Then
                cboServer.SelectedItem = menServer.ToString

                ' A restored server means a previous login, so focus starts at the firm box rather
                ' than the server combo.
                txtFirm.Focus()

            Else
                ' With nothing stored, the first entry, Live, is preselected.
                cboServer.SelectedIndex = 0
            End If

        Else
            pnlServer.Visible = False
            ' Removing the hidden panel's height keeps the remaining controls from leaving an
            ' empty gap.
            Height = Height - pnlServer.Height

        End If

        ' Every display starts in plain login mode with the change-password and two-factor panels
        ' hidden, whatever state a previous failure left.
        pnlLogin.Visible = True
        meLoginMode = LoginMode.Login
        pnlChangePass.Visible = False
        pnl2FactorAuthentication.Visible = False

        ' Both values come back empty when the subkey or value is missing, since the getters
        ' swallow all errors.
        txtFirm.Text = Trim(GetLastFirm())

        txtUsername.Text = Trim(GetLastUsername())

        ' The combo is sorted and filled with the supported cultures. It becomes visible only when
        ' the saved culture differs from the current UI culture and matches an item. Selecting
        ' that item fires SelectedIndexChanged, which applies the culture through ApplyCulture.
        Try
            cboCultureName.Sorted = True
            cboCultureName.Items.AddRange(ResourceManager.GetSupportedCultures())
            Dim sCurrentCultureName As String = GetLastCultureName()

            If System.Globalization.CultureInfo.CurrentUICulture.Name <> sCurrentCultureName Then
                For Each loItem As CultureItem In cboCultureName.Items
                    If sCurrentCultureName = loItem.Name Then
                        cboCultureName.SelectedItem = loItem
                        cboCultureName.Visible = True
                        Exit For
                    End If
                Next loItem
            End If

        Catch ex As Exception
            Trace.WriteLine("frmLogin::InitDialog Culture Error: " & ex.ToString, "Error")
        End Try

        ' The password is never prefilled; each display requires it to be typed again.
        txtPassword.Text = ""

    End Sub

    ''' <summary>
    ''' Unless a login was accepted, closing stops the connect timeout and disposes any half-built
    ''' Host. This keeps a connection in progress from outliving the dialog.
    ''' </summary>
    Private Sub frmLogin_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If mblnProcessLogin = False Then
            tmrTimer.Stop()

            Cursor = Cursors.Default

            If moHost IsNot Nothing Then
                moHost.Dispose()
                moHost = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Refreshes the caps lock hint on every key press so it follows the toggle while the user
    ''' types.
    ''' </summary>
    Private Sub frmLogin_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If IsKeyLocked(Keys.CapsLock) Then
            'added localization
            lblLocks.Text = ResourceManager.GetResourceString(Me.GetType(), "CapsLock on")
        Else
            lblLocks.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' On the first paint only, focus goes to the first empty box among firm and username, or to
    ''' the password when both are filled. A returning user can then type the password straight
    ''' away.
    ''' </summary>
    Private Sub frmLogin_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        If mbFirstPaint Then
            mbFirstPaint = False

            If txtFirm.Text <> "" Then
                If txtUsername.Text <> "" Then
                    txtPassword.Focus()

                Else
                    txtUsername.Focus()
                End If

            Else
                txtFirm.Focus()

            End If
        End If

    End Sub

#End Region

#Region "   User Actions"

    ''' <summary>
    ''' In two-factor mode OK submits the code; in login and change-password modes it runs the same
    ''' Login routine, which branches on the mode itself.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click

        If meLoginMode = LoginMode.TwoFactorAuthentication Then
            SendTwoFactorAuthenticationToken()
        Else
            Login()
        End If

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        ' Hides without disposing; whether the Host survives depends on FormClosing and
        ' mblnProcessLogin.
        Hide()
    End Sub

    ''' <summary>
    ''' Only shown after a successful login whose password expires soon, so skipping continues with
    ''' the Host that is already connected and leaves the password unchanged.
    ''' </summary>
    Private Sub cmdSkip_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSkip.Click

        ProcessLogin()

    End Sub

    ''' <summary>
    ''' Enter in the login password box or either new password box starts Login. Enter in the
    ''' current-password box has no handler here and does nothing.
    ''' </summary>
    Private Sub Password_KeyPress(ByVal sender As Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtPassword.KeyPress, txtNewPass.KeyPress, txtNewPass2.KeyPress

        If eventArgs.KeyChar = ChrW(13) Then
            Login()
        End If

    End Sub

#End Region

#Region "   Host Interaction"

    Private Delegate Sub OnNotificationDelegate(ByVal psText As String)

    ''' <summary>
    ''' Only important notifications that name neither an exchange nor a market are shown. They are
    ''' posted to the UI thread when the window handle exists, otherwise shown directly.
    ''' </summary>
    Private Sub moHost_Notification(ByVal e As NotificationEventArgs) Handles moHost.Notification

        ' Notification runs in T4HostThread in the context of the Login class. 
        ' It may change trading states and the underlying libraries are not tolerant of that. 
        ' Since it is for display only we don't care - so we ignore locks here to prevent deadlocks. 

        If e.Important Then
            If (e.Exchange Is Nothing) AndAlso (e.Market Is Nothing) Then
                If IsHandleCreated Then
                    BeginInvoke(New OnNotificationDelegate(AddressOf OnNotification), e.Text)
                Else
                    OnNotification(e.Text)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' TopMost is cleared first so the system-modal message box is not kept behind the
    ''' always-on-top login form.
    ''' </summary>
    Private Sub OnNotification(ByVal psText As String)

        TopMost = False

        MsgBox(psText, MsgBoxStyle.Critical Or MsgBoxStyle.Exclamation Or MsgBoxStyle.SystemModal, ResourceManager.GetResourceString(Me.GetType(), "Notification"))

    End Sub

#End Region

#Region "   Login"

    ''' <summary>
    ''' Lets BeginInvoke pass the LoginResult to LoginFailure on the UI thread.
    ''' </summary>
    Private Delegate Sub LoginFailureDelegate(ByVal penReason As T4.LoginResult)

    ''' <summary>
    ''' Dispatches by result: Success goes to LoginSuccess, TwoFactorAuthenticationRequired to
    ''' TwoFactorAuthenticate, and anything else to LoginFailure. Each is posted to the UI thread
    ''' when the handle exists. A two-factor request of type NoOp changes nothing on screen, and the
    ''' connect timeout keeps running.
    ''' </summary>
    Private Sub moHost_LoginReponse(ByVal e As LoginResponseEventArgs) Handles moHost.LoginResponse

        If e.Result = LoginResult.Success Then
            If IsHandleCreated Then
                BeginInvoke(New MethodInvoker(AddressOf LoginSuccess))
            Else
                LoginSuccess()
            End If

        ElseIf e.Result = LoginResult.TwoFactorAuthenticationRequired Then
            If IsHandleCreated Then
                If e.TokenRequestType <> TwoFactorTokenRequestType.NoOp Then
                    ' The lambda captures e so the same response object reaches
                    ' TwoFactorAuthenticate and is later stored in mo2FA.
                    BeginInvoke(New MethodInvoker(Sub() TwoFactorAuthenticate(e)))
                End If
            Else
                If e.TokenRequestType <> TwoFactorTokenRequestType.NoOp Then
                    TwoFactorAuthenticate(e)
                End If
            End If
        Else
            If IsHandleCreated Then
                BeginInvoke(New LoginFailureDelegate(AddressOf LoginFailure), e.Result)
            Else
                LoginFailure(e.Result)
            End If
        End If

    End Sub

    ''' <summary>
    ''' WrongVersion cannot be fixed from this dialog, so it stops the timeout, shows the message
    ''' and hides the form. Every other result goes to LoginFailed, which keeps the dialog open for
    ''' another try.
    ''' </summary>
    Private Sub LoginFailure(ByVal penReason As LoginResult)
        Select Case penReason
            Case LoginResult.WrongVersion
                tmrTimer.Stop()

                Cursor = Cursors.Default

                MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Login failed due to an incorrect version of the software, please install the latest version"), MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Critical Or MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Incorrect Version"))
                Hide()
            Case Else
                LoginFailed(penReason)
        End Select
    End Sub

    ''' <summary>
    ''' Stops the timeout and saves username, firm, server type and chosen culture for the next
    ''' display. It then works out the whole days until the password expires. With an expiry date
    ''' set and 7 or fewer days left, it switches to an optional password change; otherwise it
    ''' finishes through ProcessLogin.
    ''' </summary>
    Private Sub LoginSuccess()

        tmrTimer.Stop()

        Try
            ' Values are taken from the Host rather than the text boxes, so the stored firm and
            ' username are those the connection actually used.
            SaveUsername(moHost.MasterUser.Username)
            SaveFirm(moHost.Firm)
            SaveLastServerType(moHost.Server)
            If cboCultureName.SelectedItem IsNot Nothing Then
                Dim loItem As CultureItem = DirectCast(cboCultureName.SelectedItem, CultureItem)
                ' The culture is saved only when the combo has a selection; otherwise the previous
                ' saved culture is kept.
                SaveLastCultureName(loItem.Name)

            End If

        Catch ex As Exception
            Trace.WriteLine("frmLogin::LoginSuccess Error: " & ex.ToString, "Error")
        End Try

        Cursor = Cursors.Default

        ' Days is truncated, so adding 1 rounds a partial day up. With 3 days 5 hours left, Days
        ' is 3 and the result is 4, which prompts. With 7 days 1 hour left, the result is 8, which
        ' does not.
        Dim lnDaysRemaining As Integer = (moHost.Users(moHost.MasterUser.Username).PwdExpiresAt - HighResolutionDateTime.Now).Days + 1

        ' A success reached from change-password mode means the password change just went through,
        ' so the user is told before anything else.
        If meLoginMode = LoginMode.ChangePassword Then
            MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Your password has been changed") & ".", MsgBoxStyle.Information, ResourceManager.GetResourceString(Me.GetType(), "Password Changed"))
        End If

        ' Ticks greater than zero excludes a default, unset expiry date, which would otherwise
        ' give a huge negative day count and always prompt.
        If moHost.Users(moHost.MasterUser.Username).PwdExpiresAt.Ticks > 0 AndAlso lnDaysRemaining <= 7 Then
            'SA-1748
            Dim lsPrompt As String
            Dim lsTitle As String = ResourceManager.GetResourceString(Me.GetType(), "Change Password")

            lsPrompt = ResourceManager.GetResourceString(Me.GetType(), "Your current password will expire in") & String.Format(" {0} ", lnDaysRemaining) & ResourceManager.GetResourceString(Me.GetType(), "days") & "."

            txtOldPass.Text = ""
            txtNewPass.Text = ""
            txtNewPass2.Text = ""

            fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please enter a new password")

            pnlLogin.Visible = False
            pnlChangePass.Visible = True
            meLoginMode = LoginMode.ChangePassword
            ' Skip is offered here because the login already succeeded. Pressing OK instead runs
            ' Login in change-password mode, which disposes this Host and connects again with the
            ' old and new passwords.
            cmdSkip.Visible = True

            Dim loFocus As Control = txtOldPass

            ' Sending the panels to the back and the Skip button to the front keeps Skip clickable
            ' above the change-password panel.
            pnlLogin.SendToBack()
            pnlChangePass.SendToBack()
            pnlServer.SendToBack()

            cmdSkip.BringToFront()

            fraProgress.Visible = False
            fraPrompt.Visible = True

            cmdOK.Enabled = True

            pnlPrompt.ResumeLayout()
            ResumeLayout()

            If lsPrompt <> "" Then
                TopMost = False
                MsgBox(lsPrompt, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Critical Or MsgBoxStyle.Exclamation, lsTitle)
                TopMost = True
            End If

            If loFocus IsNot Nothing Then
                loFocus.Select()
            End If

        Else
            ' With no expiry warning due, the accepted login goes straight on to account
            ' subscription or closing.
            ProcessLogin()

        End If

    End Sub

    ''' <summary>
    ''' Builds a localized message that names the firm's web address from the Host, with TopMost
    ''' cleared around the box so it is not hidden behind the form.
    ''' </summary>
    Private Sub WarnTwoFactorNotConfigured()
        Dim lsTitle As String = ResourceManager.GetResourceString(Me.GetType(), "Two-Factor Authentication Not Set Up")
        Dim lsPrompt As String = ResourceManager.GetResourceString(Me.GetType(), "DALLEDEX now supports two-factor authentication.") & vbCrLf & vbCrLf & ResourceManager.GetResourceString(Me.GetType(), "Please login to") & String.Format(" {0} ", moHost.FirmURL) & ResourceManager.GetResourceString(Me.GetType(), "and complete the user security setup.")
        TopMost = False
        MsgBox(lsPrompt, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Critical Or MsgBoxStyle.Exclamation, lsTitle)
        TopMost = True
    End Sub

    ''' <summary>
    ''' Stops the timeout and, if the code request followed a password change, first confirms that
    ''' change. It then swaps in the two-factor panel with a prompt that depends on the request
    ''' type. It stores e for the later SetTokenCode call and switches OK to code submission.
    ''' </summary>
    Private Sub TwoFactorAuthenticate(ByVal e As LoginResponseEventArgs)

        tmrTimer.Stop()

        Cursor = Cursors.Default

        If meLoginMode = LoginMode.ChangePassword Then
            TopMost = False
            MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Your password has been changed") & ".", MsgBoxStyle.Information, ResourceManager.GetResourceString(Me.GetType(), "Password Changed"))
            TopMost = True
        End If

        fraProgress.Visible = False
        fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Authentication Code")
        ' Both fallback controls start hidden; they appear only for an expired token or after the
        ' SMS wait in tmr2FA_Tick.
        llSend2FAViaEmail.Visible = False
        lbl2FANotReceived.Visible = False

        ' An Initial request gets a neutral left-aligned prompt naming SMS, email or an
        ' unspecified channel. RetryInvalid and RetryExpired get a red centred warning instead.
        If e.TokenRequestType = TwoFactorTokenRequestType.Initial Then
            lblDelivery.ForeColor = Color.Black
            lblDelivery.TextAlign = ContentAlignment.MiddleLeft
            If e.TokenDeliveryMethod = TwoFactorAuthTokenDeliveryMethod.SMS Then
                lblDelivery.Text = ResourceManager.GetResourceString(Me.GetType(), "Enter the 6-digit authorization code sent to your mobile phone.")
            ElseIf e.TokenDeliveryMethod = TwoFactorAuthTokenDeliveryMethod.EMail Then
                lblDelivery.Text = ResourceManager.GetResourceString(Me.GetType(), "Enter the 6-digit authorization code sent to your email.")
            Else
                lblDelivery.Text = ResourceManager.GetResourceString(Me.GetType(), "Enter the 6-digit authorization code sent to you.")
            End If
        ElseIf e.TokenRequestType = TwoFactorTokenRequestType.RetryInvalid Then
            lblDelivery.ForeColor = Color.Red
            lblDelivery.TextAlign = ContentAlignment.MiddleCenter
            lblDelivery.Text = ResourceManager.GetResourceString(Me.GetType(), "Token was invalid. Please try again.")
        ElseIf e.TokenRequestType = TwoFactorTokenRequestType.RetryExpired Then
            lblDelivery.ForeColor = Color.Red
            lblDelivery.TextAlign = ContentAlignment.MiddleCenter
            lblDelivery.Text = ResourceManager.GetResourceString(Me.GetType(), "Token was expired. Click below to send a new token.")
            ' For an expired token the send-to-email link appears at once, but clicking it only
            ' sends an email when the delivery method was SMS.
            llSend2FAViaEmail.Visible = True
        End If

        pnlLogin.Visible = False
        pnlChangePass.Visible = False
        fraProgress.Visible = False
        fraPrompt.Visible = True
        pnl2FactorAuthentication.Visible = True

        pnlPrompt.ResumeLayout()
        ResumeLayout()

        ' From now on OK calls SendTwoFactorAuthenticationToken instead of Login.
        meLoginMode = LoginMode.TwoFactorAuthentication

        mo2FA = e

        txtAuthCode.Text = ""
        txtAuthCode.Focus()

        If e.TokenDeliveryMethod = TwoFactorAuthTokenDeliveryMethod.SMS Then
            ' 25000 ms is 25 seconds; if no code has been entered by then, tmr2FA_Tick offers the
            ' email fallback.
            tmr2FA.Interval = 25000
            tmr2FA.Start()
        End If

        cmdOK.Enabled = True

    End Sub

    ''' <summary>
    ''' Marks the login as accepted so FormClosing keeps the Host. With account subscription
    ''' requested, the form stays open and tmrAccountLoad_Tick hides it later; otherwise it hides
    ''' now. With no Host nothing happens and the dialog stays.
    ''' </summary>
    Private Sub ProcessLogin()

        mblnProcessLogin = True

        If moHost IsNot Nothing Then
            If mblnSubscribeToAccounts Then
                SubscribeAccounts()
            Else
                Hide()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reached from the connect timeout. It stops the timer and, for the first failure of the
    ''' attempt only, returns to the prompt frame and shows the message. It leaves the current mode
    ''' unchanged and puts focus on the username box.
    ''' </summary>
    Private Sub ConnectFailed(ByVal psPrompt As String)

        tmrTimer.Stop()

        Cursor = Cursors.Default

        If mbFailed = False Then
            mbFailed = True

            SuspendLayout()
            pnlPrompt.SuspendLayout()

            pnlLogin.SendToBack()
            pnlChangePass.SendToBack()
            pnlServer.SendToBack()

            fraProgress.Visible = False
            fraPrompt.Visible = True

            cmdOK.Enabled = True

            pnlPrompt.ResumeLayout()
            ResumeLayout()

            ' TopMost is turned off only while the message box is up, so the box is not buried
            ' under the form, and is restored afterwards.
            TopMost = False
            MsgBox(psPrompt, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Critical Or MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Login Failed"))
            TopMost = True
            txtUsername.Select()
        End If

    End Sub

    ''' <summary>
    ''' For the first failure of an attempt, LoginFailed chooses a title, message, panel, mode and
    ''' focus control based on the reason. A shared tail then restores the prompt frame and shows
    ''' the message. Password-related reasons open change-password mode with Skip hidden, because no
    ''' working session exists to skip to. All other reasons return to login mode with the password
    ''' cleared.
    ''' </summary>
    Private Sub LoginFailed(ByVal penReason As LoginResult)

        tmrTimer.Stop()

        Cursor = Cursors.Default

        If mbFailed = False Then
            mbFailed = True

            SuspendLayout()
            pnlPrompt.SuspendLayout()

            Dim lsPrompt As String
            Dim lsTitle As String
            Dim loFocus As Control


            Select Case penReason

                ' An expired password cannot be used, so all three password boxes are cleared and
                ' the user must set a new one before logging in.
                Case LoginResult.UserPasswordExpired
                    lsTitle = ResourceManager.GetResourceString(Me.GetType(), "Password Expired")
                    lsPrompt = ResourceManager.GetResourceString(Me.GetType(), "Your current password has expired") & "."

                    txtOldPass.Text = ""
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""

                    fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please enter a new password")

                    pnlLogin.Visible = False
                    pnlChangePass.Visible = True
                    meLoginMode = LoginMode.ChangePassword
                    cmdSkip.Visible = False

                    loFocus = txtOldPass

                ' Here the current password was accepted, so only the new password boxes are
                ' cleared and focus goes to the first one.
                Case LoginResult.ChangePasswordReUsesPassword
                    lsTitle = ResourceManager.GetResourceString(Me.GetType(), "Password Change Failed")

                    lsPrompt = ResourceManager.GetResourceString(Me.GetType(), "The new password you have entered has already been used") & "."

                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""

                    fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please enter a new password")

                    pnlLogin.Visible = False
                    pnlChangePass.Visible = True
                    meLoginMode = LoginMode.ChangePassword
                    cmdSkip.Visible = False

                    loFocus = txtNewPass

                Case LoginResult.ChangePasswordFailed
                    lsTitle = ResourceManager.GetResourceString(Me.GetType(), "Password Change Failed")

                    ' The complexity check is run again on the rejected password so the message
                    ' can name the rule it broke. An empty result means the new password met the
                    ' rules, so the current password is blamed instead.
                    lsPrompt = moHost.MasterUser.CheckPasswordComplexity(Trim(txtUsername.Text), Trim(txtNewPass.Text))

                    If lsPrompt = "" Then
                        lsPrompt = ResourceManager.GetResourceString(Me.GetType(), "Be sure you have specified the correct current password") & "."
                    End If

                    txtOldPass.Text = ""
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""

                    fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please enter a new password")

                    pnlLogin.Visible = False
                    pnlChangePass.Visible = True
                    meLoginMode = LoginMode.ChangePassword
                    cmdSkip.Visible = False

                    loFocus = txtOldPass

                ' A locked account cannot be fixed from this dialog; the form goes back to login
                ' mode with only the password cleared.
                Case LoginResult.UserAccountIsLocked
                    lsPrompt = ResourceManager.GetResourceString(Me.GetType(), "You have been locked out because of too many failed login attempts. Please contact your administrator to have them reset your user.")
                    lsTitle = ResourceManager.GetResourceString(Me.GetType(), "Login Failed")

                    fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please enter your username and password")

                    pnlChangePass.Visible = False
                    pnlLogin.Visible = True
                    meLoginMode = LoginMode.Login
                    cmdSkip.Visible = False

                    txtPassword.Text = ""
                    loFocus = txtPassword

                ' The message appends the firm's web address from the Host, telling the user where
                ' to complete the required step.
                Case LoginResult.UserMustAcceptLegalAgreement
                    lsPrompt = ResourceManager.GetResourceString(Me.GetType(), "Login Failed") & " (" & penReason.ToString & "). " & ResourceManager.GetResourceString(Me.GetType(), "Please login to") & String.Format(" {0} ", moHost.FirmURL) & ResourceManager.GetResourceString(Me.GetType(), "and complete the market data setup page.")
                    lsTitle = ResourceManager.GetResourceString(Me.GetType(), "Login Failed")

                    fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please enter your username and password")

                    pnlChangePass.Visible = False
                    pnlLogin.Visible = True
                    meLoginMode = LoginMode.Login
                    cmdSkip.Visible = False

                    txtPassword.Text = ""
                    loFocus = txtPassword

                Case LoginResult.UserMustEnableTwoFactorAuthentication

                    lsPrompt = ResourceManager.GetResourceString(Me.GetType(), "Login Failed") & " (" & penReason.ToString & "). " & ResourceManager.GetResourceString(Me.GetType(), "Please login to") & String.Format(" {0} ", moHost.FirmURL) & ResourceManager.GetResourceString(Me.GetType(), "and complete the security setup to configure your two-factor authentication.")
                    lsTitle = ResourceManager.GetResourceString(Me.GetType(), "Login Failed")

                    fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please enter your username and password")

                    pnlChangePass.Visible = False
                    pnlLogin.Visible = True
                    meLoginMode = LoginMode.Login
                    cmdSkip.Visible = False

                    txtPassword.Text = ""
                    loFocus = txtPassword

                Case Else

                    lsPrompt = ResourceManager.GetResourceString(Me.GetType(), "Login Failed") & " (" & penReason.ToString & "). " & ResourceManager.GetResourceString(Me.GetType(), "Please check that you have entered the correct username and password.")

                    lsTitle = ResourceManager.GetResourceString(Me.GetType(), "Login Failed")
                    ' A failed two-factor code gets its own message instead of the generic
                    ' username-and-password hint.
                    If penReason = LoginResult.TwoFactorAuthenticationFailed Then
                        lsPrompt = ResourceManager.GetResourceString(Me.GetType(), "Login Failed") & " (" & penReason.ToString & "). " & ResourceManager.GetResourceString(Me.GetType(), "Two-factor authentication failed.")
                    Else
                        lsPrompt = ResourceManager.GetResourceString(Me.GetType(), "Login Failed") & " (" & penReason.ToString & "). " & ResourceManager.GetResourceString(Me.GetType(), "Please check that you have entered the correct username and password.")
                    End If

                    fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please enter your username and password")

                    pnlChangePass.Visible = False
                    pnlLogin.Visible = True
                    meLoginMode = LoginMode.Login

                    cmdSkip.Visible = False

                    txtPassword.Text = ""
                    loFocus = txtPassword

            End Select

            ' Common to every reason: restack the panels, swap the progress frame back to the
            ' prompt frame and re-enable OK for another attempt.
            pnlLogin.SendToBack()
            pnlChangePass.SendToBack()
            pnlServer.SendToBack()

            fraProgress.Visible = False
            fraPrompt.Visible = True

            cmdOK.Enabled = True

            pnlPrompt.ResumeLayout()
            ResumeLayout()

            ' TopMost is cleared around the box so the message is not hidden, then focus goes to
            ' the control the chosen case picked.
            If lsPrompt <> "" Then
                TopMost = False
                MsgBox(lsPrompt, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Critical Or MsgBoxStyle.Exclamation, lsTitle)
                TopMost = True
            End If

            If loFocus IsNot Nothing Then
                loFocus.Select()
            End If
        End If

    End Sub

#End Region

#Region "   Account Event Handling"

    '' Account event handling to get the accounts to show up in the trade drop downs in the TSE handled here 
    Private Sub OnAccountComplete(ByVal e As AccountCompleteEventArgs)

        ' Called once per account subscription that completes, possibly off the UI thread. It
        ' posts to AccountComplete when the handle exists, so the progress controls are only
        ' touched on the UI thread.
        If IsHandleCreated Then
            BeginInvoke(New OnAccountComplete(AddressOf AccountComplete), e)
        Else
            AccountComplete(e)
        End If

    End Sub

    ''' <summary>
    ''' Counts the completed account and moves the progress bar, clamped to Maximum, which
    ''' SubscribeAccounts set to the account count. With 5 accounts, a sixth callback leaves the bar
    ''' at 5 while the label reads 6 of 5.
    ''' </summary>
    Private Sub AccountComplete(ByVal e As AccountCompleteEventArgs)
        Try
            If mblnSubscribeToAccounts Then
                ' Account event handling to get the accounts to show up in the trade drop downs in the TSE handled here 
                ' Subscribe to Accounts call is handled here to show the Account load progress bar
                miAccountsLoadedCount += 1
                prgProgress.Value = Math.Min(miAccountsLoadedCount, prgProgress.Maximum)
                lblProgress.Text = String.Format(ResourceManager.GetResourceString(Me.GetType(), "Loading Account Data") & "... {0} of {1}", miAccountsLoadedCount, moHost.Accounts.Count)
                ' Refresh forces the label to repaint immediately rather than waiting for the next
                ' paint cycle.
                lblProgress.Refresh()
            End If

        Catch ex As Exception
            Trace.WriteLine("frmLogin::AccountComplete Error: " & ex.ToString, "Error")
        End Try

    End Sub

#End Region


#Region "   Registry Facilities"

    ''' <summary>
    ''' Reads LastUser from the subkey for menServer. When menServer is None, or the subkey is
    ''' missing, loAPIKey stays Nothing and GetValue throws. The catch turns that into an empty
    ''' string.
    ''' </summary>
    Private Function GetLastUsername() As String

        Try
            Dim loRootKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
            Dim loAPIKey As Microsoft.Win32.RegistryKey

            loAPIKey = Nothing

            Select Case menServer
                Case APIServerType.Live
                    loAPIKey = loRootKey.OpenSubKey(gcsRegLiveKeyPath)

                Case APIServerType.Simulated
                    loAPIKey = loRootKey.OpenSubKey(gcsRegSimKeyPath)

                Case APIServerType.Test
                    loAPIKey = loRootKey.OpenSubKey(gcsRegTestKeyPath)

                Case APIServerType.Mirror
                    loAPIKey = loRootKey.OpenSubKey(gcsRegMirrorKeyPath)

            End Select

            Dim lsValue As String = CStr(loAPIKey.GetValue("LastUser", ""))
            loAPIKey.Close()
            Return lsValue

        Catch
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Opens the per-server subkey for writing and creates it when missing, then stores LastUser.
    ''' When menServer is None no key is chosen, SetValue throws, and the error is swallowed, so
    ''' nothing is saved.
    ''' </summary>
    Private Sub SaveUsername(ByVal psUsername As String)

        Try
            Dim loRootKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
            Dim loAPIKey As Microsoft.Win32.RegistryKey

            ' The common key is open for write access. If no common key exists, then
            ' one will be created
            loAPIKey = Nothing

            Select Case menServer
                Case APIServerType.Live
                    loAPIKey = loRootKey.OpenSubKey(gcsRegLiveKeyPath, True)

                Case APIServerType.Simulated
                    loAPIKey = loRootKey.OpenSubKey(gcsRegSimKeyPath, True)

                Case APIServerType.Test
                    loAPIKey = loRootKey.OpenSubKey(gcsRegTestKeyPath, True)

                Case APIServerType.Mirror
                    loAPIKey = loRootKey.OpenSubKey(gcsRegMirrorKeyPath, True)

            End Select

            If loAPIKey Is Nothing Then
                Select Case menServer
                    Case APIServerType.Live
                        loAPIKey = loRootKey.CreateSubKey(gcsRegLiveKeyPath)

                    Case APIServerType.Simulated
                        loAPIKey = loRootKey.CreateSubKey(gcsRegSimKeyPath)

                    Case APIServerType.Test
                        loAPIKey = loRootKey.CreateSubKey(gcsRegTestKeyPath)

                    Case APIServerType.Mirror
                        loAPIKey = loRootKey.CreateSubKey(gcsRegMirrorKeyPath)

                End Select
            End If

            loAPIKey.SetValue("LastUser", psUsername)
            loAPIKey.Close()

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Same lookup as GetLastUsername for LastCultureName, trimmed so stray spaces cannot stop the
    ''' match against culture item names in InitDialog.
    ''' </summary>
    Private Function GetLastCultureName() As String

        Try
            Dim loRootKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
            Dim loAPIKey As Microsoft.Win32.RegistryKey

            loAPIKey = Nothing

            Select Case menServer
                Case APIServerType.Live
                    loAPIKey = loRootKey.OpenSubKey(gcsRegLiveKeyPath)

                Case APIServerType.Simulated
                    loAPIKey = loRootKey.OpenSubKey(gcsRegSimKeyPath)

                Case APIServerType.Test
                    loAPIKey = loRootKey.OpenSubKey(gcsRegTestKeyPath)

                Case APIServerType.Mirror
                    loAPIKey = loRootKey.OpenSubKey(gcsRegMirrorKeyPath)

            End Select

            Dim lsValue As String = Trim(CStr(loAPIKey.GetValue("LastCultureName", "")))
            loAPIKey.Close()
            Return lsValue

        Catch
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Stores the chosen culture name in the per-server subkey, creating the subkey if needed; any
    ''' failure is silently ignored.
    ''' </summary>
    Private Sub SaveLastCultureName(ByVal psLanguage As String)

        Try
            Dim loRootKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
            Dim loAPIKey As Microsoft.Win32.RegistryKey

            ' The common key is open for write access. If no common key exists, then
            ' one will be created
            loAPIKey = Nothing

            Select Case menServer
                Case APIServerType.Live
                    loAPIKey = loRootKey.OpenSubKey(gcsRegLiveKeyPath, True)

                Case APIServerType.Simulated
                    loAPIKey = loRootKey.OpenSubKey(gcsRegSimKeyPath, True)

                Case APIServerType.Test
                    loAPIKey = loRootKey.OpenSubKey(gcsRegTestKeyPath, True)

                Case APIServerType.Mirror
                    loAPIKey = loRootKey.OpenSubKey(gcsRegMirrorKeyPath, True)

            End Select

            If loAPIKey Is Nothing Then
                Select Case menServer
                    Case APIServerType.Live
                        loAPIKey = loRootKey.CreateSubKey(gcsRegLiveKeyPath)

                    Case APIServerType.Simulated
                        loAPIKey = loRootKey.CreateSubKey(gcsRegSimKeyPath)

                    Case APIServerType.Test
                        loAPIKey = loRootKey.CreateSubKey(gcsRegTestKeyPath)

                    Case APIServerType.Mirror
                        loAPIKey = loRootKey.CreateSubKey(gcsRegMirrorKeyPath)

                End Select
            End If

            loAPIKey.SetValue("LastCultureName", psLanguage)
            loAPIKey.Close()

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the per-server values, the last server type lives in the common key, since it must be
    ''' known before a per-server subkey can be picked. A stored name such as Simulated parses to
    ''' that member; an empty or unknown value, a missing key, or any error gives None.
    ''' </summary>
    Private Function GetLastServerType() As APIServerType

        Dim loServerType As APIServerType = APIServerType.None

        Try
            Dim loRootKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser

            Dim loAPIKey As Microsoft.Win32.RegistryKey = loRootKey.OpenSubKey(gcsRegCommonKeyPath)

            If System.Enum.TryParse(CStr(loAPIKey.GetValue("LastServerType", "")), loServerType) = False Then
                loServerType = APIServerType.None
            End If
            loAPIKey.Close()

            Return loServerType

        Catch
            loServerType = APIServerType.None
            Return loServerType

        End Try

    End Function

    ''' <summary>
    ''' Writes the enum member name, the same form GetLastServerType parses back, into the common
    ''' key, creating it when absent.
    ''' </summary>
    Private Sub SaveLastServerType(ByVal peServerType As APIServerType)

        Try
            Dim loRootKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
            Dim loAPIKey As Microsoft.Win32.RegistryKey

            ' The common key is open for write access. If no common key exists, then
            ' one will be created

            loAPIKey = loRootKey.OpenSubKey(gcsRegCommonKeyPath, True)

            If loAPIKey Is Nothing Then
                loAPIKey = loRootKey.CreateSubKey(gcsRegCommonKeyPath)

            End If

            loAPIKey.SetValue("LastServerType", peServerType.ToString)
            loAPIKey.Close()

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Reads LastFirm for menServer; a missing key or a None server gives an empty string through
    ''' the catch.
    ''' </summary>
    Private Function GetLastFirm() As String

        Try
            Dim loRootKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
            Dim loAPIKey As Microsoft.Win32.RegistryKey

            loAPIKey = Nothing

            Select Case menServer
                Case APIServerType.Live
                    loAPIKey = loRootKey.OpenSubKey(gcsRegLiveKeyPath)

                Case APIServerType.Simulated
                    loAPIKey = loRootKey.OpenSubKey(gcsRegSimKeyPath)

                Case APIServerType.Test
                    loAPIKey = loRootKey.OpenSubKey(gcsRegTestKeyPath)

                Case APIServerType.Mirror
                    loAPIKey = loRootKey.OpenSubKey(gcsRegMirrorKeyPath)

            End Select

            Dim lsValue As String = CStr(loAPIKey.GetValue("LastFirm", ""))
            loAPIKey.Close()
            Return lsValue

        Catch
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Stores LastFirm in the per-server subkey, creating it on first use; errors are swallowed
    ''' like the other savers.
    ''' </summary>
    Private Sub SaveFirm(ByVal psFirm As String)

        Try
            Dim loRootKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
            Dim loAPIKey As Microsoft.Win32.RegistryKey

            ' The common key is open for write access. If no common key exists, then
            ' one will be created
            loAPIKey = Nothing

            Select Case menServer
                Case APIServerType.Live
                    loAPIKey = loRootKey.OpenSubKey(gcsRegLiveKeyPath, True)

                Case APIServerType.Simulated
                    loAPIKey = loRootKey.OpenSubKey(gcsRegSimKeyPath, True)

                Case APIServerType.Test
                    loAPIKey = loRootKey.OpenSubKey(gcsRegTestKeyPath, True)

                Case APIServerType.Mirror
                    loAPIKey = loRootKey.OpenSubKey(gcsRegMirrorKeyPath, True)

            End Select

            If loAPIKey Is Nothing Then
                Select Case menServer
                    Case APIServerType.Live
                        loAPIKey = loRootKey.CreateSubKey(gcsRegLiveKeyPath)

                    Case APIServerType.Simulated
                        loAPIKey = loRootKey.CreateSubKey(gcsRegSimKeyPath)

                    Case APIServerType.Test
                        loAPIKey = loRootKey.CreateSubKey(gcsRegTestKeyPath)

                    Case APIServerType.Mirror
                        loAPIKey = loRootKey.CreateSubKey(gcsRegMirrorKeyPath)

                End Select
            End If

            loAPIKey.SetValue("LastFirm", psFirm)
            loAPIKey.Close()

        Catch
        End Try

    End Sub

#End Region

#End Region

#Region "   Control Actions"

#Region "   Timer Processing"

    ''' <summary>
    ''' Connect timeout: each tick advances the progress bar by one. When the bar reaches Maximum,
    ''' the attempt is abandoned, the Host is disposed and ConnectFailed reports it. The wait is
    ''' therefore Maximum ticks times the timer interval after a reset to zero. Success and failure
    ''' handlers stop the timer first.
    ''' </summary>
    Private Sub tmrTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrTimer.Tick

        If prgProgress.Value = prgProgress.Maximum Then
            tmrTimer.Stop()
            tmrTimer.Enabled = False

            If moHost IsNot Nothing Then
                moHost.Dispose()
                moHost = Nothing
            End If

            ConnectFailed("Connection Failed")

        Else
            prgProgress.Value += 1
        End If

    End Sub

    ''' <summary>
    ''' The timer is stopped while each tick runs and restarted at the end, so ticks never overlap.
    ''' Loading counts as done when every account has reported, or when the count has not moved for
    ''' 15000 / Interval ticks. At the 250 ms interval set in SubscribeAccounts, that is 60 ticks,
    ''' about 15 seconds without progress.
    ''' </summary>
    Private Sub tmrAccountLoad_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrAccountLoad.Tick
        Dim blnLoadDataComplete As Boolean
        Try
            tmrAccountLoad.Stop()

            If miLastAccountsLoadedCount = miAccountsLoadedCount Then
                miAccountLoadPass += 1

            Else
                miAccountLoadPass = 0
                miLastAccountsLoadedCount = miAccountsLoadedCount

            End If

            ' With zero accounts the count already equals Accounts.Count on the first tick, so the
            ' dialog closes straight away.
            If miAccountLoadPass >= 15000 / tmrAccountLoad.Interval OrElse miAccountsLoadedCount = moHost.Accounts.Count Then
                blnLoadDataComplete = True
            End If

            If blnLoadDataComplete Then
                tmrAccountLoad.Enabled = False
                Cursor = Cursors.Default
                Hide()
            Else
                tmrAccountLoad.Start()
            End If

        Catch ex As Exception
            Trace.WriteLine("tmrAccountLoad_Tick Error: " & ex.ToString, "Error")
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Login takes the server from the combo when it is visible, checks that firm and username are
    ''' not blank, and then applies the checks for the current mode. When everything passes, it
    ''' switches to the progress view, starts the timeout, disposes any previous Host and builds a
    ''' new one. The result arrives later through moHost_LoginReponse. In two-factor mode neither
    ''' branch passes, so nothing is sent.
    ''' </summary>
    Private Sub Login()
        Dim lblnNoErrors As Boolean = False

        If pnlServer.Visible Then
            Select Case CStr(cboServer.SelectedItem)
                Case APIServerType.Live.ToString
                    menServer = APIServerType.Live

                Case APIServerType.Simulated.ToString
                    menServer = APIServerType.Simulated

                Case APIServerType.Test.ToString
                    menServer = APIServerType.Test

                Case APIServerType.Mirror.ToString
                    menServer = APIServerType.Mirror

            End Select

        End If

        If Trim(txtFirm.Text) <> "" Then
            If Trim(txtUsername.Text) <> "" Then
                Dim lsPassword As String = ""
                Dim lsNewPassword As String = ""

                If meLoginMode = LoginMode.Login Then
                    lsPassword = Trim(txtPassword.Text)

                    If lsPassword <> "" Then
                        lblnNoErrors = True
                    Else

                        MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Please enter your password"), MsgBoxStyle.Exclamation, Me.Text)
                        txtPassword.Select()

                    End If
                ElseIf meLoginMode = LoginMode.ChangePassword Then
                    lsPassword = Trim(txtOldPass.Text)

                    If lsPassword <> "" Then
                        ' All comparisons use trimmed text, so two entries differing only in outer
                        ' spaces count as matching.
                        If Trim(txtNewPass.Text) <> Trim(txtNewPass2.Text) Then
                            MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Your new passwords don't match") & ". " & " " & ResourceManager.GetResourceString(Me.GetType(), "Try again."), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Password Change Failed"))
                            txtNewPass.Text = ""
                            txtNewPass2.Text = ""
                            txtNewPass.Select()

                        ElseIf Trim(txtNewPass.Text) = Trim(txtOldPass.Text) Then
                            MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Your new password can not be the same as your current password") & ". " & " " & ResourceManager.GetResourceString(Me.GetType(), "Try again."), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Password Change Failed"))
                            txtNewPass.Text = ""
                            txtNewPass2.Text = ""
                            txtNewPass.Select()

                        Else
                            Dim lsPrompt As String = ""
                            Dim lsTrimmedNewPass As String = Trim(txtNewPass.Text)

                            ' The complexity check needs an existing Host. On a first login with
                            ' an expired password one exists, but when it does not, the check is
                            ' skipped and the server decides.
                            If moHost IsNot Nothing Then
                                lsPrompt = moHost.MasterUser.CheckPasswordComplexity(Trim(txtUsername.Text), lsTrimmedNewPass)
                            End If

                            If lsPrompt = "" Then
                                lsNewPassword = lsTrimmedNewPass
                                lblnNoErrors = True

                            Else
                                ' Reached only when lsPrompt is non-empty, which can happen only
                                ' if moHost was present, so the Host is known to exist here.
                                Dim lsDescription As String = moHost.MasterUser.GetPasswordComplexityDescriptionDisplay()

                                If lsDescription <> "" Then
                                    MsgBox(lsDescription, MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Password Complexity Requirements"))
                                End If

                                txtNewPass.Text = ""
                                txtNewPass2.Text = ""
                                txtNewPass.Select()
                            End If
                        End If
                    Else
                        MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Please enter your password"), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Password Change Failed"))
                        txtOldPass.Select()
                    End If
                End If

                If lblnNoErrors Then
                    Try
                        Cursor = Cursors.AppStarting

                        lblProgress.Text = ResourceManager.GetResourceString(Me.GetType(), "Connecting") & "..."

                        prgProgress.Value = 0

                        cmdOK.Enabled = False
                        fraPrompt.Visible = False
                        fraProgress.Visible = True

                        ' Repainting before the Host constructor runs makes the progress frame
                        ' visible even if construction takes time on this thread.
                        Refresh()

                        ' The failure guard is reset before the timer starts, so this attempt can
                        ' report its own failure once.
                        mbFailed = False
                        tmrTimer.Start()

                        ' Any previous Host is disposed first, for example the connected one kept
                        ' while an expiring password is changed, or one left from a failed
                        ' attempt.
                        If moHost IsNot Nothing Then
                            moHost.Dispose()
                            moHost = Nothing
                        End If


                        If meLoginMode = LoginMode.Login Then
                            moHost = New Host(menServer, msAppName, msAppLicense,
                            Trim(txtFirm.Text), Trim(txtUsername.Text), lsPassword)

                        Else
                            ' Change-password mode passes both the current and the new password so
                            ' the change and the login happen in one connection.
                            moHost = New Host(menServer, msAppName, msAppLicense,
                            Trim(txtFirm.Text), Trim(txtUsername.Text), lsPassword, lsNewPassword)

                        End If

                    Catch e As Exception

                        tmrTimer.Stop()
                        tmrTimer.Enabled = False

                        If moHost IsNot Nothing Then
                            moHost.Dispose()
                            moHost = Nothing
                        End If

                        ' The exception message is passed as a resource key, so a translated text
                        ' is shown when one exists.
                        MsgBox(ResourceManager.GetResourceString(Me.GetType(), e.Message), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Connection Failed"))

                        Cursor = Cursors.Default

                        ' Marking the attempt failed keeps any late failure callbacks for this
                        ' attempt from showing a second message.
                        mbFailed = True

                        txtFirm.Focus()
                        txtFirm.SelectAll()
                        cmdOK.Enabled = True
                        fraPrompt.Visible = True
                        fraProgress.Visible = False

                        Me.Refresh()
                    End Try
                End If

            Else
                MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Please enter a username"), MsgBoxStyle.Exclamation, Me.Text)
                txtUsername.Select()
            End If

        Else
            MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Please enter a firm"), MsgBoxStyle.Exclamation, Me.Text)
            txtFirm.Select()
        End If

    End Sub

    ''' <summary>
    ''' The token must be exactly six characters, all digits, with no trimming. For example, 12345a
    ''' fails at index 5, and a leading space fails at index 0. A valid code switches to the
    ''' progress view, restarts the timeout and goes to the stored two-factor response. The reply
    ''' comes back as another LoginResponse event.
    ''' </summary>
    Private Sub SendTwoFactorAuthenticationToken()
        Dim lsToken As String = txtAuthCode.Text

        If lsToken.Length <> 6 Then
            MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Invalid Authorization Token"), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Please enter the 6-digit authorization token."))
            txtAuthCode.Focus()
            Exit Sub
        Else
            For i As Integer = 0 To lsToken.Length - 1

                ' Char.IsDigit accepts any Unicode decimal digit, not only ASCII 0 to 9.
                If Char.IsDigit(lsToken, i) = False Then
                    MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Invalid Authorization Token"), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Please enter the 6-digit authorization token."))
                    txtAuthCode.Focus()
                    Exit Sub
                End If
            Next
        End If

        Cursor = Cursors.AppStarting

        lblProgress.Text = ResourceManager.GetResourceString(Me.GetType(), "Authenticating") & "..."

        prgProgress.Value = 0

        cmdOK.Enabled = False
        fraPrompt.Visible = False
        fraProgress.Visible = True

        Me.Refresh()

        mbFailed = False
        tmrTimer.Start()

        mo2FA.SetTokenCode(lsToken, TwoFactorAuthorizationType.None)
    End Sub

    ''' <summary>
    ''' Sets the account-load timer to 250 ms and sizes the progress bar to the account count. It
    ''' then subscribes every account while holding the Host lock, passing OnAccountComplete as the
    ''' completion callback. When this runs on the UI thread, the posted completions and timer ticks
    ''' are handled only after it returns.
    ''' </summary>
    Private Sub SubscribeAccounts()
        'Account event handling to get the accounts to show up in the trade drop downs in the TSE 
        Dim loTimerEventHandler As Timer = tmrAccountLoad
        loTimerEventHandler.Interval = 250
        loTimerEventHandler.Enabled = True

        Dim loProgressBar As ProgressBar = prgProgress
        loProgressBar.Minimum = 0
        ' Using the account count as Maximum lets AccountComplete map one completed account to one
        ' step of the bar.
        loProgressBar.Maximum = moHost.Accounts.Count
        loProgressBar.Value = 0
        lblProgress.Text = ResourceManager.GetResourceString(Me.GetType(), "Loading Account Data") & "..."
        lblProgress.Refresh()

        Try
            tmrAccountLoad.Start()

            ' Subscribe to Accounts
            moHost.EnterLock("frmLogin::SubscribeAccounts")
            For Each lo As Account In moHost.Accounts
                lo.Subscribe(True, New OnAccountComplete(AddressOf Me.OnAccountComplete), Nothing)

            Next lo

        Catch ex As Exception
            Trace.WriteLine("frmLogin::SubscribeAccounts Error: " & ex.ToString, "Error")

        Finally
            ' The lock is released in Finally so an exception from any single Subscribe call
            ' cannot leave the Host locked.
            moHost.ExitLock("frmLogin::SubscribeAccounts")

        End Try
    End Sub

#End Region

#Region "   Control Screen Text"

    ''' <summary>
    ''' Sets every visible caption from the resource manager in the current culture. It also resets
    ''' the prompt frame to the login prompt whatever mode is active. Errors are traced and leave
    ''' the existing texts.
    ''' </summary>
    Protected Sub InitializeScreenText()
        Try
            cmdOK.Text = ResourceManager.GetResourceString(Me.GetType(), "OK")
            cmdCancel.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")
            lblNewPassword.Text = ResourceManager.GetResourceString(Me.GetType(), "New Password", ResourceStringFormatType.Prompt)
            lblConfirmPassword.Text = ResourceManager.GetResourceString(Me.GetType(), "Confirm Password", ResourceStringFormatType.Prompt)
            lblCurrentPassword.Text = ResourceManager.GetResourceString(Me.GetType(), "Current Password", ResourceStringFormatType.Prompt)
            lblUserName.Text = ResourceManager.GetResourceString(Me.GetType(), "User Name", ResourceStringFormatType.Prompt)
            lblPassword.Text = ResourceManager.GetResourceString(Me.GetType(), "Password", ResourceStringFormatType.Prompt)
            lblFirm.Text = ResourceManager.GetResourceString(Me.GetType(), "Firm", ResourceStringFormatType.Prompt)
            lblSystem.Text = ResourceManager.GetResourceString(Me.GetType(), "System", ResourceStringFormatType.Prompt)
            fraProgress.Text = ResourceManager.GetResourceString(Me.GetType(), "Progress", ResourceStringFormatType.Prompt)
            lblProgress.Text = ResourceManager.GetResourceString(Me.GetType(), "Connecting", ResourceStringFormatType.Notification)
            Me.Text = ResourceManager.GetResourceString(Me.GetType(), "Login")
            fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please enter your username and password")

        Catch e As Exception
            Trace.WriteLine("InitializeScreenText Error: " & e.ToString, "Error")

        End Try
    End Sub

    ''' <summary>
    ''' Shows the password rules described by the Host. Without a Host, the call fails and the error
    ''' is only traced.
    ''' </summary>
    Private Sub llComplexity_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles llComplexity.LinkClicked
        Try
            Dim lsDescription As String = moHost.MasterUser.GetPasswordComplexityDescriptionDisplay()

            If lsDescription <> "" Then
                MsgBox(lsDescription, MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Password Complexity Requirements"))
            End If

        Catch e2 As Exception
            Trace.WriteLine("frmLogin::llComplexity_LinkClicked Error: " & e2.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Changing the culture selection re-applies the culture so every caption switches language at
    ''' once.
    ''' </summary>
    Private Sub cboLanguages_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCultureName.SelectedIndexChanged
        Try
            ApplyCulture()

        Catch e2 As Exception
            Trace.WriteLine("cboLanguages_SelectedIndexChanged Error: " & e2.ToString, "Error")

        End Try
    End Sub

    ''' <summary>
    ''' Switches the resource manager to the selected culture name, when there is a selection, and
    ''' reloads all captions. With nothing selected, as in the constructor, only the captions are
    ''' refreshed.
    ''' </summary>
    Private Sub ApplyCulture()
        Try

            If cboCultureName.SelectedItem IsNot Nothing Then
                ResourceManager.CurrentCulture = CType(cboCultureName.SelectedItem, CultureItem).Name
            End If

            InitializeScreenText()

        Catch e2 As Exception
            Trace.WriteLine("frmLogin::ApplyCulture Error: " & e2.ToString, "Error")
        End Try
    End Sub

    Private Sub cboCultureName_VisibleChanged(sender As Object, e As EventArgs) Handles cboCultureName.VisibleChanged
        ' VB reads the first equals sign as assignment and the second as comparison, so the button
        ' is enabled exactly when the combo is hidden.
        cmdCultureName.Enabled = False = cboCultureName.Visible
    End Sub

#End Region

    ''' <summary>
    ''' Shows the combo with its first, alphabetically sorted, entry selected. That triggers
    ''' ApplyCulture when the index changes and disables this button through VisibleChanged.
    ''' </summary>
    Private Sub cmdCultureName_Click(sender As Object, e As EventArgs) Handles cmdCultureName.Click
        cboCultureName.SelectedIndex = 0
        cboCultureName.Visible = True
    End Sub

    Private Sub cmdCultureName_GotFocus(sender As Object, e As EventArgs) Handles cmdCultureName.GotFocus
        ' Any focus arriving on the culture button moves straight to OK, so tabbing or Enter never
        ' acts on it.
        cmdOK.Focus() '' SA-2090
    End Sub

    ''' <summary>
    ''' The email fallback is honoured only while waiting for a code that was first sent by SMS; in
    ''' other states the click is ignored.
    ''' </summary>
    Private Sub llSend2FAViaEmail_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles llSend2FAViaEmail.LinkClicked
        If meLoginMode = LoginMode.TwoFactorAuthentication Then
            If mo2FA IsNot Nothing Then
                If mo2FA.TokenDeliveryMethod = TwoFactorAuthTokenDeliveryMethod.SMS Then
                    mo2FA.SendTokenToEmail()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A one-shot timer, stopped on its first tick. If the dialog is still waiting for an SMS code,
    ''' it shows the "not received" label and the email link. The link is right-aligned with the
    ''' code box, and the label sits 6 pixels to its left.
    ''' </summary>
    Private Sub tmr2FA_Tick(sender As Object, e As EventArgs) Handles tmr2FA.Tick
        tmr2FA.Stop()

        If meLoginMode = LoginMode.TwoFactorAuthentication Then
            If mo2FA IsNot Nothing Then
                If mo2FA.TokenDeliveryMethod = TwoFactorAuthTokenDeliveryMethod.SMS Then

                    lbl2FANotReceived.Text = ResourceManager.GetResourceString(Me.GetType(), "Code not recieved?")
                    llSend2FAViaEmail.Text = ResourceManager.GetResourceString(Me.GetType(), "send to email")
                    llSend2FAViaEmail.Left = txtAuthCode.Right - llSend2FAViaEmail.Width
                    lbl2FANotReceived.Left = llSend2FAViaEmail.Left - lbl2FANotReceived.Width - 6
                    lbl2FANotReceived.Visible = True
                    llSend2FAViaEmail.Visible = True

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes the server from the combo when visible, as Login does, then picks a base address per
    ''' server type. Mirror has no address, so nothing opens. The reset-page path is appended, the
    ''' scheme is forced to https, the query is cleared and the port is set to -1 to drop it. The
    ''' result is opened through the shell, and errors are only traced.
    ''' </summary>
    Private Sub llForgotPassword_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles llForgotPassword.LinkClicked
        Try
            Dim lsServer As String
            If pnlServer.Visible Then
                lsServer = CStr(cboServer.SelectedItem)
                Select Case lsServer
                    Case APIServerType.Live.ToString
                        menServer = APIServerType.Live
                    Case APIServerType.Simulated.ToString
                        menServer = APIServerType.Simulated
                    Case APIServerType.Test.ToString
                        menServer = APIServerType.Test
                    Case APIServerType.Mirror.ToString
                        menServer = APIServerType.Mirror

                End Select
            End If

            Dim loUri As UriBuilder = Nothing

            Select Case menServer
                Case APIServerType.Live
                    loUri = New UriBuilder("https://www.brokerportal.example/Live")
                Case APIServerType.Simulated
                    loUri = New UriBuilder("https://admin.sim.brokerportal.example/SimAdmin")
                Case APIServerType.Test
                    loUri = New UriBuilder("https://www-test.brokerportal.example/Live")
            End Select

            If Not loUri Is Nothing Then
                With loUri
                    .Path &= "/Help/PasswordResetRequest.aspx"
                    .Scheme = "https"
                    .Query = ""
                    .Port = -1
                End With

                Process.Start(New ProcessStartInfo(loUri.ToString))
            End If
        Catch ex As Exception
            Trace.WriteLine("frmLogin::llForgotPassword_Click Error: " & ex.ToString, "Error")
        End Try
    End Sub

End Class
End Namespace
