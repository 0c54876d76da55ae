''' <summary>
''' Tracks every user of one host, indexed by upper-cased username and, once the server has assigned
''' one, by user ID. LoginUser creates or reuses a user and starts its login, CreateMasterUser
''' registers the master without sending anything, and InitialiseConnectionData resends logins for
''' all users. Login responses are routed by username and add the ID mapping. After that, 2FA,
''' password-change, settings and account messages are routed by ID, and a message for an unknown
''' user is only logged.
''' </summary>
Public Class UserList
    Implements System.Collections.Generic.IEnumerable(Of User)

    ''' <summary>
    ''' Keys are UCase of the truncated username, so lookups ignore case.
    ''' </summary>
    Private moDicName As New Generic.Dictionary(Of String, User)
    ''' <summary>
    ''' Filled only by ProcessLoginResponse, once per user ID; until then GetUserByID returns
    ''' Nothing for that user.
    ''' </summary>
    Private moDicID As New Generic.Dictionary(Of String, User)
    Private moHost As Host

    Friend Sub New(ByVal poHost As Host)
        Me.moHost = poHost
    End Sub

    Friend Sub InitialiseConnectionData()
        If goSwitchTrace.TraceInfo Then System.Diagnostics.Trace.WriteLine("UserList::InitialiseConnectionData Requesting User details", "T4API")
        ' Master users ignore this call, so only additional users log in again.
        For Each User In Me.moDicName.Values
            User.InitialiseConnectionData()
        Next
    End Sub

    Friend Sub DeInitialiseConnectionData()
        For Each User In Me.moDicName.Values
            User.DeInitialiseConnectionData()
        Next
    End Sub

    ''' <summary>
    ''' Returns any existing user with this name unchanged, master or not; a new one gets the master
    ''' flag and no callback.
    ''' </summary>
    Friend Function CreateMasterUser(psUsername As String, psPassword As String, psNewPassword As String) As User
        ' Names are cut to 20 characters and passwords to 500 before lookup, so names that share
        ' their first 20 characters map to one user.
        Dim lsUsername = Left(psUsername, 20)
        Dim lsPassword = Left(psPassword, 500)
        Dim lsNewPassword = Left(psNewPassword, 500)
        Dim loUser As User = Me.Item(lsUsername)
        If loUser Is Nothing Then
            loUser = New User(Me.moHost, lsUsername, lsPassword, lsNewPassword, True, Nothing)
            Me.moDicName.Add(UCase(loUser.Username), loUser)
        End If
        Return loUser
    End Function
    Public Sub LoginUser(ByVal psUsername As String, _
                         ByVal psPassword As String, _
                         ByVal poCallback As OnLoginResponse)

        ' Passes an empty new password, so no password change is requested.
        LoginUser(psUsername, psPassword, "", poCallback)

    End Sub

    Public Sub LoginUser(ByVal psUsername As String, _
                         ByVal psPassword As String, _
                         ByVal psNewPassword As String, _
                         ByVal poCallback As OnLoginResponse)

        Dim lsUsername = Left(psUsername, 20)
        Dim lsPassword = Left(psPassword, 500)
        Dim lsNewPassword = Left(psNewPassword, 500)

        ' Three paths: an unknown user is created and its login sent; a user already logged in
        ' gets the stored Success back through the new callback with no message sent; any other
        ' user has its credentials reset and the login resent.
        Dim loUser As User = Me.Item(lsUsername)
        If loUser Is Nothing Then
            loUser = New User(Me.moHost, lsUsername, lsPassword, lsNewPassword, False, poCallback)
            Me.moDicName.Add(UCase(loUser.Username), loUser)
            loUser.InitialiseConnectionData()
        ElseIf loUser.LoginResult = LoginResult.Success Then
            loUser.RaiseLoginResponse(poCallback, loUser.LoginResult)
        Else
            loUser.ResetLoginAttempt(lsPassword, psNewPassword, poCallback)
            loUser.InitialiseConnectionData()
        End If
    End Sub


    Friend Sub ProcessLoginResponse(ByVal poMessage As T4.Messages.Message)
        Dim loMessage As Messages.MsgLoginResponse2
        ' CType throws if the message is not a login response.
        loMessage = CType(poMessage, Messages.MsgLoginResponse2)
        Dim User As User = Me(loMessage.UserName)
        If User IsNot Nothing Then
            User.ProcessLoginResponse(loMessage)
            ' The first non-empty user ID is kept; later responses do not replace an existing
            ' mapping.
            If User.UserID <> "" AndAlso Not Me.moDicID.ContainsKey(User.UserID) Then
                Me.moDicID.Add(User.UserID, User)
            End If
        Else
            'Failed to login
            Trace.WriteLine(String.Format("UserList::ProcessLoginResponse User object not found for username: [{0}]", loMessage.UserName), "Error")
        End If
    End Sub

    Friend Sub Process2FAResponse(ByVal poMessage As T4.Messages.Msg2FactorAuthentication)
        ' 2FA messages are routed by user ID, so they reach a user only after a login response has
        ' mapped that ID.
        Dim User As User = Me.GetUserByID(poMessage.UserID)
        If User IsNot Nothing Then
            User.Process2FAResponse(poMessage)
        Else
            Trace.WriteLine(String.Format("UserList::Process2FAResponse User object not found for user: [{0}]", poMessage.UserID), "Error")
        End If
    End Sub

    Friend Sub ProcessChangePasswordResponse(ByVal poMessage As Messages.Message)
        Dim loCP As Messages.MsgChangePasswordResponse = CType(poMessage, Messages.MsgChangePasswordResponse)
        Dim loUser As User = Me.GetUserByID(loCP.UserID)
        If loUser IsNot Nothing Then
            loUser.ProcessChangePasswordResponse(loCP)
        Else
            Trace.WriteLine(String.Format("UserList::ProcessChangePasswordResponse User object not found for UserID: [{0}]", loCP.UserID), "Error")
        End If
    End Sub

    Friend Sub ProcessUserSettings(ByVal poMessage As Messages.Message)
        Dim loM As Messages.MsgUserSettings = CType(poMessage, Messages.MsgUserSettings)
        Dim loUser As User = Me.GetUserByID(loM.UserID)
        If loUser IsNot Nothing Then
            loUser.ProcessUserSettings(loM)
        Else
            Trace.WriteLine(String.Format("UserList::ProcessUserSettings User object not found for UserID: [{0}]", loM.UserID), "Error")
        End If
    End Sub

    Friend Sub ProcessUserAccounts(ByVal poMessage As Messages.Message)
        Dim loM As Messages.MsgUserAccounts = CType(poMessage, Messages.MsgUserAccounts)
        Dim loUser As User = Me.GetUserByID(loM.UserID)
        If loUser IsNot Nothing Then
            loUser.ProcessUserAccounts(loM)
        Else
            Trace.WriteLine(String.Format("UserList::ProcessUserAccounts User object not found for UserID: [{0}]", loM.UserID), "Error")
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for unknown names; "trader1" and "TRADER1" find the same user.
    ''' </summary>
    Public Default ReadOnly Property Item(ByVal UserName As String) As User
        Get
            Dim User As User = Nothing
            Me.moDicName.TryGetValue(UCase(UserName), User)
            Return User
        End Get
    End Property

    Public Function Contains(ByVal UserName As String) As Boolean
        Return Me.moDicName.ContainsKey(UCase(UserName))
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return Me.moDicName.Count
        End Get
    End Property

    Public Function GetEnumerator() As Generic.IEnumerator(Of User) Implements Generic.IEnumerable(Of User).GetEnumerator
        Return Me.moDicName.Values.GetEnumerator
    End Function

    Public Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me.moDicName.Values.GetEnumerator
    End Function

    ''' <summary>
    ''' Looks up by exact, case-sensitive user ID and returns Nothing when no login response has
    ''' mapped it.
    ''' </summary>
    Public Function GetUserByID(ByVal psUserID As String) As User
        Dim loUser As User = Nothing
        Me.moDicID.TryGetValue(psUserID, loUser)
        Return loUser
    End Function

    Public ReadOnly Property Host As Host
        Get
            Return Me.moHost
        End Get
    End Property

End Class
