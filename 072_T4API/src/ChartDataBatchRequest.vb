' Gathers chart data for one contract (plus its primary related contracts) or for a single market
' over a range of trade dates, combining batches from a local disk cache with batches requested
' from the server. The contract constructors start asynchronous market-list loads, and each
' callback removes its tag from a pending list and pulses moQueueLock. ProcessRequest must be
' called once after construction. It blocks until those lists arrive, requests from the server
' only the dates the cache lacks, and merges the cached data. It then waits on the same lock for
' responses, which the response handler queues, until no server request is pending, one fails, or
' nothing arrives within the wait limit. The lists, the queue and the per-date dictionary are only
' touched while moQueueLock is held, and ChartDataComplete is raised once processing has started,
' on success or failure.
Imports System.Threading
Imports T4.Messages


''' <summary>
''' Status moves from Initialized to Processing inside ProcessRequest, then to Complete or Failed;
''' Data is only produced once the status is Complete.
''' </summary>
Friend Class ChartDataBatchRequest
    Implements IChartDataRequest

    ' ** Member Variables
    Private ReadOnly MaxQueueWaitTime As Integer = 55000
    ''' <summary>
    ''' Set only by the market constructors and Nothing for contract requests; ProcessRequest tests
    ''' it to choose the log text and whether a market ID is sent.
    ''' </summary>
    Private ReadOnly moMarket As Market
    ''' <summary>
    ''' Set only by the contract constructors; the market constructors leave it Nothing.
    ''' </summary>
    Private ReadOnly moContract As Contract
    Private ReadOnly moMarketData As MarketData
    Private ReadOnly menDataType As ChartDataType
    Private ReadOnly moRequestedDates As DateRange
    ''' <summary>
    ''' Starts Empty and is widened with the part of each cached range inside the requested dates
    ''' and with the date span of each accepted server response.
    ''' </summary>
    Private moProcessedDates As DateRange = DateRange.Empty
    Private ReadOnly mdtSessionStartTime As Date
    Private ReadOnly mdtSessionEndTime As Date
    ''' <summary>
    ''' A new GUID per instance, used in trace lines and exposed as RequestID; it is separate from
    ''' the server request IDs kept in moPendingChartDataRequests.
    ''' </summary>
    Private msRequestID As String
    Private menStatus As ChartDataRequestStatus = ChartDataRequestStatus.Initialized
    Private msFailMessage As String = String.Empty
    Private miRequestProcessTimeMS As Decimal = Decimal.Zero
    ''' <summary>
    ''' One entry per trade date. When the cache, several contracts or several responses give the
    ''' same date, the entry with the higher TTV is kept, so data for different markets on one date
    ''' ends up in a single entry.
    ''' </summary>
    Private moMarketDataHash As New Generic.Dictionary(Of Date, T4.Messages.MsgChartDataBatch.MarketData)
    ''' <summary>
    ''' The first entry is the requested contract or market with an unbounded active window;
    ''' ProcessContractRelations appends related contracts with their own windows.
    ''' </summary>
    Private moRequestContracts As New List(Of ContractSpec)
    ''' <summary>
    ''' Tags of GetMarkets calls whose callbacks have not arrived; ProcessRequest waits until this
    ''' is empty.
    ''' </summary>
    Private moPendingMarketFilters As New List(Of Object)
    ''' <summary>
    ''' MarketID to Market, filled by the market constructor and by market-list callbacks; GetMarket
    ''' reads it when deciding which response data to cache.
    ''' </summary>
    Private moMarkets As New Hashtable
    ''' <summary>
    ''' Server request ID to its requested range and round-trip timer. An entry is removed when its
    ''' response is processed, and an empty dictionary means the request is complete.
    ''' </summary>
    Private moPendingChartDataRequests As New Generic.Dictionary(Of String, ServerBatchRequest)
    ''' <summary>
    ''' Filled by MarketData_ChartDataBatchResponse on the event's thread and drained by
    ''' ProcessRequest, both under moQueueLock.
    ''' </summary>
    Private moResponseQueue As New Queue
    ''' <summary>
    ''' Used both for SyncLock and as the monitor for Wait and PulseAll, so every waiter and
    ''' notifier must use this same object.
    ''' </summary>
    Private ReadOnly moQueueLock As New Object()
    ''' <summary>
    ''' Nothing when the disk cache is disabled; every date in range then goes to the server and
    ''' nothing is cached.
    ''' </summary>
    Private moLocalCache As ChartDataCacheManager
    ''' <summary>
    ''' Built lazily by the Data property and reused after that.
    ''' </summary>
    Private moMarketBarData As MarketChartData = Nothing

    ' ** Constructor
    Friend Sub New(ByVal poContract As Contract, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date, _
                   ByVal pdtStartTime As Date, _
                   ByVal pdtEndTime As Date)
        MyBase.New()
        Me.msRequestID = Guid.NewGuid.ToString
        Me.moContract = poContract
        Me.moMarketData = poContract.Host.MarketData
        Me.menDataType = penDataType
        ' The main contract gets a MinValue to MaxValue window, so the intersection in
        ' ComputeServerRequestDateRange leaves the requested dates unchanged for it.
        Me.moRequestContracts.Add(New ContractSpec(Me.moContract.Exchange.ExchangeID, Me.moContract.ContractID, Date.MinValue, Date.MaxValue))
        Me.moRequestedDates = New DateRange(pdtStartDate, pdtEndDate)
        Me.mdtSessionStartTime = pdtStartTime
        Me.mdtSessionEndTime = pdtEndTime
        ' An end date before the start date is only traced; construction continues with that
        ' range.
        If Not Me.moRequestedDates.IsNormal Then
            Tracing.ErrorTrace("ChartDataBatchRequest.New(), Invalid date range: " & _
                               "Request end date preceeds request start date. Contract: {0}, DataType: {1}, Dates: {2}", _
                               poContract.ContractID, penDataType, Me.moRequestedDates)
        End If
        If ChartDataCacheManager.GetConfiguredDiskCacheEnabled Then
            Me.moLocalCache = New ChartDataCacheManager(ChartDataCacheManager.GetConfiguredDiskCache(), ChartDataCacheManager.CacheMode.Enabled)
        Else
            Me.moLocalCache = Nothing
        End If
        ' ** Initiate contract requests
        SyncLock Me.moQueueLock
            ' Adds the overlapping primary related contracts and registers their own pending
            ' market-list tags before the main contract's tags.
            ProcessContractRelations()
            Dim loTag As Guid = Guid.NewGuid
            Me.moPendingMarketFilters.Add(loTag.ToString)
            ' Two lists are loaded for the main contract, the second with the extra True argument;
            ' each has its own tag, and both callbacks must arrive before processing continues.
            Me.moContract.GetMarkets(0, StrategyType.Normal, AddressOf MarketFilter_MarketListComplete, loTag.ToString)
            Dim loDailyTag As Guid = Guid.NewGuid
            Me.moPendingMarketFilters.Add(loDailyTag.ToString)
            Me.moContract.GetMarkets(0, StrategyType.Normal, True, AddressOf MarketFilter_MarketListComplete, loDailyTag.ToString)
        End SyncLock
    End Sub

    Friend Sub New(ByVal poContract As Contract, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date)
        ' Without session times both are Date.MinValue, which ProcessRequest logs as no session.
        Me.New(poContract, penDataType, pdtStartDate, pdtEndDate, Date.MinValue, Date.MinValue)
    End Sub

    Friend Sub New(ByVal poContract As Contract, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date, _
                   ByVal pdtStartTime As Date, _
                   ByVal pdtEndTime As Date, _
                   ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Me.New(poContract, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime)
        ' The callback is attached after the full constructor has run, so it is subscribed before
        ' ProcessRequest can raise the event.
        AddHandler ChartDataComplete, poCallback
    End Sub

    Friend Sub New(ByVal poContract As Contract, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date, _
                   ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Me.New(poContract, penDataType, pdtStartDate, pdtEndDate, Date.MinValue, Date.MinValue, poCallback)
    End Sub

    Friend Sub New(ByVal poMarket As Market, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date, _
                   ByVal pdtStartTime As Date, _
                   ByVal pdtEndTime As Date)
        ' The market form issues no GetMarkets calls and loads no relations, so
        ' moPendingMarketFilters stays empty and ProcessRequest does not wait for market lists.
        MyBase.New()
        Me.msRequestID = Guid.NewGuid.ToString
        Me.moMarket = poMarket
        Me.moMarketData = moMarket.Host.MarketData
        Me.menDataType = penDataType
        ' Only the market's own exchange and contract are requested, with an unbounded active
        ' window.
        Me.moRequestContracts.Add(New ContractSpec(Me.moMarket.ExchangeID, Me.moMarket.ContractID, Date.MinValue, Date.MaxValue))
        Me.moRequestedDates = New DateRange(pdtStartDate, pdtEndDate)
        Me.mdtSessionStartTime = pdtStartTime
        Me.mdtSessionEndTime = pdtEndTime
        Me.mdtSessionStartTime = pdtStartTime
        Me.mdtSessionStartTime = pdtStartTime

        ' As with the contract form, a reversed range is traced but not rejected.
        If Not Me.moRequestedDates.IsNormal Then
            Tracing.ErrorTrace("ChartDataBatchRequest(), Invalid date range: " & _
                               "Request end date preceeds request start date. Market: {0}, DataType: {1}, Dates: {2}", _
                               moMarket.MarketID, penDataType, Me.moRequestedDates)
        End If

        If ChartDataCacheManager.GetConfiguredDiskCacheEnabled Then
            Me.moLocalCache = New ChartDataCacheManager(ChartDataCacheManager.GetConfiguredDiskCache(), ChartDataCacheManager.CacheMode.Enabled)
        Else
            Me.moLocalCache = Nothing
        End If

        ' Registered directly so GetMarket can find it when responses are filtered for caching.
        Me.moMarkets(Me.moMarket.MarketID) = Me.moMarket
    End Sub

    Friend Sub New(ByVal poMarket As Market, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date)
        Me.New(poMarket, penDataType, pdtStartDate, pdtEndDate, Date.MinValue, Date.MinValue)
    End Sub

    Friend Sub New(ByVal poMarket As Market, _
                   ByVal penDataType As ChartDataType, _
                   ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date, _
                   ByVal pdtStartTime As Date, _
                   ByVal pdtEndTime As Date, _
                   ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Me.New(poMarket, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime)
        AddHandler ChartDataComplete, poCallback
    End Sub

    Friend Sub New(ByVal poMarket As Market, _
                   ByVal penDataType As ChartDataType, _
                    ByVal pdtStartDate As Date, _
                   ByVal pdtEndDate As Date, _
                   ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Me.New(poMarket, penDataType, pdtStartDate, pdtEndDate, Date.MinValue, Date.MinValue, poCallback)
    End Sub

    ' ** Events
    Public Event ChartDataComplete As IChartDataRequest.ChartDataCompleteEventHandler Implements IChartDataRequest.ChartDataComplete
    Private Sub RaiseChartDataComplete()
        Try
            ' Handler exceptions are caught and traced, so a failing subscriber cannot throw out
            ' of ProcessRequest's Finally block.
            RaiseEvent ChartDataComplete(Me)
        Catch ex As Exception
            Trace.WriteLine("ChartDataBatchRequest::RaiseChartDataComplete Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ' ** Properties
    Public ReadOnly Property Status() As ChartDataRequestStatus Implements IChartDataRequest.Status
        Get
            Return Me.menStatus
        End Get
    End Property

    Public ReadOnly Property Market() As Market
        Get
            Return Me.moMarket
        End Get
    End Property

    Public ReadOnly Property Contract() As Contract
        Get
            Return Me.moContract
        End Get
    End Property

    Public ReadOnly Property RequestedDataType() As ChartDataType Implements IChartDataRequest.RequestedDataType
        Get
            Return Me.menDataType
        End Get
    End Property

    Public ReadOnly Property RequestID() As String Implements IChartDataRequest.RequestID
        Get
            Return Me.msRequestID
        End Get
    End Property

    Public ReadOnly Property StatusMessage() As String Implements IChartDataRequest.StatusMessage
        Get
            Return Me.msFailMessage
        End Get
    End Property

    Public ReadOnly Property TradeDatesRequested As DateRange Implements IChartDataRequest.TradeDatesRequested
        Get
            Return Me.moRequestedDates
        End Get
    End Property

    Public ReadOnly Property TradeDatesProcessed As DateRange Implements IChartDataRequest.TradeDatesProcessed
        Get
            Return moProcessedDates
        End Get
    End Property

    Public ReadOnly Property RequestedStartTime As Date Implements IChartDataRequest.RequestedStartTime
        Get
            Return mdtSessionStartTime
        End Get
    End Property

    Public ReadOnly Property RequestedEndTime As Date Implements IChartDataRequest.RequestedEndTime
        Get
            Return mdtSessionEndTime
        End Get
    End Property

    Public ReadOnly Property Data() As MarketChartData Implements IChartDataRequest.Data
        Get
            ' Returns Nothing while processing or after a failure.
            If Me.menStatus <> ChartDataRequestStatus.Complete Then Return Nothing
            If Me.moMarketBarData Is Nothing Then
                ' ** Load data bars for valid processed markets
                Dim loMarketData As New List(Of T4.Messages.MsgChartDataBatch.MarketData)
                ' Copies the per-date values, which carry no guaranteed order, so they can be
                ' sorted.
                For Each loDataBar As T4.Messages.MsgChartDataBatch.MarketData In Me.moMarketDataHash.Values
                    loMarketData.Add(loDataBar)
                Next
                ' Sorted ascending by trade date with MarketDataComparer before being wrapped.
                loMarketData.Sort(New MarketDataComparer)
                Me.moMarketBarData = New MarketChartData(loMarketData, Me.menDataType)
            End If
            Return Me.moMarketBarData
        End Get
    End Property

    Public ReadOnly Property TradeDaysProcessed() As Integer Implements IChartDataRequest.TradeDaysProcessed
        Get
            ' Counts distinct trade dates held, from both cache and server responses.
            Return Me.moMarketDataHash.Count
        End Get
    End Property

    Public ReadOnly Property TotalProcessTime() As Decimal Implements IChartDataRequest.TotalProcessTime
        Get
            ' Zero until ProcessRequest's Finally block stores the elapsed time, which includes
            ' waiting for market lists.
            Return Me.miRequestProcessTimeMS
        End Get
    End Property

    Public Function GetMarket(ByVal psMarketID As String) As Market Implements IChartDataRequest.GetMarket
        ' Unknown market IDs return Nothing, which makes ProcessMessage leave that data out of the
        ' cache.
        If Me.moMarkets.ContainsKey(psMarketID) Then
            Return CType(Me.moMarkets.Item(psMarketID), Market)
        Else
            Return Nothing
        End If
    End Function

    ' ** Methods
    Friend Sub ProcessRequest(ByVal state As Object)
        ' The Object parameter lets this be passed where a one-argument callback, such as a
        ' thread-pool work item, is expected; the state is ignored.
        ProcessRequest()
    End Sub
    ''' <summary>
    ''' Runs the whole request on the calling thread and blocks until it finishes, fails or times
    ''' out.
    ''' </summary>
    Friend Sub ProcessRequest()

        ' ** Ensure cache is still valid
        Me.moMarketData.ValidateChartDataCache()

        ' ** Check request status
        If Me.menStatus <> ChartDataRequestStatus.Initialized Then
            ' A second call is only traced and returns without raising ChartDataComplete again.
            Tracing.ErrorTrace("ChartDataBatchRequest.ProcessRequest(), {0}, ProcessRequest() must only be called one time for the life of the request. Status: {1}", _
                               Me.msRequestID, Me.menStatus)
            Exit Sub
        End If
        ' Set before any waiting, so a concurrent second call is also rejected.
        Me.menStatus = ChartDataRequestStatus.Processing

        ' ** Load session times
        Dim lsSessionTime As String
        ' No session window when the start is MinValue or equals the end; for example, a start of
        ' 08:30 and an end of 15:15 are logged as "08:30 to 15:15". The text is only used for
        ' logging.
        If (Me.mdtSessionStartTime = Date.MinValue) OrElse (Me.mdtSessionStartTime = Me.mdtSessionEndTime) Then
            lsSessionTime = String.Format("None")
        Else
            lsSessionTime = String.Format("{0:HH:mm} to {1:HH:mm}", Me.mdtSessionStartTime, Me.mdtSessionEndTime)
        End If

        If Not Me.moMarket Is Nothing Then
            Tracing.InfoTrace("ChartDataBatchRequest.ProcessRequest(), {0}, " & _
                              "Processing 'Market' request: MarketID: {1}, DataType: {2}, Dates: {3}, Session: {4} ...", _
                              Me.msRequestID, Me.moMarket.MarketID, Me.menDataType, Me.moRequestedDates, lsSessionTime)
        Else
            Tracing.InfoTrace("ChartDataBatchRequest.ProcessRequest(), {0}, " & _
                              "Processing 'Contract' request: ContractID: {1}, DataType: {2}, Dates: {3}, Session: {4} ...", _
                              Me.msRequestID, Me.moContract.ContractID, Me.menDataType, Me.moRequestedDates, lsSessionTime)
        End If
        ' Started before the market-list wait, so TotalProcessTime includes that wait.
        Dim loPerfTimer As New PerformanceTimer(True)

        ' ** Wait to process until markets are loaded
        SyncLock Me.moQueueLock
            ' Rechecked after every pulse because each callback pulses separately; with three tags
            ' pending, three callbacks are needed. This wait has no timeout.
            Do While Me.moPendingMarketFilters.Count > 0
                Tracing.InfoTrace("ChartDataBatchRequest.ProcessRequest(), {0}, Waiting for markets to load.", Me.msRequestID)
                Monitor.Wait(Me.moQueueLock)
            Loop
        End SyncLock
        Tracing.InfoTrace("ChartDataBatchRequest.ProcessRequest(), {0}, Markets loaded, proceeding with request.", Me.msRequestID)

        ' ** Subscribe to callback events
        AddHandler Me.moMarketData.ChartDataBatchResponse, AddressOf MarketData_ChartDataBatchResponse

        ' Empty for contract requests; the cache and server calls receive it as the market ID.
        Dim lsMarketID As String = String.Empty
        If Not Me.moMarket Is Nothing Then lsMarketID = Me.moMarket.MarketID

        Try
            ' Stays empty when there is no local cache, so the full contract window is requested
            ' from the server.
            Dim loCacheRanges As New List(Of DateRange)
            Dim loAllCacheRanges As New List(Of DateRange)

            ' Held for the rest of processing; Monitor.Wait releases it while waiting so the
            ' response handler can queue messages.
            SyncLock Me.moQueueLock
                ' ** Initiate server requests for contracts that are not in the local cache.
                For Each loContract As ContractSpec In Me.moRequestContracts
                    ' ** Determine which trade dates should be requested from the server
                    If Not Me.moLocalCache Is Nothing Then
                        ' Cached ranges per contract. They are also gathered in loAllCacheRanges
                        ' so the processed dates can be marked after the cached data is loaded.
                        loCacheRanges = Me.moLocalCache.RetrieveBatchDateRanges(loContract.ExchangeID, _
                                                                                loContract.ContractID, _
                                                                                lsMarketID, _
                                                                                Me.menDataType, _
                                                                                Me.mdtSessionStartTime, _
                                                                                Me.mdtSessionEndTime, _
                                                                                Me.moRequestedDates)
                        loAllCacheRanges.AddRange(loCacheRanges)
                    End If
                    ' Gives the parts of the requested dates inside this contract's window that
                    ' the cache does not cover; each part becomes a separate server request.
                    Dim loRequest As List(Of DateRange) = ComputeServerRequestDateRange(loCacheRanges, loContract.ActiveDates, Me.moRequestedDates)
                    For Each loServerDateRange As DateRange In loRequest
                        Dim lsRequestID As String = Me.moMarketData.RequestChartDataBatch(loContract.ExchangeID, _
                                                                                                 loContract.ContractID, _
                                                                                                 lsMarketID, _
                                                                                                 Me.menDataType, _
                                                                                                 loServerDateRange.StartDate, _
                                                                                                 loServerDateRange.EndDate, _
                                                                                                 Me.mdtSessionStartTime, _
                                                                                                 Me.mdtSessionEndTime)
                        ' An empty ID means the send failed and the whole request fails. The
                        ' Finally block still unsubscribes and raises ChartDataComplete.
                        If String.IsNullOrEmpty(lsRequestID) Then
                            Tracing.ErrorTrace("ChartDataBatchRequest.ProcessRequest(), {0}, Failed to send request to server.")
                            Me.menStatus = ChartDataRequestStatus.Failed
                            Me.msFailMessage = "Failed to send request to server."
                            Exit Sub
                        End If
                        ' Dictionary.Add throws on a duplicate ID, which the Catch turns into a
                        ' failed request.
                        Me.moPendingChartDataRequests.Add(lsRequestID, New ServerBatchRequest(lsRequestID, loServerDateRange))
                    Next
                Next

                ' ** Retrieve cached data
                If Not Me.moLocalCache Is Nothing Then
                    For Each loContract As ContractSpec In Me.moRequestContracts
                        Dim loChartData As List(Of T4.Messages.MsgChartDataBatch.MarketData) = _
                            Me.moLocalCache.RetrieveBatchData(loContract.ExchangeID, loContract.ContractID, lsMarketID, _
                            Me.menDataType, Me.mdtSessionStartTime, Me.mdtSessionEndTime, Me.moRequestedDates)
                        For Each loMarketData As T4.Messages.MsgChartDataBatch.MarketData In loChartData
                            ' ** Load data into local hash and keep highest TTV for each trade date
                            Dim oExistingData As T4.Messages.MsgChartDataBatch.MarketData = Nothing
                            ' Keeps the higher TTV for a date. For example, existing TTV 100 and
                            ' new TTV 120 replaces the entry, while equal values keep the existing
                            ' one.
                            If Me.moMarketDataHash.TryGetValue(loMarketData.TradeDate, oExistingData) Then
                                If oExistingData.TTV < loMarketData.TTV Then
                                    Me.moMarketDataHash.Item(loMarketData.TradeDate) = loMarketData
                                End If
                            Else
                                Me.moMarketDataHash.Add(loMarketData.TradeDate, loMarketData)
                            End If
                        Next
                    Next
                    For Each loCache As DateRange In loAllCacheRanges
                        ' Only the part of each cached range inside the requested dates counts as
                        ' processed.
                        Me.moProcessedDates = Me.moProcessedDates.Expanded(DateRange.Intersection(Me.moRequestedDates, loCache))
                    Next
                End If

                ' When everything was served from cache, no server request is pending, so the
                ' status becomes Complete and the wait loop is skipped.
                If Me.moPendingChartDataRequests.Count = 0 Then Me.menStatus = ChartDataRequestStatus.Complete

                While Me.menStatus = ChartDataRequestStatus.Processing
                    ' Monitor.Wait returns False on timeout. It is treated as a timeout only when
                    ' the queue is also empty, so a message queued just as the wait expired is
                    ' still processed.
                    If Not Monitor.Wait(Me.moQueueLock, Me.MaxQueueWaitTime) AndAlso Me.moResponseQueue.Count = 0 Then
                        ' ** The queue timed out, abort.
                        If Me.moPendingChartDataRequests.Count > 0 Then
                            ' Timing out with requests still pending fails the request. With none
                            ' pending the loop exits, and the check after it sets the final
                            ' status.
                            Tracing.ErrorTrace("ChartDataBatchRequest.ProcessRequest(), {0}, Request TIMEOUT.", Me.msRequestID)
                            Me.menStatus = ChartDataRequestStatus.Failed
                            Me.msFailMessage = "Request timed out waiting for a response from the server."
                            Exit Sub
                        Else ' end if pending requests > 0
                            Exit While
                        End If
                    Else ' process queue
                        ' Drains the whole queue; a message may add a follow-up request to the
                        ' pending dictionary.
                        While Me.moResponseQueue.Count > 0
                            ' ** Process message
                            Dim loMsg As T4.Messages.MsgChartDataBatch = CType(Me.moResponseQueue.Dequeue(), T4.Messages.MsgChartDataBatch)
                            ProcessMessage(loMsg)
                            ' Stops draining on a failure, and the outer loop ends because the
                            ' status is no longer Processing.
                            If Me.menStatus = ChartDataRequestStatus.Failed Then Exit While
                        End While
                    End If ' timeout
                    ' ** Check request complete status
                    If Me.moPendingChartDataRequests.Count = 0 Then
                        Me.menStatus = ChartDataRequestStatus.Complete
                        Exit While
                    End If ' request complete?
                End While ' status = processing
                ' Leaving the loop still in Processing counts as a failure, but any message
                ' already stored is kept.
                If Me.menStatus = ChartDataRequestStatus.Processing Then
                    Me.menStatus = ChartDataRequestStatus.Failed
                    If String.IsNullOrEmpty(Me.msFailMessage) Then Me.msFailMessage = "Request failed."
                End If
            End SyncLock ' lock moQueueLock
        Catch ex As Exception
            ' Any exception during processing ends as Failed with a generic message.
            Tracing.ErrorTrace("ChartDataBatchRequest.ProcessRequest(), {0}, Error during processing: {1}", Me.msRequestID, ex)
            Me.menStatus = ChartDataRequestStatus.Failed
            Me.msFailMessage = "Request failed."
        Finally
            ' ** Unsubscribe from callback events
            RemoveHandler Me.moMarketData.ChartDataBatchResponse, AddressOf MarketData_ChartDataBatchResponse

            ' ** Record run time
            Me.miRequestProcessTimeMS = loPerfTimer.StopMilliseconds
            ' The Finally block runs on every exit after the status check, including each Exit Sub
            ' inside the Try.
            Tracing.InfoTrace("ChartDataBatchRequest.ProcessRequest(), {0}, Request complete. Status: {1}, " & _
                          "Process Time: {2:N0}ms", Me.msRequestID, Me.menStatus, Me.miRequestProcessTimeMS)
            ' Raised on success and on failure alike, so subscribers must check Status.
            RaiseChartDataComplete()
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the ProcessRequest thread with moQueueLock held. Failed and NoPermission responses
    ''' fail the whole request without removing the pending entry.
    ''' </summary>
    Private Sub ProcessMessage(ByVal poMsg As T4.Messages.MsgChartDataBatch)
        If poMsg.Status = ChartRequestStatus.Failed Then
            Tracing.ErrorTrace("ChartDataBatchRequest.ProcessMessage(), {0}, Chart data request {1} failed.", Me.msRequestID, poMsg.RequestID)
            Me.menStatus = ChartDataRequestStatus.Failed
            Me.msFailMessage = "Chart data request failed."
            Exit Sub
        End If
        If poMsg.Status = ChartRequestStatus.NoPermission Then
            Tracing.ErrorTrace("ChartDataBatchRequest.ProcessMessage(), {0}, Chart data request {1} failed - No Permission.", Me.msRequestID, poMsg.RequestID)
            Me.menStatus = ChartDataRequestStatus.Failed
            Me.msFailMessage = "No Permission."
            Exit Sub
        End If
        Dim loRequest As ServerBatchRequest = Nothing
        ' A response whose ID is not pending fails the request.
        If Not Me.moPendingChartDataRequests.TryGetValue(poMsg.RequestID, loRequest) Then
            Tracing.ErrorTrace("ChartDataBatchRequest.ProcessMessage(), {0}, Unable to locate request details for server response {1}.", _
                               Me.msRequestID, poMsg.RequestID)
            Me.menStatus = ChartDataRequestStatus.Failed
            Exit Sub
        End If

        ' ** Determine if additional data should be requested
        If poMsg.Status <> ChartRequestStatus.TooMuchData AndAlso _
           Not loRequest.RequestDates.Equals(New DateRange(poMsg.TradeDateStart, poMsg.TradeDateEnd)) Then
            ' When the response covers a different range than requested, and is not TooMuchData,
            ' the part before the response start is requested again. For example, a request for
            ' 1–31 Mar answered with 10–31 Mar triggers a new request for 1–9 Mar.
            Tracing.InfoTrace("ChartDataBatchRequest.ProcessContractDataMessage(), {0}, Chart data received for TradeDates: " & _
                              "{1:MM/dd/yyyy} to {2:MM/dd/yyyy}, Requested: {3}", Me.msRequestID, poMsg.TradeDateStart, poMsg.TradeDateEnd, _
                              loRequest.RequestDates)
            Dim loMissingDates As New DateRange(loRequest.RequestDates.StartDate, poMsg.TradeDateStart.AddDays(-1))
            ' IsNormal is false when the response starts on or before the requested start, so
            ' nothing earlier is missing and the mismatch fails the request.
            If loMissingDates.IsNormal Then
                ' ** Request the missing range
                Dim lsRequestID As String = moMarketData.RequestChartDataBatch(poMsg.ExchangeID, _
                                                                                poMsg.ContractID, _
                                                                                poMsg.MarketID, _
                                                                                poMsg.DataType, _
                                                                                loMissingDates.StartDate, _
                                                                                loMissingDates.EndDate, _
                                                                                Me.mdtSessionStartTime, _
                                                                                Me.mdtSessionEndTime)
                ' ** Add new request to the hash
                If String.IsNullOrEmpty(lsRequestID) Then
                    Tracing.ErrorTrace("ChartDataBatchRequest.ProcessMessage(), {0}, Failed to send request to server.")
                    Me.menStatus = ChartDataRequestStatus.Failed
                    Exit Sub
                End If
                ' The follow-up is added before the current entry is removed, so the pending count
                ' does not reach zero between them.
                Me.moPendingChartDataRequests.Add(lsRequestID, New ServerBatchRequest(lsRequestID, loMissingDates))
            Else
                Tracing.ErrorTrace("ChartDataBatchRequest.ProcessMessage(), Unable to request additional data.")
                Me.menStatus = ChartDataRequestStatus.Failed
                Exit Sub
            End If
        Else
            Tracing.InfoTrace("ChartDataBatchRequest.ProcessMessage(), {0}, Chart data received for TradeDates: {1:MM/dd/yyyy} to {2:MM/dd/yyyy}, NoCache: {3}", Me.msRequestID, poMsg.TradeDateStart, poMsg.TradeDateEnd, (poMsg.Flags And ChartDataResponseFlags.NoCache) = ChartDataResponseFlags.NoCache)
        End If

        ' ** Remove the returned request from the pending request hash
        Me.moPendingChartDataRequests.Remove(poMsg.RequestID)

        ' ** Process the response unless the request was too large
        If poMsg.Status = ChartRequestStatus.TooMuchData Then
            ' A TooMuchData response is dropped after its entry is removed; its dates are not
            ' marked processed, yet the request can still complete without them.
            Tracing.InfoTrace("ChartDataBatchRequest.ProcessMessage(), {0}, Chart data request exceeds allowable data limits.", Me.msRequestID)
            Exit Sub
        End If

        ' ** Expand the dates successfully processed by the request
        Me.moProcessedDates = Me.moProcessedDates.Expanded(New DateRange(poMsg.TradeDateStart, poMsg.TradeDateEnd))

        ' ** Cache the data
        If (poMsg.Flags And ChartDataResponseFlags.NoCache) <> ChartDataResponseFlags.NoCache AndAlso _
           Not Me.moLocalCache Is Nothing Then
            ' ** The new data is cached in batches based on the latest cached date.
            Dim loCacheDateRange As DateRange = DateRange.Empty
            ' Only data for known markets whose trade date is strictly earlier than the market's
            ' current trade date is cached.
            Dim loNewData As New List(Of T4.Messages.MsgChartDataBatch.MarketData)
            For Each loMsgData As T4.Messages.MsgChartDataBatch.MarketData In poMsg.BatchData
                Dim loMarket As Market = GetMarket(loMsgData.MarketID)
                If Not loMarket Is Nothing AndAlso loMarket.GetTradeDate > loMsgData.TradeDate Then
                    loNewData.Add(loMsgData)
                    ' ** Expand cache range
                    loCacheDateRange = loCacheDateRange.Expanded(loMsgData.TradeDate)
                End If
            Next
            ' The cache range is widened back to the response's first trade date so leading dates
            ' without data are recorded as cached. For example, a response for 1–10 Mar with
            ' cacheable data from 3 to 8 Mar caches the range 1–8 Mar.
            If Not loCacheDateRange.IsEmpty Then
                ' ** Include empty cache dates from TradeDateStart to the msg max date
                If poMsg.TradeDateStart < loCacheDateRange.StartDate Then loCacheDateRange = loCacheDateRange.Expanded(poMsg.TradeDateStart)
                If Not loCacheDateRange.IsEmpty AndAlso loNewData.Count > 0 Then
                    Me.moLocalCache.CacheChartBatchData(poMsg.ExchangeID, poMsg.ContractID, poMsg.MarketID, poMsg.DataType, _
                                                        poMsg.SessionStartTime, poMsg.SessionEndTime, loCacheDateRange, _
                                                        loNewData, poMsg.CacheGenerationDate)
                End If
            End If
        End If

        ' All response data is merged regardless of the cache filter, keeping the higher TTV per
        ' trade date.
        For Each loMarketData As T4.Messages.MsgChartDataBatch.MarketData In poMsg.BatchData
            Dim loExisting As T4.Messages.MsgChartDataBatch.MarketData = Nothing
            If Me.moMarketDataHash.TryGetValue(loMarketData.TradeDate, loExisting) Then
                If loExisting.TTV < loMarketData.TTV Then moMarketDataHash.Item(loMarketData.TradeDate) = loMarketData
            Else
                moMarketDataHash.Add(loMarketData.TradeDate, loMarketData)
            End If
        Next

    End Sub

    ' ** Compute the range of dates that should be requested from the server.
    Private Function ComputeServerRequestDateRange(ByVal poCacheRanges As List(Of DateRange), _
                                                   ByVal poContractRange As DateRange, _
                                                   ByVal poRequestRange As DateRange) As List(Of DateRange)
        ' Trims the request to the contract's active window, then subtracts each cached range from
        ' every remaining piece. A cached range inside a piece can leave two pieces on either side
        ' of it, each sent as its own server request.
        Dim loQueue As New List(Of DateRange)

        ' ** Request the intersection of the request dates and the contract dates
        '    This trims request dates that fall before the front or beyond the back of a contract
        poRequestRange = DateRange.Intersection(poRequestRange, poContractRange)

        ' A request entirely outside the contract's window yields no server requests.
        If poRequestRange.IsEmpty Then Return loQueue

        ' ** Exclude the trade dates that have already been cached.
        loQueue.Add(poRequestRange)
        For Each loExistingDateRange As DateRange In poCacheRanges
            Dim loModQueue As New List(Of DateRange)
            For Each loRangeQueue As DateRange In loQueue
                loModQueue.AddRange(DateRange.Remove(loRangeQueue, loExistingDateRange))
            Next
            loQueue = loModQueue
        Next

        Return loQueue
    End Function

    ' ** Related contract market and daily market filters must be established before processing requests.
    Private Sub ProcessContractRelations()
        ' Called from the constructor while moQueueLock is already held; SyncLock is reentrant for
        ' the same thread, so the nested lock below does not block.
        Tracing.InfoTrace("ChartDataBatchRequest.ProcessContractRelations(), Contract relations loaded. {0} related contracts.", _
                          moContract.Relations.Count)
        SyncLock Me.moQueueLock
            For Each poRelated As ContractRelation In Me.moContract.Relations
                ' Only relations of the same contract type with priority 0 and a window
                ' overlapping the requested dates are added.
                If Me.moContract.ContractType = poRelated.ContractType AndAlso _
                   poRelated.Priority = 0 Then ' ** Only load primary contracts.
                    Dim loDateRange As New DateRange(poRelated.StartDate, poRelated.EndDate)
                    If Me.moRequestedDates.Intersects(loDateRange) Then
                        Me.moRequestContracts.Add(New ContractSpec(poRelated.ExchangeID, poRelated.ContractID, poRelated.StartDate, poRelated.EndDate))
                        ' The current market list is loaded only when the relation ends at or
                        ' after the host's remote time; the list requested with the True argument
                        ' is loaded for every added relation.
                        If poRelated.EndDate >= Me.moContract.Host.RemoteTime Then
                            Dim loCurrent As Guid = Guid.NewGuid
                            Me.moPendingMarketFilters.Add(loCurrent)
                            Me.moContract.GetMarkets(0, StrategyType.Normal, AddressOf MarketFilter_MarketListComplete, loCurrent)
                        End If
                        Dim loDaily As Guid = Guid.NewGuid
                        Me.moPendingMarketFilters.Add(loDaily)
                        Me.moContract.GetMarkets(0, StrategyType.Normal, True, AddressOf MarketFilter_MarketListComplete, loDaily)
                    End If
                End If
            Next
        End SyncLock
    End Sub

    ' ** Market list callback for related markets.
    Private Sub MarketFilter_MarketListComplete(ByVal e As MarketListEventArgs)
        ' Tags not in the pending list are traced and ignored without a pulse. Otherwise the tag
        ' is removed, its markets are stored (later lists overwrite the same IDs), and PulseAll
        ' wakes ProcessRequest.
        SyncLock Me.moQueueLock
            If Not Me.moPendingMarketFilters.Contains(e.Tag) Then
                Tracing.ErrorTrace("ChartDataBatchRequest.MarketFilter_MarketListComplete(), " & _
                                  "Unexpected Markets recieved for Exchg: {0}, Contract: {1}. " & _
                                  "Tag: {2}, {3} filters pending.", _
                                  e.Markets.ExchangeID, _
                                  e.Markets.ContractID, _
                                  e.Tag, Me.moPendingMarketFilters.Count)
                Exit Sub
            End If
            Me.moPendingMarketFilters.Remove(e.Tag)

            ' ** Retain markets selected for the request
            Tracing.InfoTrace("ChartDataBatchRequest.MarketFilter_MarketListComplete(), " & _
                              "Markets recieved for Exchg: {0}, Contract: {1}. {2} market loaded. " & _
                              "{3} filters pending.", _
                              e.Markets.ExchangeID, e.Markets.ContractID, _
                              e.Markets.Count, Me.moPendingMarketFilters.Count)
            For Each loMkt As Market In e.Markets
                Me.moMarkets(loMkt.MarketID) = loMkt
            Next

            ' ** Notify waiting process that the market filter is complete.
            Monitor.PulseAll(Me.moQueueLock)
        End SyncLock
    End Sub

    Private Sub MarketData_ChartDataBatchResponse(ByVal poMsg As T4.Messages.MsgChartDataBatch)
        SyncLock Me.moQueueLock
            Dim loRequest As ServerBatchRequest = Nothing
            ' Only responses for this instance's pending IDs are queued; other responses raised by
            ' the same MarketData event are ignored. The entry is removed later, by
            ' ProcessMessage.
            If Me.moPendingChartDataRequests.TryGetValue(poMsg.RequestID, loRequest) Then
                ' Stops the round-trip timer started for that server request and logs the latency.
                Dim ldecRequestLatency As Decimal = loRequest.Timer.StopMilliseconds
                Tracing.InfoTrace("ChartDataBatchRequest.MarketData_ChartDataBatchResponse(), " & _
                                  "RequestID: {0}, Round-Trip time: {1:N2}ms", _
                                  poMsg.RequestID, ldecRequestLatency)
                Me.moResponseQueue.Enqueue(poMsg)
                Monitor.PulseAll(Me.moQueueLock)
            End If

        End SyncLock
    End Sub

#Region " Nested Classes "

    Public Class MarketDataComparer
        Implements IComparer(Of T4.Messages.MsgChartDataBatch.MarketData)

        Public Function Compare(ByVal oMktData1 As T4.Messages.MsgChartDataBatch.MarketData, ByVal oMktData2 As T4.Messages.MsgChartDataBatch.MarketData) As Integer Implements IComparer(Of T4.Messages.MsgChartDataBatch.MarketData).Compare
            ' Orders by trade date only; entries with the same date compare equal.
            Return oMktData1.TradeDate.CompareTo(oMktData2.TradeDate)
        End Function
    End Class

    ''' <summary>
    ''' An exchange and contract pair with the active window used to trim server requests for that
    ''' contract.
    ''' </summary>
    Public Class ContractSpec
        Public ReadOnly ContractID As String
        Public ReadOnly ExchangeID As String
        Public ReadOnly ActiveDates As DateRange

        Public Sub New(ByVal psExchangeID As String, ByVal psContractID As String, _
                       ByVal pdtStartDate As Date, ByVal pdtEndDate As Date)
            Me.ExchangeID = psExchangeID
            Me.ContractID = psContractID
            Me.ActiveDates = New DateRange(pdtStartDate, pdtEndDate)
        End Sub
    End Class

#End Region
End Class
