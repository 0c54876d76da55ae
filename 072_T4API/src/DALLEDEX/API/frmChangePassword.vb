' A modal dialog through which a signed-in user changes their password. Display stores the host
' and user, shows the form modally and returns whether a change succeeded. OK, or Enter in either
' new-password box, runs ChangePassword. It checks the input locally, including complexity through
' the host's MasterUser, and then hands the request to the user object with a callback. That
' callback reaches PasswordChangeResponse, which closes the form on success or reports the failure
' and resets fields. Display must run first, because ChangePassword and the complexity link both
' dereference moHost and moUser.
Imports T4.API
Namespace Global.T4.API
Friend Class frmChangePassword
    Inherits System.Windows.Forms.Form
    ' '' Member Variables
    Private mbFirstPaint As Boolean = True
    Private moHost As Host
    Private moUser As User
    ''' <summary>
    ''' Set to True only on a successful server response; otherwise Display returns False, as on
    ''' Cancel.
    ''' </summary>
    Private mblnPasswordChanged As Boolean = False

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        ' '' Initialize Screen Text
        initializeScreenText()
    End Sub


    ''' <summary>
    ''' ShowDialog blocks until the form closes or is hidden, so the flag read afterwards is final.
    ''' On an exception the function returns its default, False.
    ''' </summary>
    Public Function Display(ByVal poHost As Host, ByVal poUser As User) As Boolean
        Try
            ' '' Save off the host (caller should verify that it is an Master User with full permissions before calling this form
            moHost = poHost
            moUser = poUser

            ' '' Initialize the screen
            InitDialog()

            ' '' Show it MODALly
            ShowDialog()

            ' '' Return the result
            Display = mblnPasswordChanged
        Catch ex As Exception
            Trace.WriteLine("frmChangePassword::Display Error: " & ex.ToString, "Error")
        End Try
    End Function

    ''' <summary>
    ''' Sets the same title and prompt that initializeScreenText ends with, so the two values always
    ''' agree.
    ''' </summary>
    Private Sub InitDialog()
        ' '' Initialize Screen Text
        Text = ResourceManager.GetResourceString(Me.GetType(), "Change Password")
        fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please enter a new password")
    End Sub

    ''' <summary>
    ''' Focus is set here because a text box cannot take focus before the form is on screen.
    ''' </summary>
    Private Sub frmChangePassword_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        If mbFirstPaint Then
            mbFirstPaint = False
            ' '' Select the first text box when we first display
            txtCurrentPass.Select()
        End If
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ChangePassword()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Hiding the modal form ends ShowDialog in Display, which then returns the unchanged False
        ' flag.
        Hide()
    End Sub

    ''' <summary>
    ''' Only the two new-password boxes submit on Enter; Enter in the current-password box does
    ''' nothing here.
    ''' </summary>
    Private Sub Password_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNewPass.KeyPress, txtNewPass2.KeyPress
        If e.KeyChar = ControlChars.Cr Then
            ChangePassword()
        End If
    End Sub

    ''' <summary>
    ''' Callback given to moUser.ChangePassword. Once a handle exists, BeginInvoke posts the work to
    ''' the form's UI thread rather than running it inline; without a handle it runs directly.
    ''' </summary>
    Private Sub moUser_PasswordChangeResponse(ByVal e As LoginResponseEventArgs)
        If IsHandleCreated = True Then
            BeginInvoke(New OnLoginResponse(AddressOf PasswordChangeResponse), New Object() {e})
        Else
            PasswordChangeResponse(e)
        End If
    End Sub

    Private Sub PasswordChangeResponse(ByVal e As LoginResponseEventArgs)
        ' '' Do we have a Successful Login
        If e.Result = LoginResult.Success Then
            MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Your password has been changed") & ".", MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.MsgBoxSetForeground, ResourceManager.GetResourceString(Me.GetType(), "Password Changed"))
            mblnPasswordChanged = True
            Me.Close()
        Else
            Dim sMesg As String = ""
            Dim sTitle As String = ""
            ' The control to focus after any message; it stays Nothing for results not handled
            ' below.
            Dim oTextSelect As Control = Nothing

            ' '' Suspend the layout and controls
            Me.SuspendLayout()
            pnlChangePass.SuspendLayout()

            ' '' Display the appropriate error message
            Select Case e.Result
                ' Clears all three boxes and returns to the current password, since that one must
                ' be replaced.
                Case LoginResult.PasswordExpired
                    sTitle = ResourceManager.GetResourceString(Me.GetType(), "Password Expired")
                    sMesg = ResourceManager.GetResourceString(Me.GetType(), "Your current password has expired") & "."
                    txtCurrentPass.Text = ""
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    oTextSelect = txtCurrentPass
                ' Only the new-password boxes are cleared; the current password was accepted and
                ' is kept.
                Case LoginResult.PasswordAlreadyUsed
                    sTitle = ResourceManager.GetResourceString(Me.GetType(), "Password Change Failed")
                    sMesg = ResourceManager.GetResourceString(Me.GetType(), "The new password you have entered has already been used") & "."
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    oTextSelect = txtNewPass
                Case LoginResult.FailedCheckPasswordComplexity
                    sTitle = ResourceManager.GetResourceString(Me.GetType(), "Password Change Failed")
                    ' '' Check Complexity Requirements
                    sMesg = moHost.MasterUser.CheckPasswordComplexity(e.User.Username, Trim(txtNewPass.Text))
                    If sMesg = "" Then
                        sMesg = ResourceManager.GetResourceString(Me.GetType(), "Be sure you have specified the correct current password") & "."
                    End If
                    txtCurrentPass.Text = ""
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    oTextSelect = txtCurrentPass
            End Select

            ' '' Resume Layout
            pnlChangePass.ResumeLayout()
            Me.ResumeLayout()

            ' A result not listed above leaves sMesg empty, so no message is shown and the dialog
            ' stays open unchanged.
            If sMesg <> "" Then
                ' '' Display the Message
                TopMost = False
                MsgBox(sMesg, MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.MsgBoxSetForeground, sTitle)
                TopMost = True
            End If

            ' '' Select the text we need to have selected, if any
            If Not (oTextSelect Is Nothing) Then
                oTextSelect.Select()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs every local check in order and sends a request only when all pass; otherwise it shows
    ''' one message, clears the new-password boxes and refocuses.
    ''' </summary>
    Private Sub ChangePassword()
        Dim blnChangePass As Boolean = False
        Dim sCurrentPass As String = ""
        Dim sNewPass As String = ""

        Try
            ' Every comparison trims, so "abc " and "abc" count as the same password.
            sCurrentPass = Trim(txtCurrentPass.Text)
            If sCurrentPass <> "" Then
                ' Example: "Pass1" and "Pass2" differ, so both new boxes are cleared before the
                ' same-as-current test is ever reached.
                If Trim(txtNewPass.Text) <> Trim(txtNewPass2.Text) Then
                    MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Your new passwords don't match") & ".  " & ResourceManager.GetResourceString(Me.GetType(), "Try again."), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Password Change Failed"))
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    txtNewPass.Select()
                ElseIf Trim(txtNewPass.Text) = Trim(txtCurrentPass.Text) Then
                    MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Your new password can not be the same as your current password") & ".  " & ResourceManager.GetResourceString(Me.GetType(), "Try again."), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Password Change Failed"))
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    txtNewPass.Select()
                Else
                    Dim sTempNewPass As String = Trim(txtNewPass.Text)

                    ' '' Check the New Password's Complexity
                    If moHost.MasterUser.CheckPasswordComplexity(moUser.Username, sTempNewPass) = "" Then
                        sNewPass = sTempNewPass
                        blnChangePass = True
                    Else
                        ' '' Display Complexity Requirements and let them try again...
                        Dim sPasswordComplexityDescriptionDisplay As String = moHost.MasterUser.GetPasswordComplexityDescriptionDisplay()

                        ' If no description is available, the boxes are still cleared but no
                        ' message appears.
                        If sPasswordComplexityDescriptionDisplay <> "" Then
                            MsgBox(sPasswordComplexityDescriptionDisplay, MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Password Complexity Requirements"))
                        End If

                        txtNewPass.Text = ""
                        txtNewPass2.Text = ""
                        txtNewPass.Select()
                    End If
                End If
            Else
                MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Please enter your password"), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Password Change Failed"))
                txtCurrentPass.Select()
            End If

            ' The request completes asynchronously through moUser_PasswordChangeResponse; the form
            ' stays open until that response closes it.
            If blnChangePass = True Then
                ' '' Change the Password
                moUser.ChangePassword(sCurrentPass, sNewPass, New OnLoginResponse(AddressOf moUser_PasswordChangeResponse))
            End If
        Catch ex As Exception
            Trace.WriteLine("frmChangePassword::ChangePassword Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Title and prompt are each assigned twice here; the later "Change Password" and "Please enter
    ''' a new password" values win.
    ''' </summary>
    Protected Sub initializeScreenText()
        cmdOK.Text = ResourceManager.GetResourceString(Me.GetType(), "OK")
        cmdCancel.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")

        fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Prompt")

        lblNewPass.Text = ResourceManager.GetResourceString(Me.GetType(), "New Password") & ":"
        lblNewPass2.Text = ResourceManager.GetResourceString(Me.GetType(), "Confirm Password") & ":"
        lblCurrentPass.Text = ResourceManager.GetResourceString(Me.GetType(), "Current Password") & ":"

        ' '' Set the Title
        Text = ResourceManager.GetResourceString(Me.GetType(), "Login")

        ' '' Set the Text
        Text = ResourceManager.GetResourceString(Me.GetType(), "Change Password")
        fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType(), "Please enter a new password")
    End Sub

    ''' <summary>
    ''' Lets the user view the complexity rules at any time; any failure, such as Display not having
    ''' set moHost, is only traced.
    ''' </summary>
    Private Sub llComplexity_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles llComplexity.LinkClicked
        Try
            ' '' Display Complexity Requirements and let them try again...
            Dim sPasswordComplexityDescriptionDisplay As String = moHost.MasterUser.GetPasswordComplexityDescriptionDisplay()

            If sPasswordComplexityDescriptionDisplay <> "" Then
                MsgBox(sPasswordComplexityDescriptionDisplay, MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType(), "Password Complexity Requirements"))
            End If
        Catch ex As Exception
            Trace.WriteLine("frmChangePassword::llComplexity_LinkClicked Error: " & ex.ToString, "Error")
        End Try
    End Sub
End Class
End Namespace
