''' <summary>
''' Keeps the accounts known to one host connection, keyed by account ID, and routes incoming
''' account and order messages to the matching Account. Accounts come in from the login response,
''' the user-account list or account-details messages. Each insertion clears a cached sorted list,
''' which GetSortedList rebuilds on demand with AccountComparer; that comparer orders by
''' AccountNumber and puts Nothing first. Message picks a handler by message type, and the handler
''' looks up the account and forwards to it, tracing an error when the ID is unknown. Order history
''' requests keep their callback under the order's UniqueID until the matching history reply
''' arrives.
''' </summary>
Friend Class AccountComparer
    Implements IComparer(Of Account)

    Public Function Compare(
         ByVal x As Account,
         ByVal y As Account) _
         As Integer Implements System.Collections.Generic.IComparer(Of Account).Compare

        Dim oResult As Integer

        If (x Is y) Then

            oResult = 0

        ElseIf (x Is Nothing) Then

            oResult = -1

        ElseIf (y Is Nothing) Then

            oResult = 1

        Else

            oResult = String.Compare(x.AccountNumber, y.AccountNumber)

        End If

        Return oResult
    End Function

End Class


Public Class AccountList
    Implements IEnumerable(Of Account), IDisposable

    ''' <summary>
    ''' Raised for each allowed account in ProcessUserAccounts, and for account-details messages
    ''' once the login account list has been processed.
    ''' </summary>
    Public Event AccountDetails(ByVal e As AccountDetailsEventArgs)
    Public ReadOnly Host As Host
    ''' <summary>
    ''' Concurrent map from account ID to Account; the SyncLock on this object guards moSorted and
    ''' the Add paths, not the dictionary's own reads.
    ''' </summary>
    Private moDic As New Concurrent.ConcurrentDictionary(Of String, Account)
    ''' <summary>
    ''' Cached sorted snapshot of the accounts; Nothing means it must be rebuilt on the next
    ''' GetSortedList call.
    ''' </summary>
    Private moSorted As List(Of Account) = Nothing
    ''' <summary>
    ''' When Nothing, connection-data calls are passed on to every account; otherwise they do
    ''' nothing.
    ''' </summary>
    Private moUser As User
    ''' <summary>
    ''' Until ProcessLoginResponse sets this, ProcessAccountDetails updates accounts without raising
    ''' AccountDetails.
    ''' </summary>
    Private mbComplete As Boolean
    ''' <summary>
    ''' Pending history callbacks keyed by order UniqueID. A second request for the same order
    ''' replaces the earlier callback before its reply arrives, so only the latest one is invoked.
    ''' </summary>
    Private moOrderHistoryCallbacks As New Concurrent.ConcurrentDictionary(Of String, Order.OnHistoryComplete)

    Private Sub RaiseAccountDetails(ByVal poAccount As Account)
        ' Handler exceptions are traced and swallowed so a failing subscriber cannot stop message
        ' processing.
        Try
            RaiseEvent AccountDetails(New AccountDetailsEventArgs(poAccount))
        Catch oEx As Exception
            Trace.WriteLine("AccountList::RaiseAccountDetails Error: " & oEx.ToString, "Error")
        End Try
    End Sub

    Public Sub GetHistory(ByVal poOrder As Order, ByVal poCallback As Order.OnHistoryComplete)
        If (poOrder Is Nothing) Then Throw New ArgumentNullException("poOrder")
        If (poCallback Is Nothing) Then Throw New ArgumentNullException("poCallback")

        ' Stored before the request is sent so the reply can find it however quickly it arrives.
        moOrderHistoryCallbacks(poOrder.UniqueID) = poCallback

        Dim oMsg As New Messages.MsgOrderHistoryRequest()
        oMsg.UniqueID = poOrder.UniqueID
        oMsg.TradeDate = poOrder.TradeDate

        ' The result is not returned here; it comes back as an OrderHistory2 message, which
        ' Message hands to ProcessOrderHistory.
        Host.SendMessage(oMsg, False)
    End Sub

    Friend Sub New(poHost As Host, poUser As User)
        Host = poHost
        moUser = poUser
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    Friend Sub InitialiseConnectionData()

        ' Only a list with no user attached passes these calls on to its accounts.
        If (moUser Is Nothing) Then
            For Each loAccount In moDic.Values
                loAccount.InitialiseConnectionData()
            Next
        End If

    End Sub

    Friend Sub DeInitialiseConnectionData()

        If (moUser Is Nothing) Then

            For Each loAccount In moDic.Values
                loAccount.DeInitialiseConnectionData()
            Next

        End If

    End Sub

    Friend Sub Message(ByVal poMessage As Messages.Message)

        ' Message types not listed below are ignored without any trace.
        Select Case poMessage.MessageType

            Case Messages.MessageType.AccountSnapshot

                ProcessAccountSnapshot(poMessage)

            Case Messages.MessageType.AccountDetails, Messages.MessageType.AccountDetails2

                ProcessAccountDetails(poMessage)

            Case Messages.MessageType.AccountUpdate2

                ProcessAccountUpdate(poMessage)

            Case Messages.MessageType.AccountPosition2

                ProcessAccountPosition(poMessage)

            Case Messages.MessageType.AccountDayChange

                ProcessAccountDayChange(poMessage)

            Case Messages.MessageType.AccountNotify

                ProcessAccountNotify(poMessage)

            Case Messages.MessageType.OrderUpdateMultiD

                ProcessOrderUpdate(poMessage)

            Case Messages.MessageType.OrderHistory2

                ProcessOrderHistory(poMessage)

            Case Messages.MessageType.OrderPerformance3

                ProcessOrderPerformance(poMessage)

        End Select

    End Sub

    Friend Sub ProcessLoginResponse(poMessage As Messages.MsgLoginResponse2)

        ' Each account is registered through Host.Accounts first and then added here, so this list
        ' holds the Account instance that Host.Accounts.Add returned.
        For Each loAccount In poMessage.Accounts

            Dim oAccount = Host.Accounts.Add(loAccount.AccountID, loAccount.AccountNumber, loAccount.AccountName, loAccount.DisplayName)
            Me.Add(oAccount)

            ' Accounts already flagged as subscribed have their subscription issued again.
            If (oAccount.Subscribed) Then
                oAccount.SubscribeImp()
            End If

            ' Set inside the loop, so the flag becomes True only if the response lists at least
            ' one account.
            mbComplete = True
        Next

    End Sub

    Friend Sub ProcessUserAccounts(ByVal poMessage As Messages.MsgUserAccounts)

        For Each oItem As Messages.MsgUserAccounts.Account In poMessage

            ' Disallowed accounts are skipped; allowed ones are created with empty number, name
            ' and display name.
            If (oItem.Allowed) Then
                Dim loAccount = Host.Accounts.Add(oItem.AccountID, "", "", "")
                Me.Add(loAccount)

                If (loAccount.Subscribed) Then
                    loAccount.SubscribeImp()
                End If

                ' Raised here regardless of mbComplete, unlike ProcessAccountDetails.
                RaiseAccountDetails(loAccount)
            End If
        Next
    End Sub

    Private Sub ProcessAccountSnapshot(ByVal poMessage As Messages.Message)

        Dim oMsg = DirectCast(poMessage, Messages.MsgAccountSnapshot)

        ' The default property returns Nothing for an unknown ID rather than throwing.
        Dim oAccount = Me(oMsg.AccountID)

        If (oAccount IsNot Nothing) Then

            ' Each nested message goes back through Message, so every part of the snapshot is
            ' applied before ProcessAccountComplete runs.
            For Each loMsg As Messages.Message In CType(oMsg, Messages.MessageArray)
                Message(loMsg)
            Next

            oAccount.ProcessAccountComplete()

        Else

            Trace.WriteLine("AccountList::ProcessAccountSnapshot Account [" & oMsg.AccountID & "] not found.", "Error")

        End If

    End Sub

    Private Sub ProcessAccountDetails(ByVal poMessage As Messages.Message)

        Dim oMsg As Messages.MsgAccountDetails

        ' AccountDetails2 carries the details in its Details member; unwrapping it lets both
        ' message types share one path.
        If (poMessage.MessageType = Messages.MessageType.AccountDetails2) Then
            oMsg = DirectCast(poMessage, Messages.MsgAccountDetails2).Details
        Else
            oMsg = DirectCast(poMessage, Messages.MsgAccountDetails)
        End If


        ' Details for an unseen ID create the account instead of being dropped, unlike the other
        ' handlers, which trace and ignore unknown IDs.
        Dim oAccount = Me.Add(oMsg.AccountID, oMsg.Account)

        oAccount.ProcessAccountDetails(oMsg)

        If (mbComplete) Then
            RaiseAccountDetails(oAccount)
        End If

    End Sub


    Private Sub ProcessAccountUpdate(ByVal poMessage As Messages.Message)

        Dim oMsg = DirectCast(poMessage, Messages.MsgAccountUpdate2)
        ' The handlers from here to ProcessOrderPerformance share one pattern: look the account up
        ' by ID, forward on a hit, trace an error on a miss.
        Dim oAccount = Me(oMsg.AccountID)

        If (oAccount IsNot Nothing) Then

            oAccount.ProcessAccountUpdate(oMsg)

        Else
            Trace.WriteLine("AccountList::ProcessAccountUpdate Account [" & oMsg.AccountID & "] not found.", "Error")
        End If

    End Sub

    Private Sub ProcessAccountPosition(ByVal poMessage As Messages.Message)

        Dim oMsg = DirectCast(poMessage, Messages.MsgAccountPosition2)
        Dim oAccount = Me(oMsg.AccountID)

        If (oAccount IsNot Nothing) Then

            oAccount.ProcessAccountPosition(oMsg)

        Else
            Trace.WriteLine("AccountList::ProcessAccountPosition Account [" & oMsg.AccountID & "] not found.", "Error")
        End If

    End Sub


    Private Sub ProcessAccountDayChange(ByVal poMessage As Messages.Message)

        Dim oMsg = DirectCast(poMessage, Messages.MsgAccountDayChange)
        Dim oAccount = Me(oMsg.AccountID)

        If (oAccount IsNot Nothing) Then

            oAccount.ProcessAccountDayChange(oMsg)

        Else
            Trace.WriteLine("AccountList::ProcessAccountDayChange Account [" & oMsg.AccountID & "] not found.", "Error")
        End If

    End Sub


    Private Sub ProcessAccountNotify(ByVal poMessage As Messages.Message)

        Dim oMsg = DirectCast(poMessage, Messages.MsgAccountNotify)
        Dim oAccount = Me(oMsg.AccountID)

        If (oAccount IsNot Nothing) Then

            oAccount.ProcessAccountNotify(oMsg)

        Else
            Trace.WriteLine("AccountList::ProcessAccountNotify Account [" & oMsg.AccountID & "] not found.", "Error")
        End If

    End Sub

    Private Sub ProcessOrderUpdate(ByVal poMessage As Messages.Message)

        Dim oMsg = DirectCast(poMessage, Messages.MsgOrderUpdateMultiD)
        Dim oAccount = Me(oMsg.AccountID)

        If (oAccount IsNot Nothing) Then

            oAccount.ProcessOrderUpdate(oMsg)

        Else
            Trace.WriteLine("AccountList::ProcessOrderUpdate Account [" & oMsg.AccountID & "] not found.", "Error")
        End If

    End Sub

    Private Sub ProcessOrderPerformance(ByVal poMessage As Messages.Message)

        Dim oMsg = DirectCast(poMessage, Messages.MsgOrderPerformance3)
        Dim oAccount = Me(oMsg.AccountID)

        If (oAccount IsNot Nothing) Then

            oAccount.ProcessOrderPerformance(oMsg)

        Else
            Trace.WriteLine("AccountList::ProcessOrderPerformance Account [" & oMsg.AccountID & "] not found.", "Error")
        End If

    End Sub

    Private Sub ProcessOrderHistory(ByVal poMessage As Messages.Message)
        Dim oResponse = DirectCast(poMessage, Messages.MsgOrderHistory2)

        Dim oHistory As New List(Of OrderHistory)

        ' Every item in the reply is converted before the order lookup, so the callback receives
        ' the full history list.
        For Each oMsg As Messages.MsgOrderHistoryItem2 In CType(oResponse, Messages.MessageArray)
            oHistory.Add(New OrderHistory(oMsg))
        Next

        ' The null-conditional gives Nothing for an unknown account without calling Orders.
        Dim oOrder = Me(oResponse.AccountID)?.Orders(oResponse.UniqueID)

        Dim oCallback As Order.OnHistoryComplete = Nothing
        ' TryRemove clears the entry even when the order cannot be found, so each callback is
        ' invoked at most once and never kept after its reply.
        moOrderHistoryCallbacks.TryRemove(oResponse.UniqueID, oCallback)

        If (oOrder IsNot Nothing AndAlso oCallback IsNot Nothing) Then
            Try
                ' Exceptions from the caller's callback are traced, not passed up into message
                ' processing.
                oCallback.Invoke(oOrder, oHistory)
            Catch oEx As Exception
                Tracing.ErrorTrace("AccountList::ProcessOrderHistory Error in user callback: {0}", oEx.ToString())
            End Try
        End If

    End Sub


    Private Function Add(ByVal psAccountID As String, ByVal psAccount As String, Optional psAccountName As String = "", Optional psDisplayName As String = "") As Account
        ' GetOrAdd returns the existing account when the ID is present, so the number and names
        ' passed in are then ignored; under contention the factory may run more than once, but
        ' only one instance is stored.
        Dim loAccount = moDic.GetOrAdd(psAccountID, Function(key) New Account(Host, psAccountID, psAccount, psAccountName, psDisplayName))
        ' The cache is cleared even when the account already existed.
        SyncLock moDic
            moSorted = Nothing
        End SyncLock
        Return loAccount
    End Function

    Private Sub Add(ByVal poAccount As Account)
        SyncLock moDic
            ' Assigning through Item overwrites any account already stored under the same ID.
            moDic.Item(poAccount.AccountID) = poAccount
            moSorted = Nothing
        End SyncLock
    End Sub

    ' look up an account by its ID
    Default Public ReadOnly Property Item(ByVal AccountID As String) As Account
        Get
            Dim oAccount As Account = Nothing
            moDic.TryGetValue(AccountID, oAccount)
            Return oAccount
        End Get
    End Property

    ' check whether an account with this ID exists
    Public Function Contains(ByVal AccountID As String) As Boolean
        Return moDic.ContainsKey(AccountID)
    End Function

    ' return the number of accounts
    Public ReadOnly Property Count() As Integer
        Get
            Return moDic.Count
        End Get
    End Property
    ' iterator
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' Enumerates the live dictionary values in no particular order; use GetSortedList for
        ' AccountNumber order.
        Return moDic.Values.GetEnumerator
    End Function
    ' iterator
    Private Function GetEnumerator1() As System.Collections.Generic.IEnumerator(Of Account) Implements System.Collections.Generic.IEnumerable(Of Account).GetEnumerator
        Return moDic.Values.GetEnumerator()
    End Function
    ' get list of accounts sorted by number
    Public Function GetSortedList() As List(Of Account)

        ' Read and rebuild the cache under the same lock as Add, so a list built here is never
        ' stored after Add has cleared it.
        SyncLock moDic
        ' The cached list itself is returned, so every caller shares the same instance until the
        ' next Add clears it.
        Dim loList = moSorted

        If (loList Is Nothing) Then

            ' Copies the current values so the cache does not follow later changes to the
            ' dictionary.
            loList = New List(Of Account)(moDic.Values)
            loList.Sort(New AccountComparer)
            moSorted = loList

        End If

        Return loList
        End SyncLock

    End Function

    Public Function AccountPicker(ByRef poDefault As Account) As Account
        Try
            Dim oPicker As New frmAccountPicker
            ' The form is disposed after it returns the chosen account.
            AccountPicker = oPicker.DisplaySingle(Host, poDefault)
            oPicker.Dispose()
        Catch ex As Exception
            ' Any failure while showing the picker returns the default passed in.
            AccountPicker = poDefault
        End Try
    End Function
    ' call account picker form and return list
    Public Function AccountPickerMulti(ByRef poDefault As List(Of Account)) As List(Of Account)
        Try
            Dim oPicker As New frmAccountPicker
            AccountPickerMulti = oPicker.DisplayMultiple(Host, poDefault)
            oPicker.Dispose()
        Catch ex As Exception
            ' As with AccountPicker, any failure returns the default list passed in.
            AccountPickerMulti = poDefault
        End Try
    End Function

End Class
