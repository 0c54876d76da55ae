' Owns a single lazily created connection to the configured chart data servers and routes chart
' requests and responses through it. A RequestChartData call opens the connection if needed and
' queues the message until the login response flushes the queue, or sends it at once when already
' logged in. Chart data responses coming back are re-raised as ProcessChartData. A one-second
' timer started on connect closes the connection once a minute passes without a new request or
' login, and the next request then opens a fresh one. The request methods, the timer tick,
' Disconnect and the login handler lock SyncRoot around the connection, queue and timer.
Option Strict Off
Option explicit On

Imports T4.Messages
Imports System.Threading
Imports System.Timers

''' <summary>
''' Manages chart data connections and requests.
''' </summary>
''' <remarks></remarks>
Friend Class ChartManager

    '****************************
    'Events
    '****************************
    Friend Event ProcessChartData(ByVal poMessage As Message)

    '****************************
    'Members
    '****************************
    Private moHost As Host

    ''' <summary>
    ''' Nothing until the first request; WithEvents wires its Message, Connected, Disconnected and
    ''' LoginResponse events to the handlers below and unwires them when the field is set to
    ''' Nothing.
    ''' </summary>
    Private WithEvents moConChart As HostConnection
    ''' <summary>
    ''' Requests waiting for the connection to log in; moConChart_LoginResponse sends them in
    ''' arrival order.
    ''' </summary>
    Private moChartDataRequestQueue As New Queue(Of Message)
    Private ReadOnly SyncRoot As New Object
    ''' <summary>
    ''' Created on each Connected event with a 1000 ms interval; each Elapsed tick checks how long
    ''' the connection has been idle.
    ''' </summary>
    Private WithEvents moChartTimer As System.Timers.Timer
    ''' <summary>
    ''' Time of the last request or login response; the timer closes the connection once this is
    ''' more than one minute old. Incoming chart data does not refresh it.
    ''' </summary>
    Private mdLastChartData As DateTime

    '****************************
    'Methods
    '****************************
    Public Sub New(ByVal poHost As Host)
        moHost = poHost
    End Sub

    ''' <summary>
    ''' Stop and Dispose each have their own empty Catch so a failure in Stop still lets Dispose run
    ''' and the field is always cleared. The timer is left running; its next tick finds no
    ''' connection and releases itself.
    ''' </summary>
    Public Sub Disconnect()
        SyncLock SyncRoot
            If moConChart Is Nothing = False Then
                Try
                    moConChart.Stop()
                Catch ex As Exception
                End Try
                Try
                    moConChart.Dispose()
                Catch ex As Exception
                End Try
                moConChart = Nothing
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' The decision rests only on the master user holding the Charting or BasicCharting role; the
    ''' message argument is not inspected.
    ''' </summary>
    Private Function IsRequestPermissioned(ByVal poMessage As Message) As Boolean
        If moHost.MasterUser.IsInRole("Charting") = True OrElse _
                moHost.MasterUser.IsInRole("BasicCharting") = True Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns True once the message is sent or queued, not when data arrives; returns False if the
    ''' user lacks a charting role or no chart servers are configured. Each accepted call refreshes
    ''' the idle timestamp.
    ''' </summary>
    Public Function RequestChartData(ByVal poMessage As MsgChartDataRequestBase) As Boolean
        If IsRequestPermissioned(poMessage) = False Then
            Tracing.ErrorTrace("ChartManager.RequestChartData(), Not authorized.")
            Return False
        End If

        SyncLock SyncRoot
            If moHost.Config.ChartDataConnections.Count > 0 Then
                'Ensure we have a connection
                mdLastChartData = HighResolutionDateTime.Now
                ' First request: queue the message, then create and start the connection; the
                ' message goes out when moConChart_LoginResponse flushes the queue.
                If moConChart Is Nothing Then
                    moChartDataRequestQueue.Enqueue(poMessage)
                    moConChart = New HostConnection(moHost, DriverMode.ChartServer, moHost.Config.ChartDataConnections, "")
                    moConChart.Start()

                Else
                    ' Requests made after the connection exists but before login join the queue in
                    ' arrival order.
                    If moConChart.IsLoggedIn = False Then
                        'We are not logged in yet, queue request
                        moChartDataRequestQueue.Enqueue(poMessage)
                    Else
                        'Send the request
                        If goSwitchTrace.TraceVerbose = True Then
                            Trace.WriteLine("ChartManager::ProcessChartDataRequest Sending chart data request: " & poMessage.ToXML, "T4API")
                        End If
                        If modTrace.goSwitchTrace.TraceInfo = True Then
                            Trace.WriteLine(String.Format("ChartManager::ProcessChartDataRequest(), Sending chart data request {0} to chart servrer", poMessage.RequestID))
                        End If
                        moConChart.SendMessage(poMessage)
                    End If
                End If
            Else
                Trace.WriteLine("ChartManager::ProcessChartDataRequest(), Error: No chart data servers defined", "Error")
                Return False
            End If
        End SyncLock

        Return True
    End Function

    ''' <summary>
    ''' Same flow and return meaning as the overload above, for cache generation requests; the sent
    ''' request is traced with its CurrentGeneration time.
    ''' </summary>
    Public Function RequestChartData(poMessage As MsgChartCacheGenerationRequest) As Boolean
        If IsRequestPermissioned(poMessage) = False Then
            Tracing.ErrorTrace("ChartManager.RequestChartData(), Not authorized.")
            Return False
        End If

        SyncLock SyncRoot
            If moHost.Config.ChartDataConnections.Count > 0 Then
                'Ensure we have a connection
                mdLastChartData = HighResolutionDateTime.Now
                If moConChart Is Nothing Then
                    moChartDataRequestQueue.Enqueue(poMessage)
                    moConChart = New HostConnection(moHost, DriverMode.ChartServer, moHost.Config.ChartDataConnections, "")
                    moConChart.Start()

                Else
                    If moConChart.IsLoggedIn = False Then
                        'We are not logged in yet, queue request
                        moChartDataRequestQueue.Enqueue(poMessage)
                    Else
                        'Send the request
                        Tracing.InfoTrace("ChartManager.ProcessChartDataRequest(), Sending chart caceh generation request to chart server. Max Gen: {0:MM/dd/yyyy HH:mm:ss}", poMessage.CurrentGeneration)
                        moConChart.SendMessage(poMessage)
                    End If
                End If
            Else
                Tracing.ErrorTrace("ChartManager.ProcessChartDataRequest(), Error: No chart data servers defined.")
                Return False
            End If
        End SyncLock

        Return True
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread each second. With last activity at 12:00:00, a tick at
    ''' 12:01:00.5 finds 12:01:00 earlier than now, so it disposes both the timer and the
    ''' connection; the next request then opens a new connection. If the connection is already gone,
    ''' as after Disconnect, the timer is only stopped and released.
    ''' </summary>
    Private Sub moChartTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles moChartTimer.Elapsed
        'Monitor chart connection
        SyncLock SyncRoot
            If moConChart Is Nothing = False Then
                'Are we still connected
                If mdLastChartData.AddMinutes(1) < HighResolutionDateTime.Now Then
                    'No, kill the connection
                    moChartTimer.Stop()
                    moChartTimer.Dispose()
                    moChartTimer = Nothing
                    Try
                        moConChart.Dispose()
                    Catch ex As Exception
                    End Try
                    moConChart = Nothing
                End If
            ElseIf moChartTimer Is Nothing = False Then
                moChartTimer.Stop()
                moChartTimer.Dispose()
                moChartTimer = Nothing
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' Only ChartDataResponse, ChartData2Response and ChartData3Response messages are forwarded and
    ''' all others are ignored; subscriber exceptions are traced so they do not reach the
    ''' connection's event thread.
    ''' </summary>
    Private Sub moConChart_Message(ByVal poCon As HostConnection, ByVal poMessage As T4.Messages.Message) Handles moConChart.Message
        Select Case poMessage.MessageType
            Case MessageType.ChartDataResponse, T4.Messages.MessageType.ChartData2Response, _
                        T4.Messages.MessageType.ChartData3Response
                Try
                    RaiseEvent ProcessChartData(poMessage)
                Catch ex As Exception
                    Tracing.ErrorTrace("ChartManager.moConChart_Message(), Error processing chart data response: {0}", ex)
                End Try
        End Select
    End Sub

    Private Sub moConChart_Connected(ByVal poCon As HostConnection) Handles moConChart.Connected
        If modTrace.goSwitchTrace.TraceInfo = True Then
            Trace.WriteLine("ChartManager::moConChart_Connected", "T4API")
        End If
        ' Starts idle monitoring once the connection is up; AutoReset is True by default, so
        ' Elapsed repeats each second until the timer is stopped.
        moChartTimer = New System.Timers.Timer(1000)
        moChartTimer.Start()
    End Sub

    ''' <summary>
    ''' Only traces; the connection object is kept, and the timer still closes it once the idle
    ''' minute passes.
    ''' </summary>
    Private Sub moConChart_Disconnected(ByVal poCon As HostConnection, ByVal psReason As String) Handles moConChart.Disconnected
        If modTrace.goSwitchTrace.TraceInfo = True Then
            Trace.WriteLine("ChartManager::moConChart_Disconnected", "T4API")
        End If
    End Sub

    ''' <summary>
    ''' Login counts as activity, so the idle minute runs from here. Every queued request is then
    ''' sent in arrival order, and each send has its own Try so a failing message is traced and
    ''' dropped while the rest still go out.
    ''' </summary>
    Private Sub moConChart_LoginResponse(ByVal poCon As HostConnection, ByVal poMessage As MsgLoginResponse2) Handles moConChart.LoginResponse
        SyncLock SyncRoot
            mdLastChartData = HighResolutionDateTime.Now

            Dim oMsg As Message
            Do While moChartDataRequestQueue.Count > 0
                oMsg = moChartDataRequestQueue.Dequeue
                Try
                    moConChart.SendMessage(oMsg)
                Catch ex As Exception
                    Trace.WriteLine(String.Format("ChartManager.moConChart_LoginResponse Error sending request {0} : {1}", oMsg.ToXML, ex), "Error")
                End Try
            Loop
        End SyncLock
    End Sub
End Class
