Imports System.Collections.Concurrent
Imports T4.Messages

''' <summary>
''' Represents an item in the order history
''' </summary>
Public Class OrderHistory
    Inherits Object
    ' *************************************************************************************************************
    '           PRIVATE DECLARATIONS      
    ' *************************************************************************************************************
    Private moHistory As MsgOrderHistoryItem2
    ''' <summary>
    ''' Filled lazily on the first read of ActivationData.
    ''' </summary>
    Private moActivationData As ActivationData

    ' *************************************************************************************************************
    '           PUBLIC INTERFACE/DECLARATIONS      
    ' *************************************************************************************************************
    Friend Sub New(ByVal poHistory As MsgOrderHistoryItem2)
        moHistory = poHistory
    End Sub
    ''' <summary>
    ''' Gets the Exchange-assigned OrderID that uniquely identifies this order at the exchange.
    ''' </summary>
    Public ReadOnly Property ExchangeOrderID As String
        Get
            Return moHistory.ExchangeOrderID
        End Get
    End Property
    ''' <summary>
    ''' Gets the T4 server timestamp for the order update
    ''' </summary>
    Public ReadOnly Property Time As DateTime
        Get
            Return moHistory.Time
        End Get
    End Property
    ''' <summary>
    ''' Gets the Market Date (trade date) associated with the order
    ''' </summary>
    Public ReadOnly Property TradeDate As DateTime
        Get
            Return moHistory.TradeDate
        End Get
    End Property
    ''' <summary>
    ''' Gets the UserID associated with the order
    ''' </summary>
    Public ReadOnly Property UserID As String
        Get
            Return moHistory.UserID
        End Get
    End Property
    ''' <summary>
    ''' Gets the name of the user for the order
    ''' </summary>
    Public ReadOnly Property Username As String
        Get
            Return moHistory.Username
        End Get
    End Property
    ''' <summary>
    ''' Gets the network address associated with the originating user
    ''' </summary>
    Public ReadOnly Property UserAddress As String
        Get
            Return moHistory.UserAddress
        End Get
    End Property
    ''' <summary>
    ''' Gets the Time in Force for the order
    ''' </summary>
    Public ReadOnly Property TimeType As TimeType
        Get
            Return moHistory.TimeType
        End Get
    End Property
    ''' <summary>
    ''' Gets the Price Type for the Order
    ''' </summary>
    Public ReadOnly Property PriceType As PriceType
        Get
            Return moHistory.PriceType
        End Get
    End Property
    ''' <summary>
    ''' Gets the current volume for the order
    ''' </summary>
    Public ReadOnly Property CurrentVolume As Integer
        Get
            Return moHistory.CurrentVolume
        End Get
    End Property
    ''' <summary>
    ''' Gets the Current Price of the order
    ''' </summary>
    Public ReadOnly Property CurrentLimitPrice As Decimal?
        Get
            Dim nPrice As Price? = moHistory.CurrentLimitPrice
            ' A missing price stays Nothing; only a present Price is converted to Decimal.
            If nPrice Is Nothing Then
                Return Nothing
            Else
                Return nPrice
            End If
        End Get
    End Property
    Public ReadOnly Property CurrentStopPrice As Decimal?
        Get
            ' Same handling as CurrentLimitPrice, for the stop price.
            Dim nPrice As Price? = moHistory.CurrentStopPrice
            If nPrice Is Nothing Then
                Return Nothing
            Else
                Return nPrice
            End If
        End Get
    End Property
    ''' <summary>
    ''' As a result of this history record, gets the New Volume for the order. (I may be able to
    ''' make this go away)
    ''' </summary>
    Public ReadOnly Property NewVolume As Integer
        Get
            Return moHistory.NewVolume
        End Get
    End Property
    ''' <summary>
    ''' As a result of this history record, gets the New Price for the order. (I may be able to 
    ''' make this go away)
    ''' </summary>
    Public ReadOnly Property NewLimitPrice As Decimal?
        Get
            Dim nPrice As Price? = moHistory.NewLimitPrice
            If nPrice Is Nothing Then
                Return Nothing
            Else
                Return nPrice
            End If
        End Get
    End Property
    ''' <summary>
    ''' As a result of this history record, gets the New Price for the order. (I may be able to 
    ''' make this go away)
    ''' </summary>
    Public ReadOnly Property NewStopPrice As Decimal?
        Get
            Dim nPrice As Price? = moHistory.NewStopPrice
            If nPrice Is Nothing Then
                Return Nothing
            Else
                Return nPrice
            End If
        End Get
    End Property

    Public ReadOnly Property ResponsePending As ResponsePending
        Get
            Return moHistory.ResponsePending
        End Get
    End Property
    ''' <summary>
    ''' Gets the currently known status of the order
    ''' </summary>
    Public ReadOnly Property Status As OrderStatus
        Get
            Return moHistory.Status
        End Get
    End Property
    ''' <summary>
    ''' Gets additional information on the status, or an empty string
    ''' </summary>
    Public ReadOnly Property StatusDetail As String
        Get
            Return moHistory.StatusDetail
        End Get
    End Property
    ''' <summary>
    ''' Gets the current value of the user-assigned Order Tag. This field is guaranteed to be available
    ''' and up to date after a SUBMISSION or REVISION response.
    ''' </summary>
    Public ReadOnly Property Tag As String
        Get
            Return moHistory.Tag
        End Get
    End Property
    ''' <summary>
    ''' Gets the TotalFillVolume. Important - This field is meaningless in all but fill-related history
    ''' updates. Only use this field while processing a FILL response. It is NOT guaranteed to be available
    ''' or valid while processing any other type of update.
    ''' </summary>
    Public ReadOnly Property TotalFillVolume As Integer
        Get
            Return moHistory.TotalFillVolume
        End Get
    End Property
    Public ReadOnly Property WorkingVolume As Integer
        Get
            ' Working volume is reported only for FullyFilled and Open. Every other status gives
            ' 0, whatever value is stored.
            Select Case moHistory.Status
                Case OrderStatus.FullyFilled, OrderStatus.Open
                    Return moHistory.WorkingVolume
                Case Else
                    Return 0
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Gets The current Exchange Time for the Order Activity
    ''' </summary>
    Public ReadOnly Property ExchangeTime As DateTime
        Get
            Return moHistory.ExchangeTime
        End Get
    End Property
    ''' <summary>
    ''' Gets a description of the change represented by this history item. The Reason property further describes this change.
    ''' </summary>
    Public ReadOnly Property Change As OrderChange
        Get
            Return moHistory.Change
        End Get
    End Property
    ''' <summary>
    ''' Gets a text representation of the Exchange ID associated with this activity
    ''' </summary>
    Public ReadOnly Property ExchangeID As String
        Get
            Return moHistory.ExchangeID
        End Get
    End Property
    ''' <summary>
    ''' Gets a text representation of the login ID used to enter the order
    ''' </summary>
    Public ReadOnly Property ExchangeLoginID As String
        Get
            Return moHistory.ExchangeLoginID
        End Get
    End Property
    ''' <summary>
    ''' Gets a Text representation of the login ID used to execute the order
    ''' </summary>
    Public ReadOnly Property ExecutingLoginID As String
        Get
            Return moHistory.ExecutingLoginID
        End Get
    End Property
    ''' <summary>
    ''' Gets a T4 Sequence Number for the activity
    ''' </summary>
    Public ReadOnly Property SequenceOrder As Integer
        Get
            Return moHistory.SequenceOrder
        End Get
    End Property
    ''' <summary>
    ''' Gets the session id used to send the order
    ''' </summary>
    Public ReadOnly Property SessionID As String
        Get
            Return moHistory.SessionID
        End Get
    End Property
    ''' <summary>
    ''' Gets a text representation of the core application ID 'ToString' for the application that sent the order. 
    ''' </summary>
    Public ReadOnly Property AppID As String
        Get
            Return moHistory.AppID
        End Get
    End Property
    ''' <summary>
    ''' Gets the name of the Core App for this activity item.
    ''' </summary>
    Public ReadOnly Property AppName As String
        Get
            Return moHistory.AppName
        End Get
    End Property
    ''' <summary>
    ''' Gets current Exchange Server name 
    ''' </summary>
    Public ReadOnly Property ExchangeSvr As String
        Get
            Return moHistory.ExchangeSvr
        End Get
    End Property
    ''' <summary>
    ''' Gets the Account Server name the update was received from
    ''' </summary>
    Public ReadOnly Property AccountSvr As String
        Get
            Return moHistory.AccountSvr
        End Get
    End Property
    ''' <summary>
    ''' Gets the User Server name the update was received from
    ''' </summary>
    Public ReadOnly Property UserSvr As String
        Get
            Return moHistory.UserSvr
        End Get
    End Property
    Public ReadOnly Property ActivationType As ActivationType
        Get
            Return moHistory.ActivationType
        End Get
    End Property
    Public ReadOnly Property ActivationData As ActivationData
        Get
            ' Parsed once from ActivationDetails and cached. None and AfterPrevious carry no
            ' details and leave it Nothing, so this check reruns on every read.
            If moActivationData Is Nothing Then
                Select Case moHistory.ActivationType
                    Case ActivationType.None, ActivationType.AfterPrevious
                    Case Else
                        moActivationData = T4.API.ActivationData.FromInvariant(moHistory.ActivationDetails)
                End Select
            End If
            Return moActivationData
        End Get
    End Property
    Public ReadOnly Property TrailPrice As Decimal?
        Get
            ' A zero or negative trail price means no trail and is returned as Nothing.
            If moHistory.TrailPrice > 0 Then
                Return moHistory.TrailPrice
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property CurrentMaxShow As Integer
        Get
            Return moHistory.CurrentMaxShow
        End Get
    End Property
    Public ReadOnly Property NewMaxShow As Integer
        Get
            Return moHistory.NewMaxShow
        End Get
    End Property
    Public ReadOnly Property MaxVolume As Integer
        Get
            Return moHistory.MaxVolume
        End Get
    End Property
End Class
''' <summary>
''' Represents a collection of orders. Orders are added and removed outside of the API client's control. 
''' </summary>
Public Class OrderList
    Implements IEnumerable(Of Order)
    ' *************************************************************************************************************
    '           PRIVATE DECLARATIONS      
    ' *************************************************************************************************************
    Private moDic As New ConcurrentDictionary(Of String, Order)
    ''' <summary>
    ''' Cached result of GetSortedList. Nothing means it must be rebuilt on the next call.
    ''' </summary>
    Private moSorted As List(Of Order) = Nothing

    ' *************************************************************************************************************
    '           PUBLIC INTERFACE/DECLARATIONS      
    ' *************************************************************************************************************
    Friend Sub New()

    End Sub
    ''' <summary>
    ''' Adds the given order to the dictionary and the reverse lookup cache
    ''' </summary>
    Friend Sub Add(ByVal poOrder As Order)
        ' TryAdd leaves an existing entry in place, so a second order with the same UniqueID is
        ' ignored. The sorted cache is cleared either way.
        SyncLock moDic
            moDic.TryAdd(poOrder.UniqueID, poOrder)
            moSorted = Nothing
        End SyncLock
    End Sub
    ''' <summary>
    ''' Removes the given order from the dictionary and the reverse lookup cache
    ''' </summary>
    Friend Sub Remove(ByVal poOrder As Order)
        Dim loOrder As Order = Nothing
        ' Removing a UniqueID that isn't present does nothing. The removed order is discarded.
        SyncLock moDic
            moDic.TryRemove(poOrder.UniqueID, loOrder)
            moSorted = Nothing
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returns Nothing for an unknown UniqueID rather than throwing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal UniqueID As String) As Order
        Get
            Dim loOrder As Order = Nothing
            moDic.TryGetValue(UniqueID, loOrder)
            Return loOrder
        End Get
    End Property

    ''' <summary>
    ''' Gets whether or not an order with the given UniqueID is currently in the list
    ''' </summary>
    Public Function Contains(ByVal UniqueID As String) As Boolean
        Return moDic.ContainsKey(UniqueID)
    End Function
    ''' <summary>
    ''' Gets the current size of the underlying collection
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return moDic.Count
        End Get
    End Property
    ''' <summary>
    ''' Gets a typed enumerator for this collection
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Order) Implements _
                    System.Collections.Generic.IEnumerable(Of Order).GetEnumerator
        ' Values is a snapshot, so adds or removes during a loop don't break it. Its order is
        ' unspecified; use GetSortedList for OrderComparer order.
        Return moDic.Values.GetEnumerator
    End Function
    ''' <summary>
    ''' (Untyped version) Gets a generic enumerator for this collection
    ''' </summary>
    Public Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements _
                    System.Collections.IEnumerable.GetEnumerator
        Return moDic.Values.GetEnumerator
    End Function
    ''' <summary>
    ''' Gets a List(Of Order) sorted by Order Age
    ''' </summary>
    Public Function GetSortedList() As List(Of Order)
        ' Read and rebuild the cache under the same lock as Add and Remove, so a list built here
        ' is never stored after they have cleared it. The same
        ' list instance is handed to every caller until the next Add or Remove, so callers must
        ' not change it.
        SyncLock moDic
            Dim loSorted As List(Of Order) = moSorted
            If loSorted Is Nothing Then
                loSorted = New List(Of Order)(moDic.Values)
                loSorted.Sort(New OrderComparer)
                moSorted = loSorted
            End If
            Return loSorted
        End SyncLock
    End Function

End Class
Public Class OrderPullBatch
    ' *************************************************************************************************************
    '           PRIVATE DECLARATIONS      
    ' *************************************************************************************************************
    Private Class OrderPullItem
        Public ReadOnly Order As Order
        Public ReadOnly User As User
        Public ReadOnly ManualOrderIndicator As Boolean
        Public Sub New(ByVal poOrder As Order, ByVal poUser As User, ByVal pbManualOrderIndicator As Boolean)
            Me.Order = poOrder
            Me.User = poUser
            Me.ManualOrderIndicator = pbManualOrderIndicator
        End Sub
        ''' <summary>
        ''' Returns a unique string used as a dictionary key for grouping orders
        ''' </summary>
        Public Function GroupKey() As String
            ' Example: user "u1", manual, account "A1", market "M1", login "L1", primary gives
            ' "u1_True_A1_M1_L1_Primary". Orders differing in any of the six parts go in separate
            ' messages.
            Return String.Format("{0}_{1}_{2}_{3}_{4}_{5}", Me.User.UserID, ManualOrderIndicator, _
                                 Order.Account.AccountID, Order.Market.MarketID, Order.ExecutingLoginID, Order.PrimaryUser)
        End Function
    End Class

    ' *************************************************************************************************************
    '           INTERNAL DECLARATIONS      
    ' *************************************************************************************************************
    Private ReadOnly Host As Host
    Private moList As List(Of OrderPullItem) = New List(Of OrderPullItem)

    ' *************************************************************************************************************
    '           PUBLIC INTERFACE      
    ' *************************************************************************************************************
    Friend Sub New(ByVal poHost As Host)
        Me.Host = poHost
    End Sub

    Public Sub Add(ByVal poOrder As Order)
        ' Defaults to the host's master user, flagged as manual.
        Add(poOrder, Host.MasterUser, True)
    End Sub

    Public Sub Add(ByVal poOrder As Order, ByVal poUser As User, ByVal pbManualOrderIndicator As Boolean)
        If poOrder Is Nothing Then
            Throw New ArgumentNullException("poOrder")
        End If
        If poUser Is Nothing Then
            Throw New ArgumentNullException("poUser")
        End If
        ' A pull needs a subscribed, complete account. This is checked only at Add, not again at
        ' Send.
        If (Not poOrder.Account.Subscribed) OrElse (Not poOrder.Account.Complete) Then
            Throw New ArgumentException("Order pull is only allowed if the Account is subscribed and complete", "poOrder")
        End If
        moList.Add(New OrderPullItem(poOrder, poUser, pbManualOrderIndicator))
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return moList.Count
        End Get
    End Property

    ''' <summary>
    ''' Groups items into messages of at most 16 orders per group key. It then raises one order
    ''' update per account, covering only the orders whose CreatePull succeeded. The item list is
    ''' kept after sending, so a second Send processes the same items again.
    ''' </summary>
    Public Sub Send()
        ' Released in Finally, so an exception from a send or an update handler can't leave the
        ' host lock held.
        Host.EnterLock("OrderPullBatch::Send")
        Try
            ' This batch may contain orders for multiple accounts. 
            ' We will track pulled orders by account so that when we're done
            ' raise a single order update event per account
            Dim loAccountList As New Dictionary(Of Account, List(Of Order))

            ' Grouping ensures orders for the same market+user combo are sent 
            ' in the same message
            Dim loGroups As New Dictionary(Of String, MsgOrderPull2)
            For Each loItem As OrderPullItem In moList
                ' Check to see if we have a message group assigned for this item
                Dim loMsg As MsgOrderPull2 = Nothing
                loGroups.TryGetValue(loItem.GroupKey, loMsg)
                If loMsg Is Nothing Then
                    ' We don't have a group yet, so create one 
                    ' using the current item's data
                    loMsg = New MsgOrderPull2
                    ' Header fields come from the first item of a group. The rest of the group
                    ' shares its account and market, because both are part of the key.
                    loMsg.AccountID = loItem.Order.Account.AccountID
                    loMsg.MarketID = loItem.Order.Market.MarketID
                    loMsg.ExchangeID = loItem.Order.Market.ExchangeID
                    loMsg.Time = HighResolutionDateTime.Now
                    If loItem.ManualOrderIndicator Then
                        loMsg.AppType = ApplicationType.Manual
                    Else
                        loMsg.AppType = ApplicationType.Block
                    End If
                    ' Add the new pull message to the lookup 
                    ' so that others in this batch can use it
                    loGroups(loItem.GroupKey) = loMsg
                End If

                ' Once we have a message created for this batch, 
                ' change the order state to PENDING_PULL.
                If loItem.Order.CreatePull(loItem.User) = True Then
                    ' Add the Order to the appropriate message
                    loItem.Order.AddPullOrder(loMsg)

                    ' Check the account list to see if we've
                    ' added the current account before.
                    Dim loAcctOrders As List(Of Order) = Nothing
                    ' Only orders accepted by CreatePull reach here, so a refused order is left
                    ' out of the account's update event.
                    loAccountList.TryGetValue(loItem.Order.Account, loAcctOrders)
                    If loAcctOrders Is Nothing Then
                        ' We haven't added the current account before,
                        ' so create a new Order List inside the AccountList.
                        loAcctOrders = New List(Of Order)
                        loAccountList(loItem.Order.Account) = loAcctOrders
                    End If
                    loAcctOrders.Add(loItem.Order)

                End If

                ' If we've reached our message limit, send the current
                ' message and remove from the Messages pending send list
                If loMsg.Count >= 16 Then
                    ' A full group is sent at once and its key dropped, so the next item with that
                    ' key starts a new message. Example: 40 pulls under one key go out as 16, 16
                    ' and 8.
                    Host.SendMessage(loMsg, False)
                    loGroups.Remove(loItem.GroupKey)
                End If
            Next
            ' Send any remaining messages
            For Each loMsg As MsgOrderPull2 In loGroups.Values
                ' Groups that never reached 16 orders are sent here, before any update event is
                ' raised.
                Host.SendMessage(loMsg, False)
            Next

            ' Raise order update events for each account with orders in this batch
            For Each loPair As KeyValuePair(Of Account, List(Of Order)) In loAccountList
                ' One event per Account, carrying all of its orders from this batch in item order.
                loPair.Key.RaiseOrderUpdate(loPair.Value, False)
            Next
        Finally
            Host.ExitLock("OrderPullBatch::Send")
        End Try
    End Sub

End Class
Public Class OrderRevisionBatch
    ' *************************************************************************************************************
    '           PRIVATE DECLARATIONS      
    ' *************************************************************************************************************
    Private Class OrderRevisionItem
        Public ReadOnly Order As Order
        Public ReadOnly User As User
        Public ReadOnly ManualOrderIndicator As Boolean
        Public ReadOnly Volume As Integer
        Public ReadOnly LimitPrice As Decimal?
        Public ReadOnly StopPrice As Decimal?
        Public ReadOnly TrailPrice As Decimal?
        Public ReadOnly MaxShow As Integer
        Public ReadOnly ActivationData As ActivationData
        Public Sub New(ByVal poOrder As Order, ByVal piVolume As Integer, ByVal poLimitPrice As Decimal?, ByVal poStopPrice As Decimal?, ByVal poTrailPrice As Decimal?, ByVal poActivationData As ActivationData, ByVal piMaxShow As Integer, ByVal poUser As User, ByVal pbManualOrderIndicator As Boolean)
            Me.Order = poOrder
            Me.Volume = piVolume
            Me.LimitPrice = poLimitPrice
            Me.StopPrice = poStopPrice
            Me.TrailPrice = poTrailPrice
            Me.ActivationData = poActivationData
            Me.MaxShow = piMaxShow
            Me.User = poUser
            Me.ManualOrderIndicator = pbManualOrderIndicator
        End Sub
        ''' <summary>
        ''' Returns a unique string used as a dictionary key for grouping orders
        ''' </summary>
        Public Function GroupKey() As String
            Return String.Format("{0}_{1}_{2}_{3}_{4}_{5}", Me.User.UserID, ManualOrderIndicator, _
                                 Order.Account.AccountID, Order.Market.MarketID, Order.ExecutingLoginID, Order.PrimaryUser)
        End Function
    End Class

    ' *************************************************************************************************************
    '           INTERNAL DECLARATIONS      
    ' *************************************************************************************************************
    Private ReadOnly Host As Host
    Private moList As List(Of OrderRevisionItem) = New List(Of OrderRevisionItem)

    ' *************************************************************************************************************
    '           PUBLIC INTERFACE      
    ' *************************************************************************************************************
    Friend Sub New(ByVal poHost As Host)
        Me.Host = poHost
    End Sub

    Public Sub Add(ByVal poOrder As Order, ByVal piVolume As Integer, ByVal poLimitPrice As Decimal?)
        ' Fields not given keep the order's current stop price, trail, activation data and max
        ' show. The request is sent as the master user, flagged as manual.
        Add(poOrder, piVolume, poLimitPrice, poOrder.CurrentStopPrice, poOrder.TrailPrice, poOrder.ActivationData, poOrder.CurrentMaxShow, Host.MasterUser, True)
    End Sub

    Public Sub Add(ByVal poOrder As Order, ByVal piVolume As Integer, ByVal poLimitPrice As Decimal?, ByVal poStopPrice As Decimal?)
        ' As above, but the stop price is supplied.
        Add(poOrder, piVolume, poLimitPrice, poStopPrice, poOrder.TrailPrice, poOrder.ActivationData, poOrder.CurrentMaxShow, Host.MasterUser, True)
    End Sub

    Public Sub Add(ByVal poOrder As Order, ByVal piVolume As Integer, ByVal poLimitPrice As Decimal?, ByVal poStopPrice As Decimal?, ByVal poTrailPrice As Decimal?, ByVal poActivationData As ActivationData, ByVal piMaxShow As Integer, ByVal poUser As User, ByVal pbManualOrderIndicator As Boolean)
        If poOrder Is Nothing Then
            Throw New ArgumentNullException("poOrder")
        End If
        If poUser Is Nothing Then
            Throw New ArgumentNullException("poUser")
        End If
        ' Account is read without a check, so poOrder must be non-null; that is covered by the
        ' check above.
        If (Not poOrder.Account.Subscribed) OrElse (Not poOrder.Account.Complete) Then
            Throw New ArgumentException("Order revision is only allowed if the Account is subscribed and complete", "poOrder")
        End If
        moList.Add(New OrderRevisionItem(poOrder, piVolume, poLimitPrice, poStopPrice, poTrailPrice, poActivationData, piMaxShow, poUser, pbManualOrderIndicator))
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return moList.Count
        End Get
    End Property

    ''' <summary>
    ''' Same flow as the pull batch, but gated on CreateRevise. The item list is likewise kept after
    ''' sending.
    ''' </summary>
    Public Sub Send()
        Host.EnterLock("OrderRevisionBatch::Send")
        Try
            ' This batch may contain orders for multiple accounts. 
            ' We will track revised orders by account so that when we're done
            ' raise a single order update event per account
            Dim loAccountList As New Dictionary(Of Account, List(Of Order))

            ' Grouping ensures orders for the same market+user combo are sent 
            ' in the same message
            Dim loGroups As New Dictionary(Of String, MsgOrderRevision2)
            For Each loItem As OrderRevisionItem In moList
                ' Check to see if we have a message group assigned for this item
                Dim loMsg As MsgOrderRevision2 = Nothing
                loGroups.TryGetValue(loItem.GroupKey, loMsg)
                If loMsg Is Nothing Then
                    ' We don't have a group yet, so create one 
                    ' using the current item's data
                    loMsg = New MsgOrderRevision2
                    loMsg.AccountID = loItem.Order.Account.AccountID
                    loMsg.MarketID = loItem.Order.Market.MarketID
                    loMsg.ExchangeID = loItem.Order.Market.ExchangeID
                    loMsg.Time = HighResolutionDateTime.Now
                    If loItem.ManualOrderIndicator Then
                        loMsg.AppType = ApplicationType.Manual
                    Else
                        loMsg.AppType = ApplicationType.Block
                    End If
                    ' Set on every new message, so all revisions in it share the flag.
                    loMsg.HasDecimalPrices = True
                    ' Add the new Message Revision message to the lookup 
                    ' so that others in this batch can use it
                    loGroups(loItem.GroupKey) = loMsg
                End If

                ' Once we have a message created for this batch, 
                ' change the order state to PENDING_REVISION.
                If loItem.Order.CreateRevise(loItem.Volume, loItem.LimitPrice, loItem.StopPrice, loItem.TrailPrice, loItem.ActivationData, loItem.MaxShow, loItem.User) = True Then
                    loItem.Order.AddRevisionOrder(loMsg)

                    ' Check the account list to see if we've
                    ' added the current account before.
                    Dim loAcctOrders As List(Of Order) = Nothing
                    ' Only orders accepted by CreateRevise get here and appear in the account's
                    ' update event.
                    loAccountList.TryGetValue(loItem.Order.Account, loAcctOrders)
                    If loAcctOrders Is Nothing Then
                        ' We haven't added the current account before,
                        ' so create a new Order List inside the AccountList.
                        loAcctOrders = New List(Of Order)
                        loAccountList(loItem.Order.Account) = loAcctOrders
                    End If
                    loAcctOrders.Add(loItem.Order)

                End If

                ' If we've reached our message limit, send the current
                ' message and remove from the Messages pending send list
                If loMsg.Count >= 16 Then
                    ' Same 16-order limit as the pull batch; the next item with this key starts a
                    ' fresh message.
                    Host.SendMessage(loMsg, False)
                    loGroups.Remove(loItem.GroupKey)
                End If
            Next
            ' Send any remaining messages
            For Each loMsg As MsgOrderRevision2 In loGroups.Values
                Host.SendMessage(loMsg, False)
            Next

            ' Raise order update events for each account with orders in this batch
            For Each loPair As KeyValuePair(Of Account, List(Of Order)) In loAccountList
                ' Raised after every message has been sent.
                loPair.Key.RaiseOrderUpdate(loPair.Value, False)
            Next
        Finally
            Host.ExitLock("OrderRevisionBatch::Send")
        End Try
    End Sub

End Class
Public Class OrderSubmissionBatch
    ' *************************************************************************************************************
    '           PRIVATE DECLARATIONS      
    ' *************************************************************************************************************
    Private Class OrderSubmissionItem
        Public ReadOnly Account As Account
        Public ReadOnly Market As Market
        Public ReadOnly User As User
        Public ReadOnly ManualOrderIndicator As Boolean
        Public ReadOnly BuySell As BuySell
        Public ReadOnly PriceType As PriceType
        Public ReadOnly TimeType As TimeType
        Public ReadOnly Volume As Integer
        Public ReadOnly LimitPrice As Decimal?
        Public ReadOnly StopPrice As Decimal?
        Public ReadOnly TrailPrice As Decimal?
        Public ReadOnly MaxShow As Integer
        Public ReadOnly ActivationType As ActivationType
        Public ReadOnly ActivationData As ActivationData
        Public ReadOnly MaxVolume As Integer
        Public ReadOnly Tag As String
        Public ReadOnly PrimaryUser As Boolean

        Public Sub New(ByVal poAccount As Account, ByVal poMarket As Market, ByVal penBuySell As BuySell, _
                       ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, ByVal piVolume As Integer, _
                       ByVal poLimitPrice As Decimal?, ByVal poStopPrice As Decimal?, ByVal poTrailPrice As Decimal?, ByVal penActivationType As ActivationType, ByVal poActivationData As ActivationData, ByVal piMaxShow As Integer, ByVal poUser As User, ByVal pbManualOrderIndicator As Boolean, ByVal piMaxVolume As Integer, ByVal psTag As String, ByVal pbPrimaryUser As Boolean)
            Me.Account = poAccount
            Me.Market = poMarket
            Me.BuySell = penBuySell
            Me.PriceType = penPriceType
            Me.TimeType = penTimeType
            Me.Volume = piVolume
            Me.LimitPrice = poLimitPrice
            Me.StopPrice = poStopPrice
            Me.TrailPrice = poTrailPrice
            Me.ActivationType = penActivationType
            Me.ActivationData = poActivationData
            Me.MaxShow = piMaxShow
            Me.User = poUser
            Me.ManualOrderIndicator = pbManualOrderIndicator
            Me.MaxVolume = piMaxVolume
            Me.Tag = psTag
            Me.PrimaryUser = pbPrimaryUser
        End Sub
        ''' <summary>
        ''' Returns a unique string used as a dictionary key for grouping orders
        ''' </summary>
        Public Function GroupKey() As String
            ' Unlike the pull and revision keys, this one has no ExecutingLoginID. New orders
            ' group by user, manual flag, account and market only. Example: user "u1", manual,
            ' account "A1", market "M1" gives "u1_True_A1_M1".
            Return String.Format("{0}_{1}_{2}_{3}", Me.User.UserID, ManualOrderIndicator, _
                                 Account.AccountID, Market.MarketID)
        End Function

    End Class

    ' *************************************************************************************************************
    '           INTERNAL DECLARATIONS      
    ' *************************************************************************************************************
    Private ReadOnly Host As Host
    Private moList As List(Of OrderSubmissionItem) = New List(Of OrderSubmissionItem)
    Public ReadOnly OrderLink As OrderLink


    ' *************************************************************************************************************
    '           PUBLIC INTERFACE      
    ' *************************************************************************************************************
    ' This method is used to create instances of this class.
    Friend Sub New(ByVal poHost As Host, ByVal penOrderLink As OrderLink)
        Me.Host = poHost
        Me.OrderLink = penOrderLink
    End Sub
    Public Sub Add(ByVal poAccount As Account, ByVal poMarket As Market, _
                   ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal piVolume As Integer, _
                   ByVal poLimitPrice As Decimal?)

        ' Defaults are: Day, no stop, empty tag, no trail, no activation, MaxShow and MaxVolume 0,
        ' the master user, manual, and primary user.
        Add(poAccount, poMarket, penBuySell, penPriceType, TimeType.Day, piVolume, poLimitPrice, Nothing, "", Nothing, ActivationType.None, Nothing, 0, 0, Host.MasterUser, True, True)
    End Sub

    Public Sub Add(ByVal poAccount As Account, ByVal poMarket As Market, _
                   ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal piVolume As Integer, _
                   ByVal poLimitPrice As Decimal?, ByVal poStopPrice As Decimal?, ByVal psTag As String)

        Add(poAccount, poMarket, penBuySell, penPriceType, TimeType.Day, piVolume, poLimitPrice, poStopPrice, psTag, Nothing, ActivationType.None, Nothing, 0, 0, Host.MasterUser, True, True)
    End Sub

    Public Sub Add(ByVal poAccount As Account, ByVal poMarket As Market, _
                   ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, _
                   ByVal piVolume As Integer, ByVal poLimitPrice As Decimal?, ByVal poStopPrice As Decimal?, ByVal psTag As String, _
                   ByVal poTrailPrice As Decimal?, ByVal penActivationType As ActivationType, ByVal poActivationData As ActivationData)

        Add(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag, poTrailPrice, penActivationType, poActivationData, 0, 0, Host.MasterUser, True, True)
    End Sub
    Public Sub Add(ByVal poAccount As Account, ByVal poMarket As Market, _
                   ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, _
                   ByVal piVolume As Integer, ByVal poLimitPrice As Decimal?, ByVal poStopPrice As Decimal?, ByVal psTag As String, _
                   ByVal poTrailPrice As Decimal?, ByVal penActivationType As ActivationType, ByVal poActivationData As ActivationData, ByVal piMaxShow As Integer, ByVal piMaxVolume As Integer)

        Add(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag, poTrailPrice, penActivationType, poActivationData, piMaxShow, piMaxVolume, Host.MasterUser, True, True)
    End Sub

    ''' <summary>
    ''' This overload always marks the order as coming from the primary user; use the next overload
    ''' to choose.
    ''' </summary>
    Public Sub Add(ByVal poAccount As Account, ByVal poMarket As Market, _
                   ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, _
                   ByVal piVolume As Integer, ByVal poLimitPrice As Decimal?, ByVal poStopPrice As Decimal?, ByVal psTag As String, _
                   ByVal poTrailPrice As Decimal?, ByVal penActivationType As ActivationType, ByVal poActivationData As ActivationData, ByVal piMaxShow As Integer, ByVal piMaxVolume As Integer, ByVal poUser As User, ByVal pbManualOrderIndicator As Boolean)

        ' The null check must come before Subscribed and Complete, which read the account.
        If poAccount Is Nothing Then
            Throw New ArgumentNullException("poAccount")
        End If
        If (Not poAccount.Subscribed) OrElse (Not poAccount.Complete) Then
            Throw New ArgumentException("Order submission is only allowed if the Account is subscribed and complete", "poAccount")
        End If
        If poMarket Is Nothing Then
            Throw New ArgumentNullException("poMarket")
        End If
        If poUser Is Nothing Then
            Throw New ArgumentNullException("poUser")
        End If
        Dim loItem As New OrderSubmissionItem(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, poTrailPrice, penActivationType, poActivationData, piMaxShow, poUser, pbManualOrderIndicator, piMaxVolume, psTag, True)

        ' If linking the order, all orders in the batch must have the same Account, Market, User and manual indicator.
        If (OrderLink <> OrderLink.None) AndAlso (moList.Count > 0) AndAlso (moList(0).GroupKey <> loItem.GroupKey) Then
            Throw New ArgumentException("With OrderLink != None all orders must have the same Account, Market, User and ManualOrderIndicator")
        End If

        ' With linking on, every accepted item matched moList(0), so the whole batch forms a
        ' single group.
        moList.Add(loItem)
    End Sub

    Public Sub Add(ByVal poAccount As Account, ByVal poMarket As Market, _
                   ByVal penBuySell As BuySell, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType, _
                   ByVal piVolume As Integer, ByVal poLimitPrice As Decimal?, ByVal poStopPrice As Decimal?, ByVal psTag As String, _
                   ByVal poTrailPrice As Decimal?, ByVal penActivationType As ActivationType, ByVal poActivationData As ActivationData, ByVal piMaxShow As Integer, ByVal piMaxVolume As Integer, ByVal poUser As User, ByVal pbManualOrderIndicator As Boolean, ByVal pbPrimaryUser As Boolean)

        If poAccount Is Nothing Then
            Throw New ArgumentNullException("poAccount")
        End If
        If (Not poAccount.Subscribed) OrElse (Not poAccount.Complete) Then
            Throw New ArgumentException("Order submission is only allowed if the Account is subscribed and complete", "poAccount")
        End If
        If poMarket Is Nothing Then
            Throw New ArgumentNullException("poMarket")
        End If
        If poUser Is Nothing Then
            Throw New ArgumentNullException("poUser")
        End If
        Dim loItem As New OrderSubmissionItem(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, poTrailPrice, penActivationType, poActivationData, piMaxShow, poUser, pbManualOrderIndicator, piMaxVolume, psTag, pbPrimaryUser)

        ' If linking the order, all orders in the batch must have the same Account, Market, User and manual indicator.
        If (OrderLink <> OrderLink.None) AndAlso (moList.Count > 0) AndAlso (moList(0).GroupKey <> loItem.GroupKey) Then
            Throw New ArgumentException("With OrderLink != None all orders must have the same Account, Market, User and ManualOrderIndicator")
        End If

        moList.Add(loItem)
    End Sub



    Public ReadOnly Property Count As Integer
        Get
            Return moList.Count
        End Get
    End Property

    ''' <summary>
    ''' The item list is kept after sending, so calling Send again creates and submits a new Order
    ''' for every item.
    ''' </summary>
    Public Function Send() As List(Of Order)
        Return Send(Nothing, Nothing)
    End Function
    Public Function Send(ByVal poCallback As OnOrderSend) As List(Of Order)
        Return Send(poCallback, Nothing)
    End Function

    ''' <summary>
    ''' Sends and processes orders in this batch to the Transact server
    ''' </summary>
    ''' <param name="poCallback">call back after sent the orders</param>
    ''' <param name="poTag">recurrent tag</param>
    Public Function Send(ByVal poCallback As OnOrderSend, ByVal poTag As Object) As List(Of Order)
        ' Holds one new Order per item, in item order. Unlike the pull and revision batches, there
        ' is no success check, so every item yields an Order. If anything throws part-way,
        ' messages already sent at 16 orders stay sent, the rest are not sent, and no update
        ' events are raised.
        Dim loOrders As New List(Of Order)
        Host.EnterLock("OrderSubmissionBatch::Send")
        Try
            ' This batch may contain orders for multiple accounts. 
            ' We will track submitted orders by account so that when we're done
            ' raise a single order update event per account
            Dim loAccountList As New Dictionary(Of Account, List(Of Order))

            Dim liCount As Integer = 0

            ' Grouping ensures orders for the same market+user combo are sent 
            ' in the same message
            Dim loGroups As New Dictionary(Of String, MsgOrderSubmission2)
            For Each loItem As OrderSubmissionItem In moList
                ' A message carries one primary-user flag, so unlinked orders are grouped by it
                ' too; a linked batch stays in one message.
                Dim lsKey As String = loItem.GroupKey
                If OrderLink = OrderLink.None Then lsKey &= "_" & loItem.PrimaryUser
                ' Check to see if we have a message group assigned for this item
                Dim loMsg As MsgOrderSubmission2 = Nothing
                loGroups.TryGetValue(lsKey, loMsg)
                If loMsg Is Nothing Then
                    ' We don't have a group yet, so create one 
                    ' using the current item's data
                    loMsg = New MsgOrderSubmission2
                    loMsg.AccountID = loItem.Account.AccountID
                    loMsg.MarketID = loItem.Market.MarketID
                    loMsg.ExchangeID = loItem.Market.ExchangeID
                    loMsg.Time = HighResolutionDateTime.Now
                    If loItem.ManualOrderIndicator Then
                        loMsg.AppType = ApplicationType.Manual
                    Else
                        loMsg.AppType = ApplicationType.Block
                    End If
                    loMsg.OrderLink = OrderLink
                    ' A new link id is made per message, not per batch. A message is sent and
                    ' dropped once it holds 16 orders, so a linked batch of 20 goes out as two
                    ' messages (16 and 4) with different OrdersLinked values.
                    loMsg.OrdersLinked = Guid.NewGuid.ToString
                    loMsg.HasDecimalPrices = True
                    ' Every order of an unlinked message has this item's PrimaryUser
                    ' setting.
                    If loItem.PrimaryUser = True Then
                        loMsg.PrimaryUser = PrimaryUserType.Primary
                    Else
                        loMsg.PrimaryUser = PrimaryUserType.Secondary
                    End If
                    ' Add the new submission message to the lookup 
                    ' so that others in this batch can use it
                    loGroups(lsKey) = loMsg
                End If

                ' create a wrapper object for holding all the properties of this Order. 
                Dim loOrder As New Order(loItem.Account, loItem.Market)
                ' The Order object will internally set its State to Pending_Submit
                loOrder.CreateSubmit(loItem.Market, loItem.Account, loItem.BuySell, loItem.PriceType, loItem.TimeType, _
                                     loItem.Volume, loItem.LimitPrice, loItem.StopPrice, loItem.Tag, loItem.TrailPrice, loItem.ActivationType, _
                                     loItem.ActivationData, loItem.MaxShow, loItem.User, loItem.MaxVolume, loItem.PrimaryUser)
                ' With any of these link types, Add has ensured every order shares one group key,
                ' so liCount is the order's position in the whole batch. The first order keeps its
                ' own activation, except that AfterCurrent or AfterPrevious become None because
                ' nothing comes before it. Every later order is sent as AfterPrevious, whatever
                ' activation it was given.
                Select Case OrderLink
                    Case OrderLink.OCO, OrderLink.SOO, OrderLink.OSO, OrderLink.Strategy, OrderLink.StrategyForwardTrade
                        ' If this is the second or greater order in the batch, 
                        ' send it as AfterPrevious
                        If liCount > 0 Then
                            loOrder.AddSubmissionOrder(loMsg, ActivationType.AfterPrevious)
                        Else
                            ' Otherwise, add the Order to the appropriate message.
                            ' The first order has no earlier order to follow, so an
                            ' AfterCurrent or AfterPrevious activation is sent as None
                            If (loOrder.ActivationType = ActivationType.AfterCurrent) OrElse (loOrder.ActivationType = ActivationType.AfterPrevious) Then
                                loOrder.AddSubmissionOrder(loMsg, ActivationType.None)
                            Else
                                loOrder.AddSubmissionOrder(loMsg)
                            End If

                        End If
                    Case Else
                        ' Add the Order to the appropriate message
                        loOrder.AddSubmissionOrder(loMsg)
                End Select

                ' Check the account list to see if we've
                ' added the current account before.
                Dim loAcctOrders As List(Of Order) = Nothing
                ' Keyed by the Account object, so all orders for one account land in a single
                ' update event.
                loAccountList.TryGetValue(loItem.Account, loAcctOrders)
                If loAcctOrders Is Nothing Then
                    ' We haven't added the current account before,
                    ' so create a new Order List inside the AccountList.
                    loAcctOrders = New List(Of Order)
                    loAccountList(loItem.Account) = loAcctOrders
                End If
                loAcctOrders.Add(loOrder)
                loOrders.Add(loOrder)
                ' Orders join the account's order list here, before their message is necessarily
                ' sent.
                loItem.Account.Orders.Add(loOrder)
                ' If we've reached our message limit, send the current
                ' message and remove from the Messages pending send list
                If loMsg.Count >= 16 Then
                    Host.SendMessage(loMsg, False)
                    loGroups.Remove(lsKey)
                End If
                liCount += 1
            Next

            ' The callback runs while the host lock is held. By then every Order has been created
            ' and added to Account.Orders, and any full messages have gone out. The remaining
            ' messages and the update events have not happened yet. Exceptions from the callback
            ' are traced and swallowed, so the remaining sends, the events and the lock release
            ' still happen.
            If Not poCallback Is Nothing Then
                Try
                    poCallback(New OrderSendEventArgs(loOrders, poTag))
                Catch ex As Exception
                    Trace.WriteLine("OrderSubmissionBatch::Send Error in user callback: " & ex.ToString, "Error")
                End Try
            End If


            ' Send any remaining messages
            For Each loMsg As MsgOrderSubmission2 In loGroups.Values
                ' Sent after the callback, so the callback sees its Orders before these messages
                ' leave.
                Host.SendMessage(loMsg, False)
            Next

            ' Raise order update events for each account with orders in this batch
            For Each loPair As KeyValuePair(Of Account, List(Of Order)) In loAccountList
                loPair.Key.RaiseOrderUpdate(loPair.Value, False)
            Next
        Finally
            Host.ExitLock("OrderSubmissionBatch::Send")
        End Try
        Return loOrders
    End Function

End Class
