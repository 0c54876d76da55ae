' Fetches per-market traded volume for one contract and trade date as a blocking request.
' ProcessRequest attaches to the market data response event and sends the request. It then waits
' on moQueueLock while MarketData_ContractDataResponse, running on whatever thread raises that
' event, queues matching responses and pulses the waiter. ProcessMessage checks and converts each
' queued response, clearing its request ID from the pending table and filling Data. ProcessRequest
' may run only once per instance, and once processing starts it always ends by raising
' ChartDataComplete, whether the request completed, failed or timed out.
Option Explicit On
Option Strict On

Imports System.Threading

Public Class ChartDataMarketVolumeRequest

    ''' <summary>
    ''' Longest single wait, in milliseconds, for a pulse from the response handler; if 30000 ms
    ''' pass with nothing queued and an ID still pending, the request fails as timed out.
    ''' </summary>
    Private ReadOnly MaxQueueWaitTime As Integer = 30000  ' ms


    Private ReadOnly msRequestID As String
    Private ReadOnly moContract As Contract
    Private ReadOnly mdtTradeDate As DateTime
    Private menStatus As ChartDataRequestStatus = ChartDataRequestStatus.RequestPending
    Private msFailMessage As String = String.Empty
    ''' <summary>
    ''' Elapsed processing time in milliseconds, set in ProcessRequest's Finally block so it is
    ''' filled for failed requests too.
    ''' </summary>
    Private miProcessTimeMS As Decimal = 0

    ''' <summary>
    ''' Server request IDs still awaiting a response, keyed and valued by the ID; the response
    ''' handler queues only messages whose ID is here, and ProcessMessage removes the ID when it
    ''' handles it.
    ''' </summary>
    Private moPendingChartDataRequests As New Hashtable
    ''' <summary>
    ''' Hands responses from the event thread to the thread waiting in ProcessRequest; only touched
    ''' while holding moQueueLock.
    ''' </summary>
    Private moResponseQueue As New Queue
    Private ReadOnly moQueueLock As New Object
    ''' <summary>
    ''' Result of the last accepted response; stays Nothing if no response passed ProcessMessage.
    ''' </summary>
    Private marrData() As  MarketTTV
        
    Friend Sub New(ByVal poContract As Contract, pdtTradeDate As Date)
        msRequestID = Guid.NewGuid.ToString
        moContract = poContract
        ' Time of day is cut to midnight, so 3:45 PM is stored as 12:00 AM of the same day;
        ' ProcessMessage compares the response's trade date to this value exactly, ticks included.
        mdtTradeDate = New Date(pdtTradeDate.Year, pdtTradeDate.Month, pdtTradeDate.Day, 0, 0, 0)
    End Sub

    Friend Sub New(poContract As Contract, pdtTradeDate As Date, poCallback As ChartDataCompleteEventHandler)
        Me.New(poContract, pdtTradeDate)
        ' The callback is attached before any processing can start, so it receives the single
        ' ChartDataComplete that ProcessRequest raises.
        AddHandler ChartDataComplete, poCallback
    End Sub

    '********************************
    'Events
    '********************************
    Public Event ChartDataComplete(ByVal poRequest As ChartDataMarketVolumeRequest)
    ''' <summary>
    ''' Handler exceptions are caught and traced here so they cannot escape ProcessRequest's Finally
    ''' block.
    ''' </summary>
    Private Sub RaiseChartDataComplete()
        Try
            RaiseEvent ChartDataComplete(Me)

        Catch Exc As Exception
            System.Diagnostics.Trace.WriteLine("ChartDataMarketVolumeRequest::RaiseChartDataComplete Error: " & Exc.ToString, "Error")
        End Try
    End Sub

    '********************************
    'Properties
    '********************************
    Public ReadOnly Property Status() As ChartDataRequestStatus
        Get
            Return menStatus
        End Get
    End Property

    Public ReadOnly Property Contract As Contract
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

    Public ReadOnly Property TradeDate As DateTime
        Get
            Return mdtTradeDate
        End Get
    End Property

    Public ReadOnly Property TotalProcessTime As Decimal
        Get
            Return miProcessTimeMS
        End Get
    End Property

    Public ReadOnly Property Data As MarketTTV()
        Get
            Return marrData
        End Get
    End Property

    '********************************
    'Methods
    '********************************
    Friend Sub ProcessRequest(poState As Object)
        ' The state argument is ignored; the Object parameter lets this overload serve as a
        ' WaitCallback, for example with ThreadPool.QueueUserWorkItem.
        ProcessRequest()
    End Sub

    Friend Sub ProcessRequest()
        ' Enforces the run-once rule: any status but RequestPending means an earlier call already
        ' ran, so this returns without raising ChartDataComplete again.
        If Me.Status <> ChartDataRequestStatus.RequestPending Then
            Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessRequest(), {0}, ProcessRequest() must only be called one time for the life of the request. Status: {1}", msRequestID, menStatus)
            Return
        End If

        Tracing.InfoTrace("ChartDataMarketVolumeRequest.ProcessRequest(), {0}, Processing request, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}", msRequestID, moContract.ContractID, mdtTradeDate)
        menStatus = ChartDataRequestStatus.RequestInProcess

        Dim oTimer As New PerformanceTimer(True)

        ' The handler is attached before the request goes out so no response can be missed; the
        ' Finally block detaches it on every exit path, including the early Return when sending
        ' fails.
        AddHandler moContract.Host.MarketData.ContractDataResponse, AddressOf MarketData_ContractDataResponse
        Try
            ' The lock is taken before sending, so a response that arrives at once blocks in
            ' MarketData_ContractDataResponse until its ID is in moPendingChartDataRequests and
            ' Monitor.Wait releases the lock; otherwise the handler would find no pending ID and
            ' drop it.
            SyncLock moQueueLock
                'Request Data
                Dim sReqID As String = moContract.Host.MarketData.RequestMarketTradeVolumeData(moContract.Exchange.ExchangeID, moContract.ContractID, mdtTradeDate)
                ' An empty ID means nothing was sent; the Return still runs the Finally block,
                ' which raises ChartDataComplete with RequestFailed.
                If sReqID = String.Empty Then
                    menStatus = ChartDataRequestStatus.RequestFailed
                    msFailMessage = "Failed to send request to server."
                    Return
                End If
                moPendingChartDataRequests.Add(sReqID, sReqID)

                'Process
                Do While menStatus = ChartDataRequestStatus.RequestInProcess
                    'wait for message
                    If Monitor.Wait(moQueueLock, MaxQueueWaitTime) = False Then
                        ' Wait returned False, so 30000 ms passed without a pulse. With nothing
                        ' queued, the request fails only if an ID is still pending, and the loop
                        ' ends either way; with something queued, processing continues below.
                        If moResponseQueue.Count = 0 Then
                            If moPendingChartDataRequests.Count > 0 Then
                                Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessRequest(), {0}, Request TIMEOUT.", msRequestID)
                                menStatus = ChartDataRequestStatus.RequestFailed
                                msFailMessage = "Request timed out waiting for a response from the server."
                            End If
                            Exit Do
                        End If
                    End If

                    'Process response
                    Do While moResponseQueue.Count > 0
                        ' Monitor.Wait reacquired the lock before returning, so the queue is
                        ' drained here without racing the handler.
                        Dim oData As Messages.MsgChartContractData = DirectCast(moResponseQueue.Dequeue, Messages.MsgChartContractData)
                        If ProcessMessage(oData) = False Then
                            menStatus = ChartDataRequestStatus.RequestFailed
                            ' A reason already set by ProcessMessage, such as the no-permission
                            ' text, is kept; only a blank reason gets this generic one.
                            If String.IsNullOrEmpty(msFailMessage) = True Then
                                msFailMessage = "Request failed at the server."
                            End If
                            ' Leaves only this inner loop; the outer loop then stops because the
                            ' status is no longer RequestInProcess.
                            Exit Do
                        End If
                    Loop

                    ' Success needs every sent ID answered: one ID is added, so the first accepted
                    ' response empties the table and completes the request.
                    If menStatus = ChartDataRequestStatus.RequestInProcess AndAlso moPendingChartDataRequests.Count = 0 Then
                        menStatus = ChartDataRequestStatus.RequestComplete
                        Exit Do
                    End If
                Loop

                ' Catch-all so the request never finishes still marked RequestInProcess; any
                ' reason already recorded is kept.
                If Me.Status = ChartDataRequestStatus.RequestInProcess Then
                    menStatus = ChartDataRequestStatus.RequestFailed
                    If String.IsNullOrEmpty(msFailMessage) = True Then
                        msFailMessage = "Request failed."
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ' Any exception inside the lock, including from the send or from the cast of a queued
            ' message, overwrites status and reason with a generic failure.
            Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessRequest(), {0}, Error during processing: {1}", msRequestID, ex)
            menStatus = ChartDataRequestStatus.RequestFailed
            msFailMessage = "Request failed."

        Finally
            ' Runs on every path after processing began: it detaches the handler, records elapsed
            ' time, then raises ChartDataComplete last so subscribers see the final Status,
            ' StatusMessage, Data and TotalProcessTime.
            RemoveHandler moContract.Host.MarketData.ContractDataResponse, AddressOf MarketData_ContractDataResponse
            miProcessTimeMS = oTimer.StopMilliseconds
            Tracing.InfoTrace("ChartDataMarketVolumeRequest.ProcessRequest(, {0}), Process Time: {1:N0}ms, Trade Date: {2:MM/dd/yyyy}, ContractID: {3}", msRequestID, miProcessTimeMS, mdtTradeDate, moContract.ContractID)
            RaiseChartDataComplete()
        End Try
    End Sub

    ''' <summary>
    ''' Validates one response and converts it to Data. Its ID leaves the pending table first, even
    ''' if the response is rejected, so a failed reply still counts as answered. Returns False on a
    ''' Failed, NoPermission or any other nonzero status, or on a trade date differing from
    ''' TradeDate. Only the Failed and NoPermission branches set the status here; the caller marks
    ''' the other cases failed.
    ''' </summary>
    Private Function ProcessMessage(poMsg As Messages.MsgChartContractData) As Boolean
        If moPendingChartDataRequests.ContainsKey(poMsg.RequestID) = True Then
            moPendingChartDataRequests.Remove(poMsg.RequestID)
        End If

        If poMsg.Status = ChartRequestStatus.Failed Then
            Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Contract data request {1} failed.", msRequestID, poMsg.RequestID)
            menStatus = ChartDataRequestStatus.RequestFailed
            Return False

        ElseIf poMsg.Status = ChartRequestStatus.NoPermission Then
            Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Contract data request {1} failed - No Permission.", msRequestID, poMsg.RequestID)
            menStatus = ChartDataRequestStatus.RequestFailed
            msFailMessage = "No Permission."
            Return False

        ElseIf poMsg.Status <> 0 Then
            Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Contract data request failed, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}", msRequestID, moContract.ContractID, poMsg.TradeDate)
            Return False

        End If

        Tracing.InfoTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Contract data received, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}", msRequestID, moContract.ContractID, poMsg.TradeDate)

        ' Exact comparison, time of day included, against the midnight value set in the
        ' constructor; a mismatch rejects the whole response.
        If Date.Compare(mdtTradeDate, poMsg.TradeDate) <> 0 Then
            Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Recieved contract data response for the wrong trade date. TradeDate Requested: {1:MM/dd/yyyy}, TradeDate Recieved: {2:MM/dd/yyyy}", msRequestID, mdtTradeDate, poMsg.TradeDate)
            Return False
        End If

        ' Each market in the response becomes one MarketTTV in the same order; the new array
        ' replaces any earlier Data rather than adding to it.
        Dim lstTTV As New List(Of MarketTTV)
        For Each oMarketData As Messages.MsgChartContractData.MarketData In poMsg.Markets
            lstTTV.Add(New MarketTTV(oMarketData.MarketID, oMarketData.TTV))
        Next
        marrData = lstTTV.ToArray

        Return True
    End Function

    ''' <summary>
    ''' Runs on whatever thread raises ContractDataResponse, for responses to any request; only IDs
    ''' in this instance's pending table are queued, and PulseAll wakes the thread blocked in
    ''' Monitor.Wait. This blocks while ProcessRequest holds the lock outside a wait.
    ''' </summary>
    Private Sub MarketData_ContractDataResponse(poMsg As Messages.MsgChartContractData)
        SyncLock moQueueLock
            If moPendingChartDataRequests.ContainsKey(poMsg.RequestID) = True Then
                moResponseQueue.Enqueue(poMsg)
                Monitor.PulseAll(moQueueLock)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Read-only pair of a market ID and its TTV value from one entry of a response.
    ''' </summary>
    Public Class MarketTTV
        Public ReadOnly MarketID As String
        Public ReadOnly TTV As Integer

        Friend Sub New(psMarketId As String, piTTv As Integer)
            MarketID = psMarketId
            TTV = piTTv
        End Sub
    End Class

End Class
