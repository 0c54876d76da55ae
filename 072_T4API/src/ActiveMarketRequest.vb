' Finds the market with the largest traded volume for one contract on one trade date. The
' constructor starts asynchronous market-list loads for the contract and its qualifying relations,
' and MarketFilter_MarketListComplete fills a market table from them. ProcessRequest waits until
' every load has arrived. For past dates it first tries the disk cache; otherwise it sends
' trade-volume requests and waits for MarketData_ContractDataResponse to queue the replies, which
' ProcessMessage uses to pick the winning market. All shared collections are guarded by
' moQueueLock, and Monitor.Wait/PulseAll carries the handoff between the callback threads and the
' thread running ProcessRequest.
Imports T4.Messages

Public Class ActiveMarketRequest

    'This is the maximum amount of time we will wait (in milliseconds)
    'to process a request.
    Private Const MAX_QUEUE_WAIT_TIME As Integer = 30000
    ''' <summary>
    ''' Timeout for each single Monitor.Wait on server replies, not for the whole request: every
    ''' pulse restarts the wait, so a request whose replies keep arriving can run longer than 30
    ''' seconds in total.
    ''' </summary>
    Private ReadOnly MaxQueueWaitTime As Integer

#Region " Members "
    Private msRequestID As String
    Private moContract As Contract
    Private mdtTradeDate As Date
    ''' <summary>
    ''' Moves Pending to Loading in ProcessRequest, then ends as Complete or Failed.
    ''' </summary>
    Private menStatus As ChartDataRequestStatus = ChartDataRequestStatus.Pending
    Private msFailMessage As String = String.Empty
    Private miProcessTimeMS As Decimal = 0
    ''' <summary>
    ''' Guid tags of market-list loads not yet answered; ProcessRequest blocks until this is empty.
    ''' </summary>
    Private moPendingMarketFilters As New ArrayList
    ''' <summary>
    ''' MarketID to Market, merged from every loaded list; only markets found here can become the
    ''' active market.
    ''' </summary>
    Private moMarkets As New Hashtable
    ''' <summary>
    ''' Server request IDs still awaiting a reply, stored with the ID as both key and value; the
    ''' request is complete when this empties.
    ''' </summary>
    Private moPendingChartDataRequests As New Hashtable
    ''' <summary>
    ''' Replies handed over by the event handler thread and drained by ProcessRequest, both under
    ''' moQueueLock.
    ''' </summary>
    Private moResponseQueue As New Queue()
    Private ReadOnly moQueueLock As New Object

    Private mbChartDataCacheEnabled As Boolean = False
    Private msChartDataCacheFilename As String = ""

    ''' <summary>
    ''' Best market found so far and its volume; a TTV of 0 means none has been chosen yet.
    ''' </summary>
    Private mActiveMarketID As String = String.Empty
    Private mActiveMarketTTV As Integer = 0
#End Region

    Friend Sub New(ByVal poContract As Contract, ByVal pdtTradeDate As Date)
        msRequestID = Guid.NewGuid.ToString
        moContract = poContract
        ' Drops the time of day so date comparisons work by whole day, e.g. 14:30 on a date
        ' becomes midnight of that date, which must match the TradeDate on server replies exactly.
        mdtTradeDate = New DateTime(pdtTradeDate.Year, pdtTradeDate.Month, pdtTradeDate.Day, 0, 0, 0)
        MaxQueueWaitTime = MAX_QUEUE_WAIT_TIME

        mbChartDataCacheEnabled = ChartDataCacheManager.GetConfiguredDiskCacheEnabled()
        msChartDataCacheFilename = ChartDataCacheManager.GetConfiguredDiskCache

        ' Each tag is added before its GetMarkets call and under the lock, so a completion
        ' callback, which also takes the lock, always finds its tag.
        SyncLock moQueueLock
            'Once for non-eod markets.
            Dim loFilterGuid As Guid = Guid.NewGuid
            moPendingMarketFilters.Add(loFilterGuid)
            moContract.GetMarkets(0, 0, AddressOf MarketFilter_MarketListComplete, loFilterGuid)

            'Once for EOD markets.
            loFilterGuid = Guid.NewGuid
            moPendingMarketFilters.Add(loFilterGuid)
            ' The extra True argument requests the EOD list; both loads share the same callback
            ' and are told apart only by their tags.
            moContract.GetMarkets(0, 0, True, AddressOf MarketFilter_MarketListComplete, loFilterGuid)

            ' Runs inside the lock already held; SyncLock is reentrant for the same thread.
            ProcessContractRelations()
        End SyncLock
    End Sub

    Friend Sub New(ByVal poContract As Contract, ByVal pdtTradeDate As Date, ByVal poCallback As ChartDataCompleteEventHandler)
        Me.New(poContract, pdtTradeDate)
        ' Safe to attach after construction because the event is only raised from ProcessRequest.
        AddHandler ChartDataComplete, poCallback
    End Sub

#Region " Events "
    Public Event ChartDataComplete(ByVal poRequest As ActiveMarketRequest)
    ''' <summary>
    ''' Subscriber exceptions are traced and swallowed, so a faulty handler cannot escape
    ''' ProcessRequest's Finally block.
    ''' </summary>
    Private Sub RaiseChartDataComplete()
        Try
            RaiseEvent ChartDataComplete(Me)
        Catch ex As Exception
            Trace.WriteLine("ActiveMarketRequest::RaiseChartDataComplete Error: " & ex.ToString, "Error")
        End Try
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property Status() As ChartDataRequestStatus
        Get
            Return menStatus
        End Get
    End Property

    Public ReadOnly Property Contract() As Contract
        Get
            Return moContract
        End Get
    End Property

    Public ReadOnly Property RequestID() As String
        Get
            Return msRequestID
        End Get
    End Property

    Public ReadOnly Property StatusMessage() As String
        Get
            Return msFailMessage
        End Get
    End Property

    Public ReadOnly Property TradeDate() As Date
        Get
            Return mdtTradeDate
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing unless the request is Complete and the chosen ID is in the loaded market
    ''' table; an ID read from cache that is absent from the table also yields Nothing.
    ''' </summary>
    Public ReadOnly Property Market() As Market
        Get
            If menStatus = ChartDataRequestStatus.Complete AndAlso moMarkets.ContainsKey(mActiveMarketID) Then
                Return CType(moMarkets(mActiveMarketID), Market)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property TotalProcessTime() As Decimal
        Get
            Return miProcessTimeMS
        End Get
    End Property

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' The Object parameter gives a one-argument callback shape; the argument is ignored.
    ''' </summary>
    Friend Sub ProcessRequest(ByVal state As Object)
        ProcessRequest()
    End Sub
    Friend Sub ProcessRequest()
        moContract.Host.MarketData.ValidateChartDataCache()

        ' A repeat call only traces and returns, without raising ChartDataComplete again.
        If menStatus <> ChartDataRequestStatus.Pending Then
            Tracing.ErrorTrace("ActiveMarketRequest.ProcessRequest(), {0}, ProcessRequest() must only be called one time for the life of the request. Status: {1}", _
                                msRequestID, menStatus)
            Exit Sub
        End If

        Tracing.InfoTrace("ActiveMarketRequest.ProcessRequest(), {0}, Processing request, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}", _
                         msRequestID, moContract.ContractID, mdtTradeDate)

        menStatus = ChartDataRequestStatus.Loading
        Dim loTimer As New PerformanceTimer(True)

        SyncLock moQueueLock
            'Wait here until market filters load
            While moPendingMarketFilters.Count > 0
                Tracing.InfoTrace("ActiveMarketRequest.ProcessRequest(), {0}, Waiting for markets to load.", msRequestID)
                System.Threading.Monitor.Wait(moQueueLock)
            End While
        End SyncLock
        Tracing.InfoTrace("ActiveMarketRequest.ProcessRequest(), {0}, Markets loaded, proceeding with request.", msRequestID)

        ' Attached only after the market lists are loaded and removed in Finally on every path,
        ' including a cache hit.
        AddHandler moContract.Host.MarketData.ContractDataResponse, AddressOf MarketData_ContractDataResponse
        Try
            ' Only dates before today may be served from cache; today's or later dates always go
            ' to the server.
            If mdtTradeDate < HighResolutionDateTime.Now.Date Then
                If mbChartDataCacheEnabled Then
                    Dim loCache As New ChartDataCacheManager(msChartDataCacheFilename, ChartDataCacheManager.CacheMode.Enabled)
                    Dim loCoreData As ICollection(Of ChartDataCacheManager.ActiveMarket) = loCache.RetrieveActiveMarketData(moContract, ChartDataType.ActiveMarket, mdtTradeDate, mdtTradeDate)

                    If loCoreData.Count > 0 Then
                        If loCoreData.Count > 1 Then
                            Tracing.WarnTrace("ActiveMarketRequest.ProcessRequest(), Cache reutrned more than one active market record. This is abnormal! Trade Date: {0:MM/dd/yyyy}, ContractID: {1}", _
                                mdtTradeDate, _
                                moContract.ContractID)
                        End If

                        ' If the cache returns several records, the last one enumerated wins.
                        For Each loData As ChartDataCacheManager.ActiveMarket In loCoreData
                            mActiveMarketID = loData.MarketID
                        Next

                        Tracing.InfoTrace("ActiveMarketRequest.ProcessRequest(), Active market recieved from cache. Trade Date: {0:MM/dd/yyyy}, ContractID: {1}, MarketID: {2}", _
                                mdtTradeDate, _
                                moContract.ContractID, _
                                mActiveMarketID)

                        menStatus = ChartDataRequestStatus.Complete
                        ' Exit Try skips the server request and the cache write but still runs
                        ' Finally, which raises the completion event.
                        Exit Try
                    End If
                End If
            End If

            'Enter the lock now and hold it until you are at
            'the point where you wait for data.  This ensures that
            'we don't miss a notification from the server that
            'chart data is available.
            SyncLock moQueueLock
                ' An empty request ID means the request could not be sent.
                Dim lsRequestID As String = moContract.Host.MarketData.RequestMarketTradeVolumeData(moContract.Exchange.ExchangeID, moContract.ContractID, mdtTradeDate)
                If lsRequestID = String.Empty Then
                    menStatus = ChartDataRequestStatus.Failed
                    msFailMessage = "Failed to send request to server."
                    Exit Try
                End If

                ' The ID is registered while the lock is held, so a reply arriving at once waits
                ' in the handler for the lock and then finds the ID pending instead of being
                ' dropped.
                moPendingChartDataRequests.Add(lsRequestID, lsRequestID)

                'Request data for child contracts as needed.
                For Each loRelation As ContractRelation In moContract.Relations
                    ' Same relation rule as ProcessContractRelations (same contract type, priority
                    ' 0), plus the trade date must fall inside the relation's StartDate to EndDate
                    ' range, both ends inclusive.
                    If moContract.ContractType = loRelation.ContractType AndAlso loRelation.Priority = 0 Then
                        If mdtTradeDate >= loRelation.StartDate AndAlso mdtTradeDate <= loRelation.EndDate Then
                            lsRequestID = moContract.Host.MarketData.RequestMarketTradeVolumeData(loRelation.ExchangeID, loRelation.ContractID, mdtTradeDate)
                            If lsRequestID = String.Empty Then
                                menStatus = ChartDataRequestStatus.Failed
                                msFailMessage = "Failed to send request to server."
                                Exit Try
                            End If
                            moPendingChartDataRequests.Add(lsRequestID, lsRequestID)
                        End If
                    End If
                Next

                While menStatus = ChartDataRequestStatus.Loading
                    ' Wait returns False on timeout; the request fails only if it timed out,
                    ' nothing is queued and replies are still outstanding.
                    If Not System.Threading.Monitor.Wait(moQueueLock, MaxQueueWaitTime) AndAlso moResponseQueue.Count = 0 Then
                        If moPendingChartDataRequests.Count > 0 Then
                            Tracing.ErrorTrace("ActiveMarketRequest.ProcessRequest(), Request TIMEOUT.")
                            menStatus = ChartDataRequestStatus.Failed
                            msFailMessage = "Request timed out waiting for a response from the server."
                            Exit Try
                        End If
                        Exit While
                    End If

                    'Process the response(s).
                    While moResponseQueue.Count > 0
                        ' Only messages whose RequestID was pending are queued, so each one
                        ' belongs to this request.
                        Dim loMsg As MsgChartContractData = CType(moResponseQueue.Dequeue, MsgChartContractData)
                        ' The first rejected reply stops draining; any replies still queued are
                        ' not examined.
                        If Not ProcessMessage(loMsg) Then
                            menStatus = ChartDataRequestStatus.Failed
                            If String.IsNullOrEmpty(msFailMessage) Then
                                msFailMessage = "Request failed at the server."
                            End If
                            Exit While
                        End If
                    End While

                    'If all responses have been received, 
                    'mark it as complete.
                    If menStatus = ChartDataRequestStatus.Loading AndAlso moPendingChartDataRequests.Count = 0 Then
                        menStatus = ChartDataRequestStatus.Complete
                        Exit While
                    End If
                End While

                'If you got here and we're still in a loading status, set it to error state.
                If menStatus = ChartDataRequestStatus.Loading Then
                    ' Any earlier, more specific message is kept; the generic text is used only
                    ' when none was set.
                    menStatus = ChartDataRequestStatus.Failed
                    If String.IsNullOrEmpty(msFailMessage) Then
                        msFailMessage = "Request failed."
                    End If
                End If
            End SyncLock 'lock

            ' Only results obtained from the server are written to cache, because the cache-hit
            ' path has already left the Try block.
            If menStatus = ChartDataRequestStatus.Complete AndAlso mbChartDataCacheEnabled Then
                Dim loCache As New ChartDataCacheManager(msChartDataCacheFilename, ChartDataCacheManager.CacheMode.Enabled)
                loCache.CacheActiveMarketData(New ChartDataCacheManager.ActiveMarket() {New ChartDataCacheManager.ActiveMarket(mdtTradeDate, moContract, mActiveMarketID, -1)})
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ActiveMarketRequest.ProcessRequest(), Error during processing: {0}", ex.ToString)
            ' Any exception overwrites the status and any earlier message with a generic failure.
            menStatus = ChartDataRequestStatus.Failed
            msFailMessage = "Request failed."
        Finally
            ' Undoes the AddHandler made just before Try, so the request stops receiving replies
            ' once finished.
            RemoveHandler moContract.Host.MarketData.ContractDataResponse, AddressOf MarketData_ContractDataResponse
            miProcessTimeMS = loTimer.StopMilliseconds
            Tracing.InfoTrace("ActiveMarketRequest.ProcessRequest(), Process Time: {0:N0}ms, Trade Date: {1:MM/dd/yyyy}, ContractID: {2}", _
                             miProcessTimeMS, mdtTradeDate, moContract.ContractID)
            ' Raised after the status, message and process time are final, so handlers see the end
            ' state.
            RaiseChartDataComplete()
        End Try
    End Sub

    Private Function ProcessMessage(ByVal poMsg As MsgChartContractData) As Boolean
        ' The ID is removed before the status is checked, so a failed reply still counts as
        ' answered.
        If moPendingChartDataRequests.ContainsKey(poMsg.RequestID) Then
            moPendingChartDataRequests.Remove(poMsg.RequestID)
        End If

        ' Does not set a message here; the caller then supplies "Request failed at the server." if
        ' none was set.
        If poMsg.Status = ChartRequestStatus.Failed Then
            'The server will tell us the request failed.
            'Most likely reason would be invalid contract ID.
            Tracing.ErrorTrace("ActiveMarketRequest.ProcessMessage(), {0}, Contract data request {1} failed.", msRequestID, poMsg.RequestID)
            menStatus = ChartDataRequestStatus.Failed
            Return False
        ElseIf poMsg.Status = ChartRequestStatus.NoPermission Then
            Tracing.ErrorTrace("ActiveMarketRequest.ProcessMessage(), {0}, Contract data request {1} failed - No Permission.", msRequestID, poMsg.RequestID)
            menStatus = ChartDataRequestStatus.Failed
            msFailMessage = "No Permission."
            Return False
        ElseIf poMsg.Status <> ChartRequestStatus.Complete Then
            'There are no other current failure modes.
            Tracing.ErrorTrace("ActiveMarketRequest.ProcessContractDataMessage(), Contract data failure received for TradeDate: {0:MM/dd/yyyy}", poMsg.TradeDate)
            ' Other statuses return False without changing state; the caller marks the request
            ' Failed.
            Return False
        Else
            Tracing.InfoTrace("ActiveMarketRequest.ProcessContractDataMessage(), Contract data received for TradeDate: {0:MM/dd/yyyy}", poMsg.TradeDate)
        End If

        ' Compares exact DateTime values, so the reply's date must also be at midnight to match.
        If mdtTradeDate <> poMsg.TradeDate Then
            'I don't think this can happen but we check anyway.  If it
            'happens we can't really do anything with the data however.
            Tracing.InfoTrace("ActiveMarketRequest.ProcessContractDataMessage(), Recieved contract data response " & _
                             "for the wrong trade date. TradeDate Requested: {0:MM/dd/yyyy}, TradeDate Recieved: {1:MM/dd/yyyy}", _
                             mdtTradeDate, poMsg.TradeDate)
            Return False
        End If

        ' Highest strictly positive volume wins across all replies, because mActiveMarketTTV
        ' persists between calls; ties keep the earlier market. E.g. A at 500 then B at 800
        ' selects B, and a later C at 800 does not replace B. Markets missing from moMarkets are
        ' skipped.
        For Each loMarket As MsgChartContractData.MarketData In poMsg.Markets
            If loMarket.TTV > 0 Then
                If mActiveMarketTTV = 0 OrElse loMarket.TTV > mActiveMarketTTV Then
                    If moMarkets.Contains(loMarket.MarketID) Then
                        mActiveMarketID = loMarket.MarketID
                        mActiveMarketTTV = loMarket.TTV
                    End If
                End If
            End If
        Next

        Return True
    End Function

#End Region

#Region " Private Methods "
    ''' <summary>
    ''' For each relation with the contract's type and priority 0, the non-EOD list is loaded only
    ''' if the relation has not ended by the host's remote time, while the EOD list is always
    ''' loaded.
    ''' </summary>
    Private Sub ProcessContractRelations()
        Tracing.InfoTrace("ActiveMarketRequest.ProcessContractRelations, Contract relations loaded. {0} related contracts.", moContract.Relations.Count)
        SyncLock moQueueLock
            For Each loMsg As ContractRelation In moContract.Relations
                If moContract.ContractType = loMsg.ContractType AndAlso loMsg.Priority = 0 Then
                    If loMsg.EndDate >= moContract.Host.RemoteTime() Then
                        'Once for non-eod markets.
                        Dim loFilterGuid As Guid = Guid.NewGuid
                        moPendingMarketFilters.Add(loFilterGuid)
                        moContract.GetMarkets(0, 0, AddressOf MarketFilter_MarketListComplete, loFilterGuid)
                    End If

                    'Once for EOD markets.
                    Dim loFilterGuidEOD As Guid = Guid.NewGuid
                    moPendingMarketFilters.Add(loFilterGuidEOD)
                    moContract.GetMarkets(0, 0, True, AddressOf MarketFilter_MarketListComplete, loFilterGuidEOD)
                End If
            Next
        End SyncLock
    End Sub


    Private Sub MarketFilter_MarketListComplete(ByVal e As MarketListEventArgs)
        SyncLock moQueueLock
            ' A tag not registered by this request, or one already answered, is traced and
            ' ignored, so it cannot release the wait early.
            If Not moPendingMarketFilters.Contains(e.Tag) Then
                Tracing.ErrorTrace("ActiveMarketRequest.MarketFilter_MarketListComplete(), Unexpected Markets recieved for Exchg: {0}, Contract: {1}.", _
                                    e.Markets.ExchangeID, _
                                    e.Markets.ContractID)
                Exit Sub
            End If

            moPendingMarketFilters.Remove(e.Tag)
            For Each loMaket As Market In e.Markets
                ' Indexer assignment overwrites an existing MarketID instead of throwing, so
                ' overlapping lists from several loads merge.
                moMarkets(loMaket.MarketID) = loMaket
            Next

            Tracing.InfoTrace("ActiveMarketRequest.MarketFilter_MarketListComplete(), Markets recieved for Exchg: {0}, Contract: {1}. {2} market loaded. {3} filters pending.", _
                              e.Markets.ExchangeID, _
                              e.Markets.ContractID, _
                              e.Markets.Count, _
                              moPendingMarketFilters.Count)

            ' Wakes ProcessRequest so it rechecks whether any loads are still pending.
            System.Threading.Monitor.PulseAll(moQueueLock)
        End SyncLock
    End Sub

    Private Sub MarketData_ContractDataResponse(ByVal poMsg As MsgChartContractData)
        SyncLock moQueueLock
            'Determine if this Contract Data response contained one of the requested markets.
            'If so, add it to the response queue.  This is what causes the
            'request to exit the loop that is waiting for a response.
            If moPendingChartDataRequests.ContainsKey(poMsg.RequestID) Then
                moResponseQueue.Enqueue(poMsg)
                System.Threading.Monitor.PulseAll(moQueueLock)
            End If
        End SyncLock
    End Sub

#End Region

End Class
