''' <summary>
''' Routes incoming market-data messages from the host to cached Market, Contract and Exchange
''' objects, and offers public lookups, chart-data requests, picker dialogs and user-defined
''' strategy creation. Markets are cached by string ID in moMarketIDs when details messages arrive,
''' and Ident messages add a second index by integer ident that per-market updates can resolve
''' through. Asynchronous lookups register a MarketList in moFilters by FilterID; the matching
''' DetailsMulti reply fills the cache, calls the list back and removes it. Chart traffic goes out
''' through the owned ChartManager and returns through its ProcessChartData event, which either
''' raises internal events or wakes ValidateChartDataCache. Strategy requests wait in moCreateUDS by
''' RequestID until their response arrives.
''' </summary>
Public Class MarketData
    Implements IDisposable

    ''' <summary>
    ''' Owning host; used for sending messages, user roles, remote time and performance counters.
    ''' </summary>
    Private moHost As Host
    ''' <summary>
    ''' Created by the field initialiser before the constructor body runs, so it is available even
    ''' before moHost is assigned.
    ''' </summary>
    Private moExchanges As New ExchangeList(Me)
    ''' <summary>
    ''' Pending asynchronous market lookups keyed by FilterID; entries are added by AddFilter and
    ''' removed once their DetailsMulti reply has been delivered.
    ''' </summary>
    Private moFilters As New Concurrent.ConcurrentDictionary(Of String, MarketList)

    Friend Sub New(ByVal poHost As Host)
        MyBase.New()

        moHost = poHost

        ' Assigning the WithEvents field hooks its ProcessChartData event to
        ' moChartManager_ProcessChartData.
        moChartManager = New ChartManager(moHost)
    End Sub

    ''' <summary>
    ''' Disconnect the market data from the API server
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose chart manager object
        If Not moChartManager Is Nothing Then
            ' Only the chart manager is torn down here; clearing the reference makes a repeated
            ' Dispose skip this block.
            moChartManager.Disconnect()
            moChartManager = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Called after a connection is established; modes other than Full and ReducedMessages leave
    ''' all subscriptions untouched.
    ''' </summary>
    Friend Sub InitialiseConnectionData(ByVal penMode As DriverMode)
        Select Case penMode
            Case DriverMode.Full, DriverMode.ReducedMessages
                ' Resubscribe to anything that still exists
                For Each loMarket As Market In moMarketIDs.Values
                    ' Markets already in the cache resubscribe first, then each exchange
                    ' reinitialises its own state.
                    loMarket.Resubscribe()
                Next

                ' Now reinitialise the exchanges
                For Each loExchange As Exchange In moExchanges
                    loExchange.InitialiseConnectionData()
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Mirror of InitialiseConnectionData, run for every cached market and exchange regardless of
    ''' driver mode.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()
        For Each loMarket As Market In moMarketIDs.Values
            loMarket.DeInitialiseConnectionData()
        Next

        For Each loExchange As Exchange In moExchanges
            loExchange.DeInitialiseConnectionData()
        Next
    End Sub

    Public ReadOnly Property Exchanges() As ExchangeList
        Get
            Return moExchanges
        End Get
    End Property

    ''' <summary>
    ''' Server clock as tracked by the host, for callers that need exchange time rather than local
    ''' time.
    ''' </summary>
    Friend Function RemoteTime() As Date
        Return moHost.RemoteTime
    End Function

#Region "Chart Data Definitions"

    Public Event MarketRFQ(e As MarketRFQEventArgs)
    ''' <summary>
    ''' Wraps subscriber calls so an exception thrown by a user handler is traced instead of
    ''' escaping into message processing; a throwing handler still stops later handlers of the same
    ''' event.
    ''' </summary>
    Private Sub RaiseMarketRFQ(ByVal poMarket As Market, penBuySell As BuySell, piVolume As Integer, psID As String)
        Try
            RaiseEvent MarketRFQ(New MarketRFQEventArgs(poMarket, penBuySell, piVolume, psID))
        Catch loEx As Exception
            Trace.WriteLine("MarketData::RaiseMarketRFQ Error in user event handler: " & loEx.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Internal events carrying chart replies unwrapped by moChartManager_ProcessChartData.
    ''' </summary>
    Friend Event ChartDataBatchResponse(poMsg As Messages.MsgChartDataBatch)
    Friend Event ContractDataResponse(poMsg As Messages.MsgChartContractData)
    Public Event ContractDetails(e As ContractDetailsEventArgs)
    ''' <summary>
    ''' Same guard as RaiseMarketRFQ: handler exceptions are traced, not rethrown.
    ''' </summary>
    Friend Sub RaiseContractDetails(poContract As Contract)
        Try
            RaiseEvent ContractDetails(New ContractDetailsEventArgs(poContract))
        Catch loEx As Exception
            Trace.WriteLine("MarketData::RaiseContractUpdate Error: " & loEx.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Declared WithEvents so its ProcessChartData event is handled by
    ''' moChartManager_ProcessChartData; set to Nothing by Dispose.
    ''' </summary>
    Private WithEvents moChartManager As ChartManager

#End Region

    Friend ReadOnly Property ChartManager() As ChartManager
        Get
            Return moChartManager
        End Get
    End Property

    ''' <summary>
    ''' Primary market cache keyed by MarketID; entries are added only in ProcessDetails.
    ''' </summary>
    Private moMarketIDs As New Concurrent.ConcurrentDictionary(Of String, Market)
    ''' <summary>
    ''' Secondary index keyed by integer ident, filled only by ProcessIdent, so a market reachable
    ''' by ID may not yet be reachable by ident.
    ''' </summary>
    Private moMarketIdents As New Concurrent.ConcurrentDictionary(Of Integer, Market)

    ''' <summary>
    ''' Central dispatcher: per-market messages resolve their Market by ID or ident, contract
    ''' messages resolve their Contract by exchange and contract ID, and exchange-level messages go
    ''' to the exchange list; messages for unknown markets or contracts are dropped without a trace.
    ''' </summary>
    Friend Sub Message(ByVal poMessage As Messages.Message)
        Select Case poMessage.MessageType
            Case Messages.MessageType.Details
                ProcessDetails(poMessage, False)

            Case Messages.MessageType.Ident
                ProcessIdent(poMessage)

            Case Messages.MessageType.DetailsMulti
                ProcessDetailsMulti(poMessage)

            Case Messages.MessageType.MarketDepthSubscribeReject ' can be processed the same as depth updates
                ' A subscribe rejection is converted into a depth message so the market updates
                ' its depth state through the same ProcessDepth path.
                ProcessDepth(New Messages.MsgMarketDepthD(CType(poMessage, Messages.MsgMarketDepthSubscribeReject)))

            Case Messages.MessageType.Depth
                ProcessDepth(poMessage)

            Case Messages.MessageType.DepthTrade
                ProcessDepthTrade(poMessage)

            Case Messages.MessageType.Settlement
                ProcessSettlement(poMessage)

            Case Messages.MessageType.Snapshot
                ProcessSnapshot(poMessage)

            ' Both high/low message types are handled as MsgMarketHighLowD.
            Case Messages.MessageType.HighLow,
             Messages.MessageType.HighLow2
                ProcessHighLow(poMessage)

            Case Messages.MessageType.PriceLimits
                ProcessPriceLimits(poMessage)

            Case Messages.MessageType.RFQ
                ProcessRFQ(poMessage)

            Case Messages.MessageType.TradeVolume
                ProcessTradeVolume(poMessage)

            Case Messages.MessageType.TradeHistory
                ProcessTradeHistory(poMessage)

            Case Messages.MessageType.ContractSnapshotResponse
                ' The contract is looked up from the message's ExchangeID and ContractID; if
                ' either is not cached, the message is ignored.
                With CType(poMessage, Messages.MsgContractSnapshotResponseD)
                    Dim moContract As Contract = GetContract(.ExchangeID, .ContractID)

                    If Not moContract Is Nothing Then
                        moContract.ProcessContractSnapshotResponse(poMessage)
                    End If
                End With
            Case Messages.MessageType.ContractTrade
                With CType(poMessage, Messages.MsgContractTradeD2)
                    Dim moContract As Contract = GetContract(.ExchangeID, .ContractID)

                    If Not moContract Is Nothing Then
                        moContract.ProcessContractTrade(poMessage)
                    End If
                End With
            Case Messages.MessageType.ContractQuoteD
                With CType(poMessage, Messages.MsgContractQuoteD)
                    Dim moContract As Contract = GetContract(.ExchangeID, .ContractID)

                    If Not moContract Is Nothing Then
                        moContract.ProcessContractQuote(poMessage)
                    End If
                End With

            ' Exchange deletion and instrument details are handled by the exchange list, not by
            ' this class.
            Case Messages.MessageType.ExchangeDeleteConfirmRequest
                moExchanges.Message(poMessage)

            Case Messages.MessageType.InstrumentDetails,
                 Messages.MessageType.InstrumentDetailsMulti

                moExchanges.Message(poMessage)

            Case Messages.MessageType.CreateUDSResponse
                ProcessCreateUDSResponse(poMessage)

            Case Else
                ' Unrecognised types are traced as errors and otherwise ignored.
                Trace.WriteLine("MarketData::Message Unexpected MessageType: " & poMessage.MessageType.ToString, "Error")
        End Select
    End Sub

    ''' <summary>
    ''' Handles a DetailsMulti reply; the filter, if found, decides whether existing cached markets
    ''' are refreshed, because IncludeExpired is forwarded as pbIncludeExpired and that flag
    ''' suppresses updates of already-cached markets in ProcessDetails.
    ''' </summary>
    Private Sub ProcessDetailsMulti(ByVal poMessage As Messages.Message)
        Dim loMsg As Messages.MsgMarketDetailsMulti = poMessage
        Dim loFilter As MarketList = Nothing
        ' A reply with no registered filter still populates the cache, but nobody is called back.
        moFilters.TryGetValue(loMsg.FilterID, loFilter)

        Dim lbIncludeExpired As Boolean = False

        If Not loFilter Is Nothing Then
            lbIncludeExpired = loFilter.IncludeExpired
        End If

        ' Add markets to our cache
        Dim loMarkets As List(Of Market) = ProcessDetailsMulti(loMsg, lbIncludeExpired)

        If Not loFilter Is Nothing Then
            If loMarkets.Count > 0 Then
                ' Only for plain whole-contract lookups (no expiry, strategy type -1) is the full
                ' list handed to the first market's contract, which receives all returned markets
                ' together.
                If loFilter.ExpiryDate = 0 AndAlso loFilter.StrategyType = -1 Then
                    loMarkets(0).Contract.ProcessFilterMarket(loMarkets, loFilter.IncludeExpired)
                End If
            End If
            ' Call back with the results
            loFilter.ProcessFilterResult(loMarkets)

            ' Each filter is answered once; removing it after the callback means a later reply
            ' with the same FilterID finds nothing.
            RemoveFilter(loFilter)
        End If
    End Sub

    Friend Sub AddFilter(ByVal poFilter As MarketList)
        ' TryAdd keeps the first filter registered under a FilterID; a duplicate ID is silently
        ' not added.
        moFilters.TryAdd(poFilter.FilterID, poFilter)
    End Sub

    Friend Sub RemoveFilter(ByVal poFilter As MarketList)
        ' Removal is by FilterID, so any filter sharing that ID is the one removed.
        moFilters.TryRemove(poFilter.FilterID, Nothing)
    End Sub

    Private Sub ProcessRFQ(ByVal poMessage As Messages.Message)
        Dim loMsg As Messages.MsgMarketRFQ = poMessage

        ' RFQ messages may identify the market by ID or by ident; see GetMarket(String, Integer)
        ' for which wins.
        Dim loMarket As Market = GetMarket(loMsg.MarketID, loMsg.MarketIdent)

        If Not loMarket Is Nothing Then
            RaiseMarketRFQ(loMarket, loMsg.BuySell, loMsg.Volume, loMsg.RFQID)
        Else
            Trace.WriteLine("MarketData::ProcessRFQ Market not found: " & loMsg.MarketID, "Error")
        End If
    End Sub

    Friend Sub IncrementMarketCount()
        moHost.Performance.IncrementMarketCount()
    End Sub

    Friend Sub DecrementMarketCount()
        ' Any exception from the performance counter is swallowed, unlike IncrementMarketCount.
        Try
            moHost.Performance.DecrementMarketCount()
        Catch ex As Exception

        End Try
    End Sub

    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    ''' <summary>
    ''' Returns a new GUID request ID that ChartDataBatchResponse messages carry back, or an empty
    ''' string when the chart manager does not accept the request.
    ''' </summary>
    Public Function RequestChartDataBatch(psExchangeID As String, psContractID As String, psMarketID As String, penDataType As ChartDataType, pdtStartDate As Date, pdtEndDate As Date, pdtSessStartTime As Date, pdtSessEndTime As Date) As String
        Dim loRequest As New Messages.MsgChartDataBatchRequest

        With loRequest
            ' A fresh GUID per call lets the caller match each asynchronous response to its
            ' request.
            .RequestID = Guid.NewGuid.ToString
            .ExchangeID = psExchangeID
            .ContractID = psContractID
            .MarketID = psMarketID
            .DataType = penDataType
            .TradeDateStart = pdtStartDate
            .TradeDateEnd = pdtEndDate
            .SessionStartTime = pdtSessStartTime
            .SessionEndTime = pdtSessEndTime
            .RequestingApplication = ChartDataRequestApplication.T4Dashboard
        End With

        ' Dates are logged as MM/dd/yyyy and session bounds as HH:mm, so only the time-of-day part
        ' of the session values appears in the trace.
        Tracing.InfoTrace("MarketData.RequestChartDataBatch(), RequestID: {0}, ExchangeID: {1}, ContractID: {2}, MarketID: {3}, DataType: {4}, StartDate: {5:MM/dd/yyyy}, EndDate: {6:MM/dd/yyyy}, Session: {7:HH:mm} to {8:HH:mm}",
                          loRequest.RequestID, psExchangeID, psContractID, psMarketID, penDataType, pdtStartDate, pdtEndDate, pdtSessStartTime, pdtSessEndTime)

        ' The request ID is returned only after RequestChartData reports success, so an empty
        ' string means nothing was sent.
        If moChartManager.RequestChartData(loRequest) Then
            Return loRequest.RequestID
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' moCacheSync serialises whole validations; moCacheWaitSync pairs the outgoing generation
    ''' request with the reply pulse from moChartManager_ProcessChartData.
    ''' </summary>
    Private ReadOnly moCacheSync As New Object
    Private ReadOnly moCacheWaitSync As New Object
    ''' <summary>
    ''' Set in the Finally block, so it becomes True after the first attempt whatever its outcome.
    ''' </summary>
    Private mbCacheValidated As Boolean = False
    ''' <summary>
    ''' Filled by the chart reply handler under moCacheWaitSync and read after the wait ends.
    ''' </summary>
    Private moCacheGeneration As Messages.MsgChartCacheGeneration = Nothing

    ''' <summary>
    ''' Runs at most once per instance: cache disabled, empty cache, failed send, timeout, error and
    ''' success all end with mbCacheValidated set, and later calls return at once.
    ''' </summary>
    Public Sub ValidateChartDataCache()
        SyncLock moCacheSync
            If mbCacheValidated Then
                Return
            End If

            Try
                ' A Return inside the Try still runs the Finally block, so this path also marks
                ' the cache as validated.
                If ChartDataCacheManager.GetConfiguredDiskCacheEnabled = False Then
                    ' Disk cache not enabled skip cache validation
                    Tracing.InfoTrace("MarketData.ValidateChartDataCache(), Cache not enabled.")
                    Return
                End If

                ' Opens the configured disk cache to find its newest generation date, which the
                ' server compares against.
                Dim loCache As New ChartDataCacheManager(ChartDataCacheManager.GetConfiguredDiskCache, ChartDataCacheManager.CacheMode.Enabled)
                Dim ldtMaxGen As Date = loCache.RetrieveMaxCacheGeneration

                ' Comparing with Nothing tests for the default Date value, which is how an empty
                ' cache is reported here.
                If ldtMaxGen = Nothing Then
                    ' No data in cache, skip validation
                    Tracing.InfoTrace("MarketData.ValidateChartDataCache(), Cache empty.")
                    Return
                End If

                Tracing.InfoTrace("MarketData.ValidateChartDataCache(), Requesting expired generation list from server. Max generation: {0:MM/dd/yyyy HH:mm:ss}", ldtMaxGen)

                ' Send a MsgChartCacheGenerationRequest to the server and await a reply
                SyncLock moCacheWaitSync
                    ' The request is sent while moCacheWaitSync is held, so the reply handler
                    ' cannot take the lock and pulse before Monitor.Wait has released it; sending
                    ' outside the lock could lose the pulse and wait the full timeout.
                    Dim loRequest As New Messages.MsgChartCacheGenerationRequest

                    loRequest.CurrentGeneration = ldtMaxGen
                    If moChartManager.RequestChartData(loRequest) Then
                        ' Waits up to 30000 ms (30 seconds); Monitor.Wait releases the lock while
                        ' waiting and retakes it before continuing, whether pulsed or timed out.
                        System.Threading.Monitor.Wait(moCacheWaitSync, 30000)
                    Else
                        Return
                    End If
                End SyncLock

                ' Purging happens only when the server listed at least one exchange generation; a
                ' reply with none changes nothing and logs no error.
                If Not moCacheGeneration Is Nothing AndAlso moCacheGeneration.ExchangeGenerations.Count > 0 Then
                    loCache.PurgeExpiredCacheGenerations(moCacheGeneration)
                Else
                    If moCacheGeneration Is Nothing Then
                        Tracing.ErrorTrace("MarketData.ValidateChartDataCache(), No response from server.")
                    End If

                End If
            Catch loEx As Exception
                Tracing.ErrorTrace("MarketData.ValidateChartDataCache(), Error: {0}", loEx)
            Finally
                ' Marking validated here stops every later call from repeating the server round
                ' trip.
                mbCacheValidated = True
                Tracing.InfoTrace("MarketData.ValidateChartDataCache(), Cache validated.")
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Chart replies are sorted by concrete type: batch data and contract data are re-raised as
    ''' internal events, and cache-generation replies wake the thread waiting in
    ''' ValidateChartDataCache; other message types are ignored.
    ''' </summary>
    Private Sub moChartManager_ProcessChartData(ByVal poMessage As Messages.Message) Handles moChartManager.ProcessChartData
        If TypeOf poMessage Is Messages.MsgChartDataBatch Then
            Dim loMsg As Messages.MsgChartDataBatch = CType(poMessage, Messages.MsgChartDataBatch)

            Tracing.InfoTrace("MarketData.moChartManager_ProcessChartData(), RequestID: {0}, Status: {1}", loMsg.RequestID, loMsg.Status)
            RaiseEvent ChartDataBatchResponse(loMsg)
        ElseIf TypeOf poMessage Is Messages.MsgChartContractData Then
            Dim loMsg As Messages.MsgChartContractData = CType(poMessage, Messages.MsgChartContractData)

            Tracing.InfoTrace("MarketData.moChartManager_ProcessChartData(), RequestID: {0}, Status: {1}", loMsg.RequestID, loMsg.Status)
            RaiseEvent ContractDataResponse(loMsg)
        ElseIf TypeOf poMessage Is Messages.MsgChartCacheGeneration Then
            ' Storing the reply and pulsing under the same lock as the waiter guarantees the
            ' waiter sees moCacheGeneration once it wakes.
            SyncLock moCacheWaitSync
                moCacheGeneration = CType(poMessage, Messages.MsgChartCacheGeneration)
                Tracing.InfoTrace("MarketData.moChartManager_ProcessChartData(), Recieved chart cache generation data.")
                System.Threading.Monitor.Pulse(moCacheWaitSync)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Same request pattern as RequestChartDataBatch: a GUID request ID on success, an empty string
    ''' when the chart manager does not accept the request.
    ''' </summary>
    Public Function RequestMarketTradeVolumeData(psExchangeID As String, psContractID As String, pdtTradeDate As Date) As String
        Dim loRequest As New Messages.MsgChartContractDataRequest

        With loRequest
            .RequestID = Guid.NewGuid.ToString
            .ExchangeID = psExchangeID
            .ContractID = psContractID
            .TradeDate = pdtTradeDate
        End With

        Tracing.InfoTrace("MarketData.RequestMarketTradeVolumeData(), ExchangeID: {0}, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}, RequestID: {3}",
                          psExchangeID, psContractID, pdtTradeDate, loRequest.RequestID)

        If moChartManager.RequestChartData(loRequest) Then
            Return loRequest.RequestID
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Each picker overload opens a new frmContractPicker; any exception from the dialog returns
    ''' the supplied default instead of propagating.
    ''' </summary>
    Public Function ContractPicker(ByRef poDefault As Contract) As Contract
        Try
            Dim frm As New frmContractPicker
            Return frm.DisplayContract(moHost, poDefault, Nothing, Nothing, "")
        Catch ex As Exception
            Return poDefault
        End Try
    End Function

    ''' <summary>
    ''' Same as the single-argument overload, with contract types, strategy types and search text
    ''' passed through to the dialog.
    ''' </summary>
    Public Function ContractPicker(ByRef poDefault As Contract, poContractTypes As List(Of ContractType), poStrategyTypes As List(Of StrategyType), psSearch As String) As Contract
        Try
            Dim frm As New frmContractPicker
            Return frm.DisplayContract(moHost, poDefault, poContractTypes, poStrategyTypes, psSearch)
        Catch ex As Exception
            Return poDefault
        End Try
    End Function

    ''' <summary>
    ''' Market variant of the picker; the ByRef default is not reassigned here, only returned on
    ''' error.
    ''' </summary>
    Public Function MarketPicker(ByRef poDefault As Market) As Market
        Try
            Dim frm As New frmContractPicker
            Return frm.DisplayMarket(moHost, poDefault, Nothing, Nothing, "")
        Catch ex As Exception
            Return poDefault
        End Try
    End Function

    ''' <summary>
    ''' Uses the dialog's historical market display with no type filters or search text.
    ''' </summary>
    Public Function MarketPickerHistorical(ByRef poDefault As Market) As Market
        Try
            Dim frm As New frmContractPicker
            Return frm.DisplayMarketHistorical(moHost, poDefault, Nothing, Nothing, "")
        Catch ex As Exception
            Return poDefault
        End Try
    End Function

    ''' <summary>
    ''' The filter lists come before the default here, and the dialog receives them in a different
    ''' order from DisplayContract.
    ''' </summary>
    Public Function MarketPicker(poContractTypes As List(Of ContractType), poStrategyTypes As List(Of StrategyType), ByRef poDefault As Market) As Market
        Try
            Dim frm As New frmContractPicker
            Return frm.DisplayMarket(moHost, poContractTypes, poStrategyTypes, poDefault, "")
        Catch ex As Exception
            Return poDefault
        End Try
    End Function

    Public Function MarketPicker(poContractTypes As List(Of ContractType), poStrategyTypes As List(Of StrategyType), ByRef poDefault As Market, psSearch As String) As Market
        Try
            Dim frm As New frmContractPicker
            Return frm.DisplayMarket(moHost, poContractTypes, poStrategyTypes, poDefault, psSearch)
        Catch ex As Exception
            Return poDefault
        End Try
    End Function

    ''' <summary>
    ''' Multi-select picker; on error the caller's original list is returned unchanged.
    ''' </summary>
    Public Function MarketPickerMulti(ByRef poDefault As List(Of Market), ByRef poFindMarket As Market) As List(Of Market)
        Try
            Dim frm As New frmContractPicker
            Return frm.DisplayMarketMulti(moHost, poDefault, poFindMarket, Nothing, Nothing, "")
        Catch ex As Exception
            Return poDefault
        End Try
    End Function

    Public Function MarketPickerMulti(ByRef poDefault As List(Of Market), ByRef poFindMarket As Market, poContractTypes As List(Of ContractType), poStrategyTypes As List(Of StrategyType), psSearch As String) As List(Of Market)
        Try
            Dim frm As New frmContractPicker
            Return frm.DisplayMarketMulti(moHost, poDefault, poFindMarket, poContractTypes, poStrategyTypes, psSearch)
        Catch ex As Exception
            Return poDefault
        End Try
    End Function

    ''' <summary>
    ''' User-defined strategy requests awaiting a server response, keyed by RequestID; added in
    ''' SendUDS and removed in ProcessCreateUDSResponse.
    ''' </summary>
    Private moCreateUDS As New Concurrent.ConcurrentDictionary(Of String, CreateUDS)

    ''' <summary>
    ''' Creates a User Defined Strategy
    ''' </summary>
    ''' <param name="penStrategyType">The type of strategy</param>
    ''' <param name="poAccount">An account object that can be used for strategy authentitcation</param>
    ''' <returns>A CreateUDS object for the user to populate</returns>
    ''' <remarks><para>Once the CreateUDS object has been populated the user should call the Send method.</para>
    ''' <para>User defined strategies are only supported for the following strategy types:
    ''' Butterfly, Condor, Double, TradeAggregation</para></remarks>
    Public Function CreateUDS(penStrategyType As StrategyType, poAccount As Account) As CreateUDS
        ' The master user must hold at least one of the four listed roles; otherwise Nothing is
        ' returned and no strategy object is created.
        If moHost.MasterUser.IsInRole("Charting") = False AndAlso
            moHost.MasterUser.IsInRole("ANTS1") = False AndAlso moHost.MasterUser.IsInRole("ANTS2") = False AndAlso moHost.MasterUser.IsInRole("ANTS3") = False Then
            Trace.WriteLine("MarketData::CreateUDS User does not have Advanced Data or Options Pro permission", "T4API")
            Return Nothing
        End If

        ' The strategy object keeps a reference to this instance so its Send can come back through
        ' SendUDS.
        Dim loStrategy As New CreateUDS(Me, penStrategyType, poAccount)

        Return loStrategy
    End Function

    ''' <summary>
    ''' Returns False without sending when a request with the same RequestID is already pending,
    ''' otherwise the host's send result.
    ''' </summary>
    Friend Function SendUDS(poStrategy As CreateUDS) As Boolean
        Dim lbRet As Boolean = False

        ' Registering before sending ensures a fast response can already find its pending request.
        If moCreateUDS.TryAdd(poStrategy.RequestID, poStrategy) Then
            Trace.WriteLine(String.Format("MarketData::SendUDS: {0}", XMLUtil.FormatXML(poStrategy.Details.ToXML)), "T4API")

            ' The request stays registered in moCreateUDS until a response with its RequestID
            ' arrives.
            lbRet = Host.SendMessage(poStrategy.Details, False)
        End If

        Return lbRet
    End Function

    ''' <summary>
    ''' Matches a strategy response to its pending request and hands it over exactly once.
    ''' </summary>
    Private Sub ProcessCreateUDSResponse(ByVal poMessage As Messages.Message)
        Dim loMsg As Messages.MsgCreateUDSResponse = CType(poMessage, Messages.MsgCreateUDSResponse)
        Dim loStrategy As CreateUDS = Nothing

        ' TryRemove both fetches and unregisters, so a second response with the same RequestID is
        ' logged as not found.
        moCreateUDS.TryRemove(loMsg.RequestID, loStrategy)

        If Not loStrategy Is Nothing Then
            Trace.WriteLine(String.Format("MarketData::ProcessCreateUDSResponse: {0}", XMLUtil.FormatXML(loMsg.ToXML)), "T4API")
            loStrategy.ProcessCreateUDSResponse(loMsg)
        Else
            Trace.WriteLine(String.Format("MarketData::ProcessCreateUDSResponse Request not found: {0}", XMLUtil.FormatXML(loMsg.ToXML)), "Warning")
        End If
    End Sub

#Region "GetMarket(s)"
    ''' <summary>
    ''' Linear search over all cached markets for the first whose exchange ID starts with the
    ''' prefix's first underscore segment plus an underscore and whose MarketRef matches; dictionary
    ''' order decides between several matches.
    ''' </summary>
    Public Function GetMarketByRef(psExchangePrefix As String, psMarketRef As String) As Market
        Try
            ' For example, "AB_CD" and "AB" both yield the prefix "AB_", so markets of any
            ' exchange beginning with "AB_" are candidates.
            Dim lsPrefix() As String = psExchangePrefix.Split("_"c)
            Dim lsExchangePrefix As String = lsPrefix(0) & "_"

            For Each loMarket As Market In moMarketIDs.Values
                If loMarket.Exchange.ExchangeID.StartsWith(lsExchangePrefix) AndAlso loMarket.MarketRef = psMarketRef Then
                    Return loMarket
                End If
            Next
        Catch ex As Exception
            ' Exceptions, such as a Nothing prefix, are traced and the method falls through to
            ' return Nothing.
            Trace.WriteLine(String.Format("MarketData::GetMarketByRef [{0}, {1}] Error: {2}", psExchangePrefix, psMarketRef, ex.ToString), "Error")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Cache-only lookup by MarketID; returns Nothing when the market has not been received yet,
    ''' with no server request.
    ''' </summary>
    Public Function GetMarket(ByVal psMarketID As String) As Market
        Dim loMarket As Market = Nothing

        moMarketIDs.TryGetValue(psMarketID, loMarket)

        Return loMarket
    End Function

    Public Sub GetMarket(ByVal psMarketID As String, poCallback As OnMarketListComplete)
        GetMarket(psMarketID, poCallback, Nothing)
    End Sub

    ''' <summary>
    ''' Asynchronous lookup: the MarketList sends the request and receives its result through
    ''' ProcessDetailsMulti, so the callback runs later, not inside this call.
    ''' </summary>
    Public Sub GetMarket(ByVal psMarketID As String, poCallback As OnMarketListComplete, ByVal poTag As Object)
        Dim loFilter As New MarketList(Me, psMarketID, False)

        loFilter.GetMarkets(poCallback, poTag)
    End Sub

    Public Sub GetMarket(ByVal psMarketID As String, pbIncludeExpired As Boolean, poCallback As OnMarketListComplete)
        GetMarket(psMarketID, pbIncludeExpired, poCallback, Nothing)
    End Sub

    ''' <summary>
    ''' Same as the overload above, but pbIncludeExpired is passed to the MarketList, which in turn
    ''' stops ProcessDetailsMulti from refreshing markets already in the cache.
    ''' </summary>
    Public Sub GetMarket(ByVal psMarketID As String, pbIncludeExpired As Boolean, poCallback As OnMarketListComplete, ByVal poTag As Object)
        Dim loFilter As New MarketList(Me, psMarketID, pbIncludeExpired)

        loFilter.GetMarkets(poCallback, poTag)
    End Sub

    ''' <summary>
    ''' A non-blank MarketID takes priority; the ident is only consulted when the ID is Nothing,
    ''' empty or whitespace, so a message carrying both never falls back to the ident.
    ''' </summary>
    Friend Function GetMarket(ByVal psMarketID As String, piMarketIdent As Integer) As Market
        Dim loMarket As Market = Nothing

        ' For example, ID "  " with ident 42 is looked up in moMarketIdents under 42.
        If Not psMarketID Is Nothing AndAlso psMarketID.Trim.Length > 0 Then
            moMarketIDs.TryGetValue(psMarketID, loMarket)
        Else
            moMarketIdents.TryGetValue(piMarketIdent, loMarket)
        End If

        Return loMarket
    End Function

    Public Sub GetMarkets(ByVal psExchangeID As String, ByVal psContractID As String, piExpiryDate As Integer, penStrategyType As StrategyType, pbIncludeExpired As Boolean, poCallback As OnMarketListComplete)
        GetMarkets(psExchangeID, psContractID, piExpiryDate, penStrategyType, pbIncludeExpired, poCallback, Nothing)
    End Sub

    ''' <summary>
    ''' With no expiry and no strategy type the request is served by the contract itself; otherwise
    ''' a MarketList asks the server for the filtered set.
    ''' </summary>
    Public Sub GetMarkets(ByVal psExchangeID As String, ByVal psContractID As String, piExpiryDate As Integer, penStrategyType As StrategyType, pbIncludeExpired As Boolean, poCallback As OnMarketListComplete, ByVal poTag As Object)
        If piExpiryDate = 0 AndAlso penStrategyType = StrategyType.Unknown Then
            Dim loContract As Contract = GetContract(psExchangeID, psContractID)

            If Not loContract Is Nothing Then
                loContract.GetMarkets(pbIncludeExpired, poCallback, poTag)
            Else
                Try
                    ' An unknown contract is reported through the callback with a status rather
                    ' than an exception, and errors in the user's callback are only traced.
                    poCallback.Invoke(New MarketListEventArgs(Nothing, poTag, MarketListEventArgs.StatusType.ContractNotFoundOrPermissioned))
                Catch loEx As Exception
                    Trace.WriteLine("MarketData::GetMarkets Error in user callback: " & loEx.ToString, "Error")
                End Try
            End If
        Else
            ' The filter carries all criteria, and its reply later passes through
            ' ProcessDetailsMulti.
            Dim loFilter As New MarketList(Me, psExchangeID, psContractID, piExpiryDate, penStrategyType, pbIncludeExpired)

            loFilter.GetMarkets(poCallback, poTag)
        End If
    End Sub

    Public Sub GetMarkets(ByVal psExchangeID As String, ByVal psContractID As String, piExpiryDate As Integer, penStrategyType As StrategyType, poCallback As OnMarketListComplete)
        GetMarkets(psExchangeID, psContractID, piExpiryDate, penStrategyType, poCallback, Nothing)
    End Sub

    ''' <summary>
    ''' Convenience overloads below all forward to the full form, defaulting expiry to 0, strategy
    ''' type to Unknown, expired markets to excluded and tag to Nothing where omitted.
    ''' </summary>
    Public Sub GetMarkets(ByVal psExchangeID As String, ByVal psContractID As String, piExpiryDate As Integer, penStrategyType As StrategyType, poCallback As OnMarketListComplete, ByVal poTag As Object)
        GetMarkets(psExchangeID, psContractID, piExpiryDate, penStrategyType, False, poCallback, poTag)
    End Sub

    Public Sub GetMarkets(ByVal psExchangeID As String, ByVal psContractID As String, piExpiryDate As Integer, poCallback As OnMarketListComplete)
        GetMarkets(psExchangeID, psContractID, piExpiryDate, StrategyType.Unknown, False, poCallback, Nothing)
    End Sub

    Public Sub GetMarkets(ByVal psExchangeID As String, ByVal psContractID As String, piExpiryDate As Integer, poCallback As OnMarketListComplete, ByVal poTag As Object)
        GetMarkets(psExchangeID, psContractID, piExpiryDate, StrategyType.Unknown, False, poCallback, poTag)
    End Sub

    Public Sub GetMarkets(ByVal psExchangeID As String, ByVal psContractID As String, poCallback As OnMarketListComplete)
        GetMarkets(psExchangeID, psContractID, 0, StrategyType.Unknown, False, poCallback, Nothing)
    End Sub

    Public Sub GetMarkets(ByVal psExchangeID As String, ByVal psContractID As String, poCallback As OnMarketListComplete, ByVal poTag As Object)
        GetMarkets(psExchangeID, psContractID, 0, StrategyType.Unknown, False, poCallback, poTag)
    End Sub

    Public Sub GetMarkets(ByVal psExchangeID As String, ByVal psContractID As String, pbIncludeExpired As Boolean, poCallback As OnMarketListComplete)
        GetMarkets(psExchangeID, psContractID, 0, StrategyType.Unknown, pbIncludeExpired, poCallback, Nothing)
    End Sub

    Public Sub GetMarkets(ByVal psExchangeID As String, ByVal psContractID As String, pbIncludeExpired As Boolean, poCallback As OnMarketListComplete, ByVal poTag As Object)
        GetMarkets(psExchangeID, psContractID, 0, StrategyType.Unknown, pbIncludeExpired, poCallback, poTag)
    End Sub
#End Region

    ''' <summary>
    ''' Returns Nothing when the exchange list yields no exchange for the ID; otherwise the contract
    ''' lookup result of that exchange.
    ''' </summary>
    Public Function GetContract(ByVal psExchangeID As String, ByVal psContractID As String) As Contract
        Dim loExchange As Exchange = moExchanges(psExchangeID)

        If loExchange Is Nothing Then
            Return Nothing
        Else
            Return loExchange.Contracts(psContractID)
        End If
    End Function

    ''' <summary>
    ''' Each per-market handler below follows one pattern: resolve the market by ID or ident and
    ''' pass the message on, dropping it when the market is not cached.
    ''' </summary>
    Friend Sub ProcessDepth(ByVal poMessage As Messages.Message)
        Dim loMsg As Messages.MsgMarketDepthD = poMessage
        Dim loMarket As Market = GetMarket(loMsg.MarketID, loMsg.MarketIdent)

        If Not loMarket Is Nothing Then
            loMarket.ProcessDepth(loMsg)
        End If
    End Sub

    Friend Sub ProcessDepthTrade(ByVal poMessage As Messages.Message)
        Dim loMsg As Messages.MsgMarketDepthTradeD = poMessage
        Dim loMarket As Market = GetMarket(loMsg.MarketID, loMsg.MarketIdent)

        If Not loMarket Is Nothing Then
            loMarket.ProcessDepthTrade(loMsg)
        End If
    End Sub

    Friend Sub ProcessSettlement(ByVal poMessage As Messages.Message)
        Dim loMsg As Messages.MsgMarketSettlementD = poMessage
        Dim loMarket As Market = GetMarket(loMsg.MarketID, loMsg.MarketIdent)

        If Not loMarket Is Nothing Then
            loMarket.ProcessSettlement(loMsg)
        End If
    End Sub

    Friend Sub ProcessSnapshot(ByVal poMessage As Messages.Message)
        Dim loMsg As Messages.MsgMarketSnapshotD = poMessage
        Dim loMarket As Market = GetMarket(loMsg.MarketID, loMsg.MarketIdent)

        If Not loMarket Is Nothing Then
            loMarket.ProcessSnapshot(loMsg)
        End If
    End Sub

    Friend Sub ProcessHighLow(poMessage As Messages.Message)
        Dim loMsg As Messages.MsgMarketHighLowD = poMessage

        Dim loMarket As Market = GetMarket(loMsg.MarketID, loMsg.MarketIdent)

        If Not loMarket Is Nothing Then
            loMarket.ProcessHighLow(loMsg)
        End If
    End Sub

    Friend Sub ProcessPriceLimits(ByVal poMessage As Messages.Message)
        Dim loMsg As Messages.MsgMarketPriceLimitsD = poMessage
        Dim loMarket As Market = GetMarket(loMsg.MarketID, loMsg.MarketIdent)

        If Not loMarket Is Nothing Then
            loMarket.ProcessPriceLimits(loMsg)
        End If
    End Sub

    Friend Sub ProcessTradeVolume(ByVal poMessage As Messages.Message)
        Dim loMsg As Messages.MsgMarketTradeVolumeD = poMessage
        Dim loMarket As Market = GetMarket(loMsg.MarketID, loMsg.MarketIdent)

        If Not loMarket Is Nothing Then
            loMarket.ProcessTradeVolume(loMsg)
        End If
    End Sub

    Friend Sub ProcessTradeHistory(ByVal poMessage As Messages.Message)
        Dim loMsg As Messages.MsgMarketTradeHistoryD = poMessage
        Dim loMarket As Market = GetMarket(loMsg.MarketID, loMsg.MarketIdent)

        If Not loMarket Is Nothing Then
            loMarket.ProcessTradeHistory(loMsg)
        End If
    End Sub

    ''' <summary>
    ''' Creates and caches a market on first sight; an existing market is refreshed only when
    ''' pbIncludeExpired is False. Returns the cached or new market.
    ''' </summary>
    Friend Function ProcessDetails(ByVal poMessage As Messages.Message, ByVal pbIncludeExpired As Boolean) As Market
        Dim loMsg As Messages.MsgMarketDetails = poMessage
        Dim lbCreated As Boolean = False
        Dim lbUpdated As Boolean = False
        Dim loMarket As Market = GetMarket(loMsg.MarketID, loMsg.MarketIdent)

        ' A new market processes its details before being added to the cache, so other threads
        ' never see it without details.
        If loMarket Is Nothing Then
            loMarket = New Market(Me, loMsg.MarketID)
            lbCreated = True

            loMarket.ProcessDetails(loMsg)
            ' If another thread added the same ID first, TryAdd fails and the returned market is
            ' not the cached one.
            moMarketIDs.TryAdd(loMsg.MarketID, loMarket)
        Else
            ' With pbIncludeExpired True an existing market keeps its current details and its
            ' contract is not notified.
            If Not pbIncludeExpired Then
                loMarket.ProcessDetails(loMsg)
                lbUpdated = True
            End If
        End If

        ' The contract is told about new or refreshed markets, with lbCreated distinguishing the
        ' two.
        If lbCreated OrElse lbUpdated Then
            If Not loMarket.Contract Is Nothing Then
                loMarket.Contract.ProcessFilterMarket(loMarket, lbCreated)
            End If
        End If

        Return loMarket
    End Function

    ''' <summary>
    ''' Binds an integer ident to an already-cached market so later ident-only messages can find it.
    ''' </summary>
    Friend Sub ProcessIdent(ByVal poMessage As Messages.Message)
        Dim loMsg As Messages.MsgMarketIdent = poMessage
        Dim loMarket As Market = Nothing
        moMarketIDs.TryGetValue(loMsg.MarketID, loMarket)

        If Not loMarket Is Nothing Then
            ' AddOrUpdate replaces any market previously bound to this ident.
            moMarketIdents.AddOrUpdate(loMsg.MarketIdent, loMarket, Function(key, existing) loMarket)
        Else
            ' An ident whose MarketID is unknown is unbound, so it can no longer resolve to a
            ' market it used to point at.
            moMarketIdents.TryRemove(loMsg.MarketIdent, Nothing)
            Trace.WriteLine(String.Format("MarketData::ProcessIdent MarketID [{0}] not found for MarketIdent [{1}]", loMsg.MarketID, loMsg.MarketIdent), "Error")
        End If
    End Sub

    ''' <summary>
    ''' Processes each contained details message in order and returns the resulting markets in that
    ''' order; an empty message gives an empty list.
    ''' </summary>
    Friend Function ProcessDetailsMulti(ByVal poMessage As Messages.Message, ByVal pbIncludeExpired As Boolean) As List(Of Market)
        Dim loDetails As Messages.MsgMarketDetailsMulti = poMessage
        Dim loMarkets As New List(Of Market)
        Dim loMarket As Market

        ' Every element goes through ProcessDetails, so the same create-or-refresh rules and
        ' contract notifications apply to each market.
        For Each loMessage As Messages.Message In loDetails
            loMarket = ProcessDetails(loMessage, pbIncludeExpired)
            loMarkets.Add(loMarket)
        Next

        Return loMarkets
    End Function
End Class
