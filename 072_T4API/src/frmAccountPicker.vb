' Modal dialog that lists a host's accounts in a list box and returns either one chosen account or
' several. A caller runs DisplaySingle or DisplayMultiple, which set captions and selection mode,
' store the host, fill the list, preselect the defaults and then block in ShowDialog. OK, a
' double-click or Cancel records the outcome in a shared flag and hides the form, ending the modal
' wait. The calling method then reads that flag to return the selection or the unchanged defaults,
' and closes the form.
Option Explicit On
Option Strict On

Imports Microsoft

#Region " frmAccountPicker - Form for picking Accounts "

Partial Friend Class frmAccountPicker

    ''' <summary>
    ''' Screen text must be set after InitializeComponent, because the buttons it labels are created
    ''' there.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Initialise the appearance var
        initializeScreenText()

    End Sub

    ''' <summary>
    ''' Written by the OK, Cancel and double-click handlers and read after ShowDialog returns to
    ''' choose between the selection and the defaults.
    ''' </summary>
    Dim mbOK As Boolean
    ''' <summary>
    ''' Source of the listed accounts; it must be assigned before DisplayAccounts runs.
    ''' </summary>
    Dim moHost As Host

#Region "Public Methods"
    ''' <summary>
    ''' Returns an account as the return value. (allows user to choose one from none)
    ''' </summary>
    Friend Function DisplaySingle(ByRef poHost As Host, ByRef poDefault As Account) As Account
        Text = ResourceManager.GetResourceString(Me.GetType, "Account Picker")
        lblPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please select an Account", ResourceStringFormatType.Prompt)
        lstAccount.SelectionMode = SelectionMode.One

        moHost = poHost

        DisplayAccounts()
        SelectAccount(poDefault)
        ' Cleared before showing, so closing the window from its title bar counts as cancel and
        ' returns the default.
        mbOK = False
        TopMost = True
        ' Blocks until a handler hides the form or the user closes it.
        ShowDialog()

        If mbOK Then
            ' If OK is pressed with nothing selected, SelectedItem is Nothing and so is the
            ' result.
            DisplaySingle = CType(lstAccount.SelectedItem, Account)
        Else
            DisplaySingle = poDefault
        End If
        Close()

    End Function
    ''' <summary>
    ''' Returns a list of accounts as the return value. (allows user to choose multiples)
    ''' </summary>
    Public Function DisplayMultiple(ByRef poHost As Host, ByRef poDefault As List(Of Account)) As List(Of Account)
        Text = ResourceManager.GetResourceString(Me.GetType, "Account Picker")
        lblPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please select Accounts", ResourceStringFormatType.Prompt)
        lstAccount.SelectionMode = SelectionMode.MultiExtended

        moHost = poHost

        DisplayAccounts()
        SelectAccounts(poDefault)
        mbOK = False
        TopMost = True
        ShowDialog()

        If mbOK Then
            Dim Accounts As List(Of Account) = New List(Of Account)
            Dim ITAcc As Account
            ' Collected in list-box order rather than click order; OK with no selection gives an
            ' empty list.
            For Each ITAcc In lstAccount.SelectedItems
                Accounts.Add(ITAcc)
            Next

            DisplayMultiple = Accounts
        Else
            ' On cancel the caller's own list object is returned, and it may itself be Nothing.
            DisplayMultiple = poDefault
        End If
        Close()

    End Function


#End Region

#Region "Private Events"


    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        mbOK = False
        Me.Hide()

    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        mbOK = True
        Me.Hide()

    End Sub

    Private Sub lstAccount_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstAccount.DoubleClick
        mbOK = True
        Me.Hide()
    End Sub


#End Region

#Region "Private Methods"
    Private Sub DisplayAccounts()
        '  Display the accounts into the Account List
        Dim AccountObject As Account
        ' Cleared first so repeated Display calls do not list the accounts twice.
        lstAccount.Items.Clear()

        For Each AccountObject In moHost.Accounts
            lstAccount.Items.Add(AccountObject)
        Next

    End Sub


    Private Sub SelectAccount(ByRef poAccount As Account)
        ' Select a single account

        If Not poAccount Is Nothing Then
            Try
                lstAccount.SelectedItem = poAccount
            Catch
            End Try
        End If

    End Sub

    Private Sub SelectAccounts(ByRef poAccounts As List(Of Account))
        ' Select set of accounts

        If Not poAccounts Is Nothing Then
            For Each ITAcc As Account In poAccounts
                Try
                    ' An account missing from the list gives IndexOf -1, SetSelected then throws,
                    ' and the catch skips just that account; for example, defaults {A, X} with
                    ' only A listed select A alone.
                    lstAccount.SetSelected(lstAccount.Items.IndexOf(ITAcc), True)
                Catch
                End Try
            Next
        End If

    End Sub


    Protected Sub initializeScreenText()

        '  set the screen text of the form
        cmdOK.Text = ResourceManager.GetResourceString(Me.GetType, "OK")
        cmdCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")

    End Sub
#End Region

End Class
#End Region
