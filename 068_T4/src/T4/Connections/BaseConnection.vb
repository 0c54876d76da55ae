' Implements the shared behaviour of a message connection whose transport is supplied by derived
' classes through OnConnectRequest, OnDisconnectRequest and OnSendMessage. Outgoing messages pass
' from SendMessage into an EventQueueSelfThreadMessage, which hands them, singly or in batches, to
' OnSendQueueImp; the next batch is released only when SendComplete is called. Incoming messages
' arrive through ReceiveMessage, may pass through a receive queue, and are dispatched by
' ReceiveMessageImp, which handles heartbeats and unwraps arrays and compressed messages.
' OnConnectTimer and OnHeartbeatTimer drive reconnection and liveness checks. Failures converge on
' StandardDisconnectOnError and RaiseDisconnected, which share the connected, disconnecting and
' expecting-disconnect flags.
Option Strict On
Option Explicit On 
Option Compare Binary

Imports System.Configuration
Imports T4.Messages

Namespace T4.Connections
  ''' <summary>
  ''' Derived classes must call RaiseConnected once the transport is up, ReceiveMessage for each
  ''' decoded message, and SendComplete when a send finishes. This is required because within this
  ''' class SendComplete is only ever called with False, so only the derived class can advance the
  ''' send queue.
  ''' </summary>
  Public MustInherit Class BaseConnection
    Inherits Connection

#Region " Attributes "
    Private moConfig As ConnectionSvrConfiguration.ConnectionServer

    ''' <summary>
    ''' Sentinel value for msHostAddress. GetDisconnectErrorCatagory compares against it to tell
    ''' whether a host address has been assigned yet.
    ''' </summary>
    Private Const mcsUninitialisedIP As String = "<uninitialised>"
    Protected msHostAddress As String = mcsUninitialisedIP
    Protected msLocalAddress As String
    Protected msRemoteAddress As String
    ''' <summary>
    ''' Each instance gets its own upper-case GUID. It appears in every GetDescription output and is
    ''' passed to ConnectionLog, so trace lines from one session can be matched up.
    ''' </summary>
    Private msSessionID As String = UCase(Guid.NewGuid.ToString)

#Disable Warning BC42008
    Private msName As String
#Enable Warning BC42008
    ''' <summary>
    ''' Represents the wish to be connected, as distinct from mbConnected, which is the actual
    ''' state. OnConnectTimer retries only while it is True, and StandardDisconnectOnError raises
    ''' Disconnected only while it is True.
    ''' </summary>
    Private mbShouldBeConnected As Boolean = False
    Private mbConnected As Boolean = False
    ''' <summary>
    ''' This flag is True only while RaiseDisconnected is running. It stops re-entry into
    ''' RaiseDisconnected and pauses the connect and heartbeat timers for that time.
    ''' </summary>
    Private mbDisconnecting As Boolean = False
    Private mbDisposing As Boolean = False

    Private Shadows mbServer As Boolean
    ''' <summary>
    ''' Only ever set to zero in this class, in OnConnectTimer. Its value is exposed through
    ''' PendingHeartbeats.
    ''' </summary>
    Private miPendingHeartbeats As Integer = 0
    Private moLog As ConnectionLog

#Disable Warning BC42008
    Private mbReadyForMessages As Boolean = False
#Enable Warning BC42008
    Private moHeartbeatPT As PerformanceTimer

    Private miTimerInterval As Integer
    Private miHeartbeatInterval As Integer

    ''' <summary>
    ''' Nothing is Date.MinValue, so the first OnConnectTimer check passes at once and the first
    ''' connection attempt is not delayed.
    ''' </summary>
    Private mdLastConnectionAttempt As Date = Nothing
    Private mdLastHeartbeatAttempt As Date = Nothing
    Private mdLastMsgSentTime As Date
    Private mdLastMsgReceivedTime As Date
    Private mdLastDataReceivedTime As Date

    ''' <summary>
    ''' This is the remote heartbeat timestamp minus local ticks, refreshed by each MsgHeartbeat.
    ''' RemoteTime adds it to a local time to estimate the clock on the other side.
    ''' </summary>
    Private mlServerTimeDiff As Long = 0
    ''' <summary>
    ''' Set when a MsgDisconnectNotice arrives. While it is set, the connect and heartbeat timers do
    ''' nothing and a coming disconnect is traced at info level rather than as an error. Disconnect
    ''' and RaiseDisconnected clear it.
    ''' </summary>
    Private mbExpectingDisconnect As Boolean = False

#Disable Warning BC42008
    Private mbRespondToHeartbeats As Boolean = False
#Enable Warning BC42008

    Private msDisconnectTrace As String = "Error"
    ''' <summary>
    ''' Each statistic comes as a pair. The plain counter covers the current usage interval and is
    ''' cleared by LogUsage. The Total counter covers the whole connection and is cleared only by
    ''' RaiseConnected.
    ''' </summary>
    Private mlMsgSent As Long = 0
    Private mlMsgSentTotal As Long = 0
    Private mlDataSent As Long = 0
    Private mlDataSentTotal As Long = 0
    Private mlMsgReceived As Long = 0
    Private mlMsgReceivedTotal As Long = 0
    Private mlDataReceived As Long = 0
    Private mlDataReceivedTotal As Long = 0
    ''' <summary>
    ''' SendQueueCount and SendQueueSize are the highest values seen in the current usage interval
    ''' and are reset by LogUsage. The Peak variants are never reset, so they hold the highest
    ''' values over the life of the instance.
    ''' </summary>
    Private mlSendQueueCount As Long = 0
    Private mlSendQueuePeakCount As Long = 0
    Private mlSendQueueSize As Long = 0
    Private mlSendQueuePeakSize As Long = 0
    Private mdLastUsageTime As Date = HighResolutionDateTime.Now
    Private mdConnectTime As Date = Nothing
    Private moSendQueue As EventQueueSelfThreadMessage
    Private moReceiveQueue As EventQueue
    Private menBatching As Connection.BatchSetting = BatchSetting.None

    Protected ReadOnly SyncCtl As New SyncController("T4Connections.Connection")
#End Region

    Protected MustOverride Sub OnConnectRequest()
    Protected MustOverride Sub OnDisconnectRequest()
    Protected MustOverride Function OnSendMessage(ByVal poMessage As T4.Messages.Message) As Boolean

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbServer As Boolean, ByVal psDisconnectTrace As String, ByVal pbUseReceiveQueue As Boolean)
      MyBase.New()

      mbServer = pbServer
      ' A server-side connection is wanted as soon as it exists. A client waits for Connect to set
      ' this flag before OnConnectTimer starts trying to connect.
      mbShouldBeConnected = pbServer

      moConfig = poConfig
      msName = poConfig.Description

      miTimerInterval = Convert.ToInt32(Config("Timer"))
      miHeartbeatInterval = Convert.ToInt32(Config("Timer"))
      ' With a debugger attached, the heartbeat interval is ten times longer. This stops
      ' breakpoints from triggering the no-data disconnect or the spacing between reconnect
      ' attempts.
      If Debugger.IsAttached Then miHeartbeatInterval *= 10

      msDisconnectTrace = psDisconnectTrace

      ' The count and memory limits come from configuration. QueueMessages throws once either
      ' limit would be exceeded, and SendMessage turns that exception into a backlog error
      ' followed by a disconnect.
      moSendQueue = New EventQueueSelfThreadMessage(AddressOf OnSendQueue, Convert.ToInt32(Config("MaxSendQueueMessages")), Convert.ToInt64(Config("MaxSendQueueMemory")))
      If goSwitchTrace.TraceInfo Then Trace.WriteLine("Connection::New " & GetDescription() & ", Server: " & pbServer & ", ReceiveQueue: " & pbUseReceiveQueue, "T4Connection")

      ' Without a receive queue, messages are processed inline on the thread that calls
      ' ReceiveMessage. With one, they are processed in batches by OnReceiveQueue.
      If pbUseReceiveQueue Then
        moReceiveQueue = New EventQueueLockFreeThread("BaseConnectionReceive", AddressOf OnReceiveQueue)
      End If

      ' Per-message logging is turned on either for this connection by its own Log setting, or for
      ' every connection by the ConnectionLog app setting being "-1".
      If CBool(poConfig("Log")) OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1" Then
        moLog = New ConnectionLog(moConfig, SessionID, msName, pbServer, 0)
      End If

      goThread.AddConnection(Me)
    End Sub

#Region " Dispose "
    ''' <summary>
    ''' mbDisposing blocks re-entry during teardown, and while it is set RaiseDisconnected does
    ''' nothing, so no Disconnected or ConnectFailed events fire from here. Because the flag is
    ''' cleared at the end, a later call to Dispose runs the whole sequence again.
    ''' </summary>
    Public Overrides Sub Dispose()
      If mbDisposing = False Then
        mbDisposing = True
        Try
          Trace.WriteLine("Connection::Dispose " & GetDescription() & ", Removing Connection", "T4Connection")
          ' The connection is removed from goThread before the transport and queues are torn down.
          ' Disconnect runs before the send queue is disposed.
          goThread.RemoveConnection(Me)

          Disconnect()

          If moSendQueue IsNot Nothing Then
            moSendQueue.Dispose()
            moSendQueue = Nothing
          End If
          If moReceiveQueue IsNot Nothing Then
            moReceiveQueue.Dispose()
            moReceiveQueue = Nothing
          End If

          If moLog IsNot Nothing Then
            moLog.Dispose()
            moLog = Nothing
          End If

          ' LogUsage runs last and writes a final usage line. It has an effect only if
          ' mdConnectTime is still set, meaning no RaiseDisconnected has run since the last
          ' connect.
          LogUsage()

        Catch ex As Exception
          Try
            Trace.WriteLine("Connection::Dispose " & GetDescription() & ", Error: " & ex.ToString, "T4Connection")
          Catch

          End Try
        End Try
        mbDisposing = False

      End If
    End Sub
#End Region

#Region " Communication Controls "
    Public Overrides Sub Connect()
      If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::Connect " & GetDescription() & "", "T4Connection")
      mbShouldBeConnected = True
    End Sub
    ''' <summary>
    ''' Clears the wish to be connected first, so OnConnectTimer will not reconnect. Any exception
    ''' from the derived teardown is swallowed, so Disconnect never throws from that call.
    ''' </summary>
    Public Overrides Sub Disconnect()
      mbShouldBeConnected = False
      Try
        OnDisconnectRequest()
      Catch

      End Try
      mbExpectingDisconnect = False
    End Sub
    ''' <summary>
    ''' Returns False without queueing if the connection is down or not ReadyForMessages. Otherwise
    ''' the message is queued as a binary clone. A True result means only that it was queued, not
    ''' that it was sent.
    ''' </summary>
    Public Overrides Function SendMessage(ByVal poMessage As T4.Messages.Message) As Boolean
      If IsConnected Then
        If ReadyForMessages Then
          Dim loMsg As MsgBinaryClone = poMessage.CreateBinaryClone
          Try
            moSendQueue.Enqueue(loMsg)

          Catch ex As Exception
            ' Enqueue throws when the queue's count or memory limit is hit. The backlog is
            ' reported and the connection is torn down, rather than letting the queue grow without
            ' limit.
            RaiseEventSendBacklogError(Me, ex.Message)
            StandardDisconnectOnError("Connection::SendMessage", "Error", ex)
            Return False

          End Try
          ' Both the interval figures and the lifetime peaks keep the largest values seen.
          ' LogUsage clears only the interval figures.
          mlSendQueueCount = Math.Max(mlSendQueueCount, moSendQueue.Count)
          mlSendQueuePeakCount = Math.Max(mlSendQueuePeakCount, moSendQueue.Count)
          mlSendQueueSize = Math.Max(mlSendQueueSize, moSendQueue.Size)
          mlSendQueuePeakSize = Math.Max(mlSendQueuePeakSize, moSendQueue.Size)


          Return True
        Else
          If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Connection::SendMessage {0} ReadyForMessages=False", GetDescription()), "T4Connection")
          Return False
        End If
      Else
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Connection::SendMessage {0} IsConnected=False", GetDescription()), "T4Connection")
        Return False
      End If
    End Function
    ''' <summary>
    ''' Wraps the collection in a single MessageArray and sends it as one message. On receipt,
    ''' ReceiveMessageImp unwraps a MessageArray and dispatches each message inside it.
    ''' </summary>
    Public Overrides Function SendMessage(ByVal poMessages As System.Collections.ICollection) As Boolean
      Dim loMsgs As New MessageArray(poMessages)
      Return SendMessage(CType(loMsgs, Message))
    End Function
#End Region

#Region " SendQueue "
    Private Sub OnSendQueue(ByVal poMsgs As System.Collections.ICollection)
      OnSendQueueImp(poMsgs)
    End Sub
    ''' <summary>
    ''' The queue calls this with the next batch. How the batch is turned into sends depends on
    ''' Batching. A failed send throws into the catch block, which disconnects through
    ''' StandardDisconnectOnError; that also calls SendComplete(False), which stops the queue.
    ''' </summary>
    Private Function OnSendQueueImp(ByVal poMsgs As System.Collections.ICollection) As Boolean
      Dim lbSent As Boolean = True
      Try
        Dim loPT As New PerformanceTimer(True)
        Dim liLength As Integer = 0
        Dim liCount As Integer = 0
        If mbConnected Then
          Select Case Batching
            ' Any compresses the whole batch into one message, so one OnSendMessage call and one
            ' counted message cover the batch.
            Case BatchSetting.Any
              Dim loMsg As Message = MsgCompressed.Compress(poMsgs)

              lbSent = OnSendMessage(loMsg)
              If lbSent = False Then Exit Select

              liLength += CInt(loMsg.Length)
              liCount += 1

              LogSend(loMsg)

            Case BatchSetting.AnyNoCompression
              ' A batch of two or more messages is wrapped in one MessageArray. A batch of one is
              ' sent as it is: the loop skips null entries and exits after the first message it
              ' sends.
              If poMsgs.Count > 1 Then
                Dim loMsgs As New MessageArray
                loMsgs.AddRange(poMsgs)

                lbSent = OnSendMessage(loMsgs)
                If lbSent = False Then Exit Select

                liLength += CInt(CType(loMsgs, Message).Length)
                liCount += 1

                LogSend(CType(loMsgs, Message))

              Else
                For Each lo As Message In poMsgs
                  If lo IsNot Nothing Then
                    lbSent = OnSendMessage(lo)
                    If lbSent = False Then Exit For

                    liLength += CInt(lo.Length)
                    liCount += 1

                    LogSend(lo)
                    Exit For
                  End If
                Next
              End If

            ' With no batching, each message is sent on its own. lbSent ends up holding the result
            ' for the last non-null message, and LogSend and the counters record only the messages
            ' that were sent.
            Case Else
              For Each lo As Message In poMsgs
                If lo IsNot Nothing Then
                  lbSent = OnSendMessage(lo)

                  If lbSent Then
                    liLength += CInt(lo.Length)
                    liCount += 1

                    LogSend(lo)
                  End If
                End If
              Next
          End Select

          ' The count and length are the units actually handed to OnSendMessage. For Any or a
          ' MessageArray that is one message, with the length of the wrapper.
          If lbSent Then
            LogMsgSent(liCount, liLength, loPT.StopMilliseconds)
          Else
            Throw New Exception("Failed to send message")
          End If

        Else
          ' When not connected, SendComplete(False) stops the queue from delivering further
          ' batches. lbSent stays True, so no exception and no disconnect follow.
          Trace.WriteLine("Connection::OnSendQueueImp " & GetDescription() & " Failed to send message as not connected", "T4Connection")
          SendComplete(False)
        End If

      Catch ex As Exception
        StandardDisconnectOnError("Connection::OnSendQueueImp", "Failed to send message", ex)
      End Try

      Return lbSent
    End Function
    ''' <summary>
    ''' Passes the result to the send queue. True releases the next pending message or batch through
    ''' CallbackComplete; False leaves the queue idle until the next Enqueue.
    ''' </summary>
    Protected Sub SendComplete(ByVal pbContinue As Boolean)
      If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::SendComplete Continue: " & pbContinue.ToString & ", " & GetDescription(), "T4Connection")
      If moSendQueue IsNot Nothing Then
        moSendQueue.CallbackComplete(pbContinue)
      Else
        Trace.WriteLine("Connection::SendComplete No SendQueue!: " & pbContinue.ToString & ", " & GetDescription(), "T4Connection")
      End If
    End Sub
#End Region

#Region " ReceiveMessage "
    ''' <summary>
    ''' pbData is used only by the connection log. The receive time is stamped before queueing, so
    ''' it records arrival rather than processing time.
    ''' </summary>
    Protected Sub ReceiveMessage(ByVal poMessage As Message, ByVal pbData() As Byte)

      mdLastMsgReceivedTime = HighResolutionDateTime.Now
      LogReceive(poMessage, pbData)

      If moReceiveQueue Is Nothing Then
        Me.ReceiveMessageImp(poMessage, False)

      Else
        moReceiveQueue.Enqueue(poMessage)

      End If
    End Sub

    ''' <summary>
    ''' pbCheckDelay is True only for the first message of each batch taken from the receive queue,
    ''' so one age check covers the whole batch. Recursive calls for wrapped messages pass False.
    ''' </summary>
    Private Sub ReceiveMessageImp(ByVal poMessage As Message, ByVal pbCheckDelay As Boolean)
      Dim lbContinue As Boolean = True

      If moReceiveQueue IsNot Nothing AndAlso pbCheckDelay Then
        ' Worked example: with MaxReceiveQueueDelay set to 5000, an age of 6000 disconnects, 1500
        ' traces a warning, 250 traces at info level, 5 traces at verbose level, and 0.5 traces
        ' nothing.
        Dim ldblAge As Double = Convert.ToDouble(poMessage.TagAge)

        If ldblAge > Convert.ToInt32(moConfig("MaxReceiveQueueDelay")) Then
          Trace.WriteLine(String.Format("Connection::ReceiveMessageImp {0} Message [{1}] Delayed: {2:0.0}ms longer than MaxReceiveQueueDelay: {3}, disconnecting.", GetDescription(), poMessage.MessageType, ldblAge, moConfig("MaxReceiveQueueDelay")), "Error")
          StandardDisconnectOnError("Connection::ReceiveMessageImp", String.Format("Message [{0}] Delayed: {1:0.0}ms longer than MaxReceiveQueueDelay: {2}", poMessage.MessageType, ldblAge, moConfig("MaxReceiveQueueDelay")), Nothing)
          lbContinue = False

        ElseIf ldblAge > 1000 Then
          Trace.WriteLine(String.Format("Connection::ReceiveMessageImp {0} Message [{1}] Delayed: {2:0.0}ms", GetDescription(), poMessage.MessageType, ldblAge), "Warning")

        ElseIf ldblAge > 10 Then
          If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Connection::ReceiveMessageImp {0} Message [{1}] Delayed: {2:0.0}ms", GetDescription(), poMessage.MessageType, ldblAge), "T4Connection")

        ElseIf ldblAge > 1 Then
          If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::ReceiveMessageImp {0} Message [{1}] Delayed: {2:0.0}ms", GetDescription(), poMessage.MessageType, ldblAge), "T4Connection")
        End If
      End If

      If lbContinue Then
        ' The batch timer starts with the first message after the last batch completion, so its
        ' elapsed time covers the whole batch.
        If moPerfBatchTimer Is Nothing Then moPerfBatchTimer = New PerformanceTimer(True)

        Select Case poMessage.MessageType
          ' Heartbeats, heartbeat responses and disconnect notices are handled here and never
          ' reach RaiseMessage. They are therefore left out of the per-batch count and length
          ' passed to LogMsgReceive.
          Case MessageType.MsgHeartbeat
            Me.ProcessHeartbeat(poMessage)
          Case MessageType.MsgHeartbeatResponse
            Me.ProcessHeartbeatResponse(poMessage)
          Case MessageType.MsgDisconnectNotice
            Me.ExpectingDisconnect = True
          Case MessageType.MsgConnectionSettings
            ' If the remote side reports a debugger attached, the local heartbeat interval is
            ' stretched tenfold, so the no-data check allows for the remote side being paused.
            If CType(poMessage, MsgConnectionSettings).DebuggerIsAttached Then
              miHeartbeatInterval *= 10
              Trace.WriteLine(String.Format("Connection::ReceiveMessageImp [{0}] DebuggerIsAttached", GetDescription), "Info")
            End If
            RaiseMessage(poMessage)

          Case MessageType.MessageArray
            Dim loMsgs As MessageArray = CType(poMessage, MessageArray)
            For Each loMsg As Message In loMsgs
              ReceiveMessageImp(loMsg, False)
            Next
            RaiseMessageBatchCompleteImp(False)

          Case MessageType.MsgCompressed
            Dim loMsg As MsgCompressed = CType(poMessage, MsgCompressed)
            ReceiveMessageImp(loMsg.Message, False)

          Case Else
            RaiseMessage(poMessage)
        End Select
      End If
    End Sub
    ''' <summary>
    ''' Messages that arrive after the connection has dropped are skipped. The delay check moves on
    ''' to the first message that is actually processed.
    ''' </summary>
    Private Sub OnReceiveQueue(ByVal poMsgs As System.Collections.ICollection)
      Dim lbCheckDelay As Boolean = True

      For Each lo As Message In poMsgs
        If Me.IsConnected Then
          ReceiveMessageImp(lo, lbCheckDelay)
          lbCheckDelay = False
        End If
      Next

      ' Completion is always raised with logging on, so the batch statistics are written and reset
      ' once per dequeued batch.
      RaiseMessageBatchCompleteImp(True)
    End Sub

    Private moPerfBatchTimer As PerformanceTimer
    Private miPerfBatchCount As Integer
    Private miPerfBatchLength As Integer


    Private Sub RaiseMessage(ByVal poMessage As Message)


      ' The count and length gathered here feed LogMsgReceive when the batch completes.
      miPerfBatchCount += 1
      miPerfBatchLength += CInt(poMessage.Length)

      Try
        RaiseEventMessage(Me, poMessage)

      Catch ex As OutOfMemoryException
        ' Exceptions thrown by message handlers are logged and not rethrown, so one failing
        ' handler cannot stop the processing of later messages or break the receive path.
        ' OutOfMemoryException goes to the disconnect error category.
        Trace.WriteLine(String.Format("Connection::RaiseMessage [{0}], MsgType: {1}, Length: {2}, Error in Message handler: {3}", GetDescription, poMessage.MessageType, poMessage.Length, ex.ToString), GetDisconnectErrorCatagory)

      Catch ex As Exception
        Trace.WriteLine("Connection::RaiseMessage " & GetDescription() & " Error in Message handler: " & ex.ToString, "Error")

      End Try
    End Sub

    ''' <summary>
    ''' This only works when there is no receive queue; with a queue, OnReceiveQueue raises
    ''' completion itself after each batch. Derived classes call it after delivering a group of
    ''' messages inline.
    ''' </summary>
    Protected Sub RaiseMessageBatchComplete()
      If moReceiveQueue Is Nothing Then
        RaiseMessageBatchCompleteImp()
      End If
    End Sub
    Private Sub RaiseMessageBatchCompleteImp(Optional ByVal pbLog As Boolean = True)
      If pbLog Then
        If miPerfBatchCount > 0 Then
          ' Timing thresholds: above 1000 ms goes to the warning category, above 10 ms is traced
          ' at info level, and anything lower at verbose level. For example, a 40 ms batch of 12
          ' messages is traced only if info tracing is on.
          If moPerfBatchTimer.StopMilliseconds > 1000 Then
            Trace.WriteLine(String.Format("Connection::RaiseMessageBatchComplete {0} Duration: {1:0.0}ms, Count: {2}, Length: {3}", GetDescription, moPerfBatchTimer.ElapsedMilliseconds, miPerfBatchCount, miPerfBatchLength), "Warning")
          ElseIf moPerfBatchTimer.ElapsedMilliseconds > 10 Then
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Connection::RaiseMessageBatchComplete {0} Duration: {1:0.0}ms, Count: {2}, Length: {3}", GetDescription, moPerfBatchTimer.ElapsedMilliseconds, miPerfBatchCount, miPerfBatchLength), "Timing")
          Else
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::RaiseMessageBatchComplete {0} Duration: {1:0.0}ms, Count: {2}, Length: {3}", GetDescription, moPerfBatchTimer.ElapsedMilliseconds, miPerfBatchCount, miPerfBatchLength), "Timing")
          End If

          LogMsgReceive(miPerfBatchCount, miPerfBatchLength, moPerfBatchTimer.ElapsedMilliseconds)
        End If
        ' Reset even when the count is zero, so the next batch starts a fresh timer.
        moPerfBatchTimer = Nothing
        miPerfBatchCount = 0
        miPerfBatchLength = 0
      End If
    End Sub

    ''' <summary>
    ''' Prevents re-entry. SendComplete or the Disconnected handlers may fail again and call back
    ''' into this method while it is still running.
    ''' </summary>
    Private mbInStandardDisconnectOnError As Boolean = False
    Protected Sub StandardDisconnectOnError(ByVal psMethod As String, ByVal psErrorMessage As String, ByVal poEx As Exception)
      Try
        If goSwitchTrace.TraceVerbose Then
          If poEx Is Nothing Then
            Trace.WriteLine(String.Format("StandardDisconnectOnError {0} {1}\n\r{2}", psMethod, GetDescription(), psErrorMessage), "T4Connection")
          Else
            Trace.WriteLine(String.Format("StandardDisconnectOnError {0} {1}\n\r{2}: {3}", psMethod, GetDescription(), psErrorMessage, poEx.ToString), "T4Connection")
          End If
        End If

        If mbInStandardDisconnectOnError = False Then
          Try
            mbInStandardDisconnectOnError = True

            ' The send queue is stopped before anything else, so no further batches go to a
            ' transport that has failed.
            SendComplete(False)

            ' Only an unexpected failure on a wanted connection is traced under the disconnect
            ' error category. After a disconnect notice the trace is at info level, and in both
            ' cases RaiseDisconnected follows. When the connection is not wanted, the failure is
            ' only traced.
            If mbShouldBeConnected Then
              If mbExpectingDisconnect Then
                If goSwitchTrace.TraceInfo Then
                  If poEx Is Nothing Then
                    Trace.WriteLine(String.Format("{0} {1}\n\r{2}", psMethod, GetDescription(), psErrorMessage), "T4Connection")
                  Else
                    Trace.WriteLine(String.Format("{0} {1}\n\r{2}: {3}", psMethod, GetDescription(), psErrorMessage, poEx.ToString), "T4Connection")
                  End If
                End If
              Else
                If poEx Is Nothing Then
                  Trace.WriteLine(String.Format("{0} {1}\n\r{2}", psMethod, GetDescription(), psErrorMessage), GetDisconnectErrorCatagory)
                Else
                  Trace.WriteLine(String.Format("{0} {1}\n\r{2}: {3}", psMethod, GetDescription(), psErrorMessage, poEx.ToString), GetDisconnectErrorCatagory)
                End If
              End If

              RaiseDisconnected(psErrorMessage)

            Else
              If goSwitchTrace.TraceInfo Then
                If poEx Is Nothing Then
                  Trace.WriteLine(String.Format("{0} {1}\n\r{2} while shouldn't be connected or expecting disconnect", psMethod, GetDescription(), psErrorMessage), "T4Connection")
                Else
                  Trace.WriteLine(String.Format("{0} {1}\n\r{2} while shouldn't be connected or expecting disconnect: {3}", psMethod, GetDescription(), psErrorMessage, poEx.ToString), "T4Connection")
                End If
              End If
            End If

          Finally
            mbInStandardDisconnectOnError = False
          End Try
        End If

      Catch ex As Exception
        Trace.WriteLine(String.Format("Connection::StandardDisconnectOnError {0}\n\rError: {1}", GetDescription(), ex.ToString), "Error")

      End Try
    End Sub
#End Region

#Region " ConnectTimer "
    ''' <summary>
    ''' Applies only to client connections. A connect attempt is made when the connection is wanted,
    ''' down, not being torn down and not expecting a disconnect, and at least one heartbeat
    ''' interval has passed since the last attempt. Example: with a 5000 ms interval, failed
    ''' attempts repeat about every 5 seconds.
    ''' </summary>
    Friend Sub OnConnectTimer()

      Try
        If mbServer = False AndAlso _
         mbShouldBeConnected AndAlso _
         Not IsConnected AndAlso _
         Not mbDisconnecting AndAlso _
         Not mbExpectingDisconnect AndAlso _
         HighResolutionDateTime.Now > mdLastConnectionAttempt.AddMilliseconds(miHeartbeatInterval) Then

          If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::OnConnectTimer " & GetDescription() & " Calling OnConnectRequest", "T4Connection")
          ' The heartbeat counters are cleared before connecting, so a new connection is not
          ' judged on ticks left over from the old one.
          miPendingHeartbeats = 0
          ResetReceiveHeartbeat()
          ResetSendHeartbeat()
          mdLastConnectionAttempt = HighResolutionDateTime.Now
          mbExpectingDisconnect = False

          OnConnectRequest()
        End If

      Catch ex As Exception
        Trace.WriteLine("Connection::OnConnectTimer " & GetDescription() & " Error: " & ex.ToString, "Error")

      End Try
    End Sub

    ''' <summary>
    ''' Within this class these two resets are called only from RaiseConnected and OnConnectTimer.
    ''' Both are Protected, so derived classes can call them too.
    ''' </summary>
    Protected Sub ResetReceiveHeartbeat()
      miHeartbeatReceiveCounter = 0
      mdLastDataReceivedTime = HighResolutionDateTime.Now
    End Sub
    Protected Sub ResetSendHeartbeat()
      miHeartbeatSendCounter = 0
      mdLastMsgSentTime = HighResolutionDateTime.Now
    End Sub

#End Region

#Region " OnHeartbeatTimer "
    Private miHeartbeatReceiveCounter As Integer
    Private miHeartbeatSendCounter As Integer
    ''' <summary>
    ''' Each call counts as one tick. The receive tick count is compared to MaxPendingHeartbeats
    ''' times the interval in seconds. Example: with MaxPendingHeartbeats 3 and a 5000 ms interval
    ''' the limit is 15, so the 16th tick in a row without a reset causes a disconnect. A
    ''' MaxPendingHeartbeats of zero or less turns off all checks and heartbeat sending.
    ''' </summary>
    Friend Sub OnHeartbeatTimer()
      Dim loMsg As Messages.MsgHeartbeat
      Dim lbHandled As Boolean

      Try
        If Me.IsConnected AndAlso Convert.ToInt32(moConfig("MaxPendingHeartbeats")) > 0 AndAlso Not mbDisconnecting AndAlso Not mbExpectingDisconnect Then
          miHeartbeatReceiveCounter += 1 'This will be reset when we actually receive a message (which includes heartbeats)
          miHeartbeatSendCounter += 1 'This will be reset when we send any message
          If Me.ReadyForMessages Then

            ' The "/" operator here gives a Double, so an interval that is not a whole number of
            ' seconds still gives a fractional limit rather than a truncated one.
            If miHeartbeatReceiveCounter > (Convert.ToInt32(moConfig("MaxPendingHeartbeats")) * miHeartbeatInterval / 1000) Then
              Trace.WriteLine("Connection::OnHeartbeatTimer " & GetDescription() & " Too long since last data received [" & Format(mdLastDataReceivedTime, "dd MMM yyyy HH:mm:ss") & "], Count: " & miHeartbeatReceiveCounter & " - disconnecting", GetDisconnectErrorCatagory())
              Me.OnDisconnectRequest()
              ' The disconnect is raised on a thread-pool thread, so the timer callback does not
              ' wait for the Disconnected handlers to finish.
              RaiseDisconnectedThread("OnHeartbeatTimer: Too long since last data received")

            Else
              If Me.IsConnected Then
                ' A heartbeat is sent when the send tick count reaches the interval in seconds, or
                ' when one interval has passed since the last heartbeat attempt. Example: with a
                ' 5000 ms interval, that is after 5 ticks or after 5 seconds.
                If miHeartbeatSendCounter >= (miHeartbeatInterval / 1000) OrElse mdLastHeartbeatAttempt.AddMilliseconds(miHeartbeatInterval) < HighResolutionDateTime.Now Then
                  loMsg = New Messages.MsgHeartbeat
                  loMsg.TimeStamp = HighResolutionDateTime.Now.Ticks

                  lbHandled = False
                  ' A handler can send the heartbeat itself and set lbHandled; otherwise the
                  ' heartbeat goes through the normal send queue. The attempt time is updated only
                  ' if one of these succeeds, so a failed send is retried on the next tick.
                  RaiseEventHeartbeatSendNeeded(Me, loMsg, lbHandled)
                  If lbHandled Then
                    mdLastHeartbeatAttempt = HighResolutionDateTime.Now

                  ElseIf SendMessage(loMsg) Then
                    mdLastHeartbeatAttempt = HighResolutionDateTime.Now
                  End If
                End If
              End If
            End If

          End If
        End If

        ' The heartbeat timer also triggers the usage report, about once a minute.
        If mdLastUsageTime.AddMinutes(1) < HighResolutionDateTime.Now Then LogUsage()

      Catch ex As Exception
        Trace.WriteLine("Connection::OnHeartbeatTimer " & GetDescription() & " Error: " & ex.ToString, "Error")
      End Try
    End Sub
#End Region

#Region " LogUsage "
    ''' <summary>
    ''' Reports and clears the interval counters, but only while connected. mdConnectTime is cleared
    ''' by RaiseDisconnected, so Ticks is zero then. Quiet intervals, with no more than 1 KB moved
    ''' in either direction and no send-queue use, are not traced but are still reset.
    ''' </summary>
    Private Sub LogUsage()

      If mdConnectTime.Ticks > 0 Then
        Dim lbWriteToLog As Boolean = False
        If mlDataSent > 1024 OrElse mlDataReceived > 1024 OrElse mlSendQueueCount > 0 Then
          lbWriteToLog = True
        End If

        If Not Debugger.IsAttached Then
          If lbWriteToLog Then

            ' The average rates assume a 60-second interval. Example: 15360 bytes sent gives 15360
            ' / 1024 / 60 * 8, which is 2 kbits per second.
            Trace.WriteLine( _
              String.Format("Usage {0} MsgSent: {1:#,###,##0}/{2:#,###,##0}, DataSent: {3:#,###,##0}/{4:#,###,##0}kb, MsgRec: {5:#,###,##0}/{6:#,###,##0}, DataRec: {7:#,###,##0}/{8:#,###,##0}kb, Time Connected: {9}, AvgSent: {10:#,###,##0}kbitsps, AvgRec: {11:#,###,##0}kbitsps, SendQueueCount: {12:#,###,##0}/{13:#,###,##0}, SendQueueSize: {14:#,###,##0}/{15:#,###,##0}kb", _
                        GetDescription(), mlMsgSent, mlMsgSentTotal, mlDataSent / 1024, mlDataSentTotal / 1024, mlMsgReceived, mlMsgReceivedTotal, mlDataReceived / 1024, mlDataReceivedTotal / 1024, HighResolutionDateTime.Now.Subtract(mdConnectTime), mlDataSent / 1024 / 60 * 8, mlDataReceived / 1024 / 60 * 8, mlSendQueueCount, mlSendQueuePeakCount, mlSendQueueSize / 1024, mlSendQueuePeakSize / 1024), "T4Connection")
          End If
        End If
        mdLastUsageTime = HighResolutionDateTime.Now

        mlMsgSent = 0
        mlDataSent = 0
        mlMsgReceived = 0
        mlDataReceived = 0
        mlSendQueueCount = 0
        mlSendQueueSize = 0
      End If

    End Sub
#End Region

#Region " Connected/Disconnected "
    ''' <summary>
    ''' All counters are reset and mbConnected is set before the Connected event fires. Handlers
    ''' therefore see IsConnected as True and can send, as long as ReadyForMessages is also set. The
    ''' send-queue peaks are not reset.
    ''' </summary>
    Protected Sub RaiseConnected()
      Me.ResetSendHeartbeat()
      Me.ResetReceiveHeartbeat()

      mdLastMsgReceivedTime = HighResolutionDateTime.Now
      mdLastUsageTime = HighResolutionDateTime.Now
      mdConnectTime = HighResolutionDateTime.Now
      mlMsgSent = 0
      mlMsgSentTotal = 0
      mlDataSent = 0
      mlDataSentTotal = 0
      mlMsgReceived = 0
      mlMsgReceivedTotal = 0
      mlDataReceived = 0
      mlDataReceivedTotal = 0

      mbConnected = True
      RaiseEventConnected(Me)
    End Sub

    ''' <summary>
    ''' Runs RaiseDisconnected on the thread pool, for callers such as the heartbeat timer that must
    ''' not wait for the event handlers.
    ''' </summary>
    Protected Sub RaiseDisconnectedThread(ByVal psReason As String)
      If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::RaiseDisconnectedThread " & GetDescription(), "T4Connection")
      Threading.ThreadPool.QueueUserWorkItem(AddressOf RaiseDisconnected, psReason)
    End Sub
    ''' <summary>
    ''' Does nothing while a disconnect is already under way or the instance is being disposed. The
    ''' mbDisconnecting flag also pauses both timers until the handlers return.
    ''' </summary>
    Protected Sub RaiseDisconnected(ByVal psReason As Object)
      If mbDisconnecting = False AndAlso mbDisposing = False Then
        mbDisconnecting = True
        Trace.WriteLine(String.Format("Connection::RaiseDisconnected {0} Reason: {1}", GetDescription(), psReason), "T4Connection")
        Try
          ' Usage is logged before mdConnectTime is cleared, because LogUsage reports only while
          ' the connect time is set.
          LogUsage()
          mdConnectTime = Nothing
          Dim lbDisconnect As Boolean = True

          ' A drop from an established connection raises Disconnected; a failure before
          ' RaiseConnected raises ConnectFailed. Either way the derived transport is told to tear
          ' down first.
          If mbConnected Then
            mbConnected = False
            OnDisconnectRequest()

            RaiseEventDisconnected(Me, CStr(psReason), lbDisconnect)

          Else
            OnDisconnectRequest()

            RaiseEventConnectFailed(Me, CStr(psReason), lbDisconnect)

          End If

          ' A handler that sets lbDisconnect to False clears the wish to be connected, which stops
          ' OnConnectTimer from reconnecting.
          If lbDisconnect = False Then
            mbShouldBeConnected = False
          End If

        Catch ex As Exception
          Trace.WriteLine("Connection::RaiseDisconnected " & GetDescription() & " Error: " & ex.ToString, "Error")

        End Try
        If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::RaiseDisconnected " & GetDescription() & " Finished", "T4Connection")
        mbDisconnecting = False
        mbExpectingDisconnect = False
      End If
    End Sub
#End Region

#Region " Verify "
    ''' <summary>
    ''' Fails closed: the result is False unless an event handler sets lbValid to True.
    ''' </summary>
    Protected Function RaiseVerify(ByVal psRemoteName As String, ByVal psDomainName As String) As Boolean
      Dim lbValid As Boolean = False
      RaiseEventVerify(psRemoteName, psDomainName, lbValid)
      Return lbValid
    End Function
#End Region

#Region " Process Heartbeat Messages "
    Private Sub ProcessHeartbeat(ByVal poMessage As Message)
      Dim loHeartbeat As MsgHeartbeat = CType(poMessage, MsgHeartbeat)

      Dim llLastDiff As Long = mlServerTimeDiff
      Dim lnDiff As TimeSpan
      Dim lnChange As TimeSpan

      Try
        ' The offset is in ticks. Example: if the remote timestamp is 1,000,000 ticks ahead of
        ' local time, the offset is 1,000,000 ticks, which is 100 ms, and RemoteTime adds it. If
        ' reading the timestamp fails, the offset resets to zero.
        mlServerTimeDiff = loHeartbeat.TimeStamp - HighResolutionDateTime.Now.Ticks

      Catch ex As Exception
        mlServerTimeDiff = 0

      End Try

      lnDiff = New TimeSpan(mlServerTimeDiff)
      lnChange = New TimeSpan(mlServerTimeDiff - llLastDiff)

      If Debugger.IsAttached = False Then
        ' A trace is written outside verbose mode only if the clocks differ by more than a day, or
        ' the offset grew by more than 10 ms since the last heartbeat.
        If Math.Abs(lnDiff.TotalDays) > 1 OrElse lnChange.TotalMilliseconds > 10 Then
          Trace.WriteLine("Connection::ProcessHeartbeat " & GetDescription() & " TimeDiff: " & lnDiff.ToString & ", Change: " & lnChange.ToString, "T4Connection")
        Else
          If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::ProcessHeartbeat " & GetDescription() & " TimeDiff: " & lnDiff.ToString & ", Change: " & lnChange.ToString, "T4Connection")
        End If
      End If

      ' The response carries back the sender's original timestamp. Its arrival on the other side
      ' counts as traffic there.
      If Me.RespondToHeartbeats Then
        Dim loResponse As New Messages.MsgHeartbeatResponse
        loResponse.TimeStamp = loHeartbeat.TimeStamp
        SendMessage(CType(loResponse, Message))
      End If
    End Sub

    Private Sub ProcessHeartbeatResponse(ByVal poMessage As Message)
      'Do nothing, all we need to do is notice that we did get and deal with messages
    End Sub
#End Region

    ''' <summary>
    ''' Until a host address has been assigned, disconnect errors are traced under the ordinary
    ''' connection category rather than the configured error category.
    ''' </summary>
    Protected Function GetDisconnectErrorCatagory() As String
      If HostAddress = mcsUninitialisedIP Then
        Return "T4Connection"
      Else
        Return msDisconnectTrace
      End If
    End Function

    ''' <summary>
    ''' The type name has every "Connection" removed, ignoring case; for example, SocketConnection
    ''' appears as Socket. The result is an XML-like tag used to identify this connection in all its
    ''' trace lines.
    ''' </summary>
    Protected Function GetDescription() As String
      Return String.Format("<desc type=""{0}"" src=""{1}"" dest=""{2}"" id=""{3}"" name=""{4}"" />", Replace(Me.GetType.Name, "Connection", "", 1, -1, CompareMethod.Text), NetworkUtil.MachineName, Me.HostAddress, SessionID, Name)
    End Function

#Region " Accessors "

#Region " Settings "
    Public Overrides ReadOnly Property HostAddress() As String
      Get
        Return msHostAddress
      End Get
    End Property
    Public Overrides ReadOnly Property LocalAddress() As String
      Get
        Return msLocalAddress
      End Get
    End Property
    Public Overrides ReadOnly Property RemoteAddress() As String
      Get
        Return msRemoteAddress
      End Get
    End Property

    Protected ReadOnly Property Server() As Boolean
      Get
        Return mbServer
      End Get
    End Property
    Friend ReadOnly Property Config() As ConnectionSvrConfiguration.ConnectionServer
      Get
        Return moConfig
      End Get
    End Property
    Public Overrides ReadOnly Property SessionID() As String
      Get
        Return Me.msSessionID
      End Get
    End Property
    ''' <summary>
    ''' Renaming also renames the per-connection log file when logging is on.
    ''' </summary>
    Public Overrides Property Name() As String
      Get
        Return msName
      End Get
      Set(ByVal value As String)
        If msName <> value Then
          msName = value
          If moLog IsNot Nothing Then moLog.Rename(value)
        End If
      End Set
    End Property
    Public Overrides ReadOnly Property IsConnected() As Boolean
      Get
        Return mbConnected
      End Get
    End Property
    Public Overrides ReadOnly Property ShouldBeConnected() As Boolean
      Get
        Return mbShouldBeConnected
      End Get
    End Property
    Public Overrides ReadOnly Property PendingHeartbeats() As Integer
      Get
        Return miPendingHeartbeats
      End Get
    End Property
    Public Overrides Property ReadyForMessages() As Boolean
      Get
        Return mbReadyForMessages
      End Get
      Set(ByVal Value As Boolean)
        If mbReadyForMessages <> Value Then
          mbReadyForMessages = Value
        End If
      End Set
    End Property


    Public Overrides Function RemoteTime() As Date
      Return HighResolutionDateTime.Now.AddTicks(mlServerTimeDiff)
    End Function
    Public Overrides Function RemoteTime(ByVal pdTime As Date) As Date
      Return pdTime.AddTicks(mlServerTimeDiff)
    End Function

    Public Overrides Property ExpectingDisconnect() As Boolean
      Get
        Return mbExpectingDisconnect
      End Get
      Set(ByVal Value As Boolean)
        If mbExpectingDisconnect <> Value Then
          mbExpectingDisconnect = Value
          If mbExpectingDisconnect Then If goSwitchTrace.TraceInfo Then Trace.WriteLine("Connection::ExpectingDisconnect " & GetDescription() & "", "T4Connection")
        End If
      End Set
    End Property
    Public Overrides Property RespondToHeartbeats() As Boolean
      Get
        Return mbRespondToHeartbeats
      End Get
      Set(ByVal value As Boolean)
        mbRespondToHeartbeats = value
      End Set
    End Property
#End Region

#Region " Usage "
    Public Overrides ReadOnly Property MessagesSent() As Long
      Get
        Return mlMsgSentTotal
      End Get
    End Property
    Public Overrides ReadOnly Property MessagesReceived() As Long
      Get
        Return mlMsgReceivedTotal
      End Get
    End Property
    Public Overrides ReadOnly Property BytesSent() As Long
      Get
        Return mlDataSentTotal
      End Get
    End Property
    Public Overrides ReadOnly Property BytesReceived() As Long
      Get
        Return mlDataReceivedTotal
      End Get
    End Property
    Public Overrides ReadOnly Property PeakSendQueueCount() As Long
      Get
        Return mlSendQueuePeakCount
      End Get
    End Property
    Public Overrides ReadOnly Property PeakSendQueueSize() As Long
      Get
        Return mlSendQueuePeakSize
      End Get
    End Property
    Public Overrides ReadOnly Property SendQueueCount() As Long
      Get
        Return mlSendQueueCount
      End Get
    End Property
    Public Overrides ReadOnly Property SendQueueSize() As Long
      Get
        Return mlSendQueueSize
      End Get
    End Property


    ''' <summary>
    ''' None makes the send queue deliver one message per callback. Any other setting lets it
    ''' deliver everything pending at once, so OnSendQueueImp can compress or wrap the batch. The
    ''' setter needs moSendQueue, so it cannot be used after Dispose.
    ''' </summary>
    Public Overrides Property Batching() As BatchSetting
      Get
        Return menBatching
      End Get
      Set(ByVal value As BatchSetting)
        menBatching = value

        Select Case menBatching
          Case BatchSetting.None
            moSendQueue.OneMessagesPerCallback = True
          Case Else
            moSendQueue.OneMessagesPerCallback = False
        End Select
      End Set
    End Property
#End Region
#End Region

#Region " Statistical Logging "
    Private Sub LogSend(ByVal poMessage As Message)
      If moLog IsNot Nothing Then
        moLog.LogMessage(poMessage, LogMessageType.Send, poMessage.Bytes)
      End If
    End Sub
    Private Sub LogSend(ByVal poMsgs As System.Collections.ICollection)
      If moLog IsNot Nothing Then
        For Each loMsg As Message In poMsgs
          moLog.LogMessage(loMsg, LogMessageType.Send, loMsg.Bytes)
        Next
      End If
    End Sub
    Private Sub LogReceive(ByVal poMessage As Message, ByVal pbData() As Byte)
      If moLog IsNot Nothing Then
        moLog.LogMessage(poMessage, LogMessageType.Receive, pbData)
      End If
    End Sub
    ''' <summary>
    ''' Adds to both the interval counters and the lifetime totals, then reports the timing through
    ''' the performance event.
    ''' </summary>
    Public Overrides Sub LogMsgSent(ByVal piCount As Integer, ByVal piLength As Integer, ByVal pdecMilliseconds As Decimal)
      mlMsgSent += piCount
      mlMsgSentTotal += piCount
      mlDataSent += piLength
      mlDataSentTotal += piLength

      RaiseEventMsgSentPerformance(piCount, piLength, pdecMilliseconds)
    End Sub
    Public Overrides Sub LogMsgReceive(ByVal piCount As Integer, ByVal piLength As Integer, ByVal pdecMilliseconds As Decimal)
      mlMsgReceived += piCount
      mlMsgReceivedTotal += piCount
      mlDataReceived += piLength
      mlDataReceivedTotal += piLength

      RaiseEventMsgReceivePerformance(piCount, piLength, pdecMilliseconds)
    End Sub
#End Region

#Region " Host Address "
    ''' <summary>
    ''' A literal IP string is returned as parsed without a DNS lookup. Otherwise the DNS results
    ''' are filtered by address family, and exceptions from Dns.GetHostAddresses reach the caller.
    ''' If no address matches, Nothing is returned.
    ''' </summary>
    Protected Function GetHostIPAddress(ByVal psIPAddress As String, ByVal penAddressFamily As System.Net.Sockets.AddressFamily, ByVal poLastAddr As System.Net.IPAddress) As System.Net.IPAddress
      Dim loAddr As System.Net.IPAddress = Nothing

      If Not System.Net.IPAddress.TryParse(psIPAddress, loAddr) Then
        Dim loHostAddrs() As System.Net.IPAddress = System.Net.Dns.GetHostAddresses(psIPAddress)
        Dim loAddrs As New RandomArrayList(Of System.Net.IPAddress)

        For Each lo As System.Net.IPAddress In loHostAddrs
          If lo.AddressFamily = penAddressFamily Then
            loAddrs.Add(lo)
            Trace.WriteLine("Connection::GetHostIPAddress " & GetDescription() & " DNS of " & psIPAddress & " has available ip of " & lo.ToString, "T4Connection")
          End If
        Next

        If loAddrs.Count > 0 Then
          loAddr = loAddrs(0)
          ' If there is more than one candidate and the first one equals the address used last
          ' time, the second is chosen, so a reconnect tries a different host.
          If loAddrs.Count > 1 AndAlso poLastAddr IsNot Nothing AndAlso loAddr.Equals(poLastAddr) Then
            Trace.WriteLine("Connection::GetHostIPAddress " & GetDescription() & " DNS of " & psIPAddress & " ip " & loAddr.ToString & " same as previous, changing to second ip", "T4Connection")
            loAddr = loAddrs(1)
          End If
          Trace.WriteLine("Connection::GetHostIPAddress " & GetDescription() & " DNS of " & psIPAddress & " returning ip " & loAddr.ToString, "T4Connection")
        Else
          Trace.WriteLine("Connection::GetHostIPAddress " & GetDescription() & " DNS of " & psIPAddress & " has NO available ip!", "Error")
        End If

      ElseIf goSwitchTrace.TraceVerbose Then
        Trace.WriteLine("Connection::GetHostIPAddress " & GetDescription() & " DNS of " & psIPAddress & " returning ip " & loAddr.ToString, "T4Connection")
      End If

      Return loAddr
    End Function
#End Region

#Region " BaseConnection helper classes "
    ''' <summary>
    ''' A send queue that runs its callback directly on the thread that calls EnqueueRange or
    ''' CallbackComplete. mbAsyncThread is True from the start of a callback until CallbackComplete
    ''' finds nothing left or is told to stop. While it is True, new messages only accumulate in
    ''' moList.
    ''' </summary>
    Public Class EventQueueSelfThreadMessage
      Inherits EventQueue

      Private moList As New System.Collections.ArrayList()
      Private mbAsyncThread As Boolean
      Private mlSize As Long = 0

      Private miMaxCount As Integer
      Private mlMaxSize As Long

      ''' <summary>
      ''' When True, each callback receives exactly one message. When False, a callback receives
      ''' everything that was pending.
      ''' </summary>
      Public OneMessagesPerCallback As Boolean = True

      Public Sub New(ByVal poCallbacks As OnMessages, ByVal piMaxCount As Integer, ByVal plMaxSize As Long)
        MyBase.New("BaseConnection::SelfThread", poCallbacks)

        miMaxCount = piMaxCount
        mlMaxSize = plMaxSize
      End Sub

      ''' <summary>
      ''' After the base shutdown, waits up to 5 seconds, checking every 5 ms, for a running
      ''' callback to drain the pending messages.
      ''' </summary>
      Public Overrides Sub JoinAndDispose()
        MyBase.JoinAndDispose()

        Dim ldtTimeout As Date = HighResolutionDateTime.Now.AddSeconds(5)

        While moList.Count > 0 AndAlso mbAsyncThread AndAlso HighResolutionDateTime.Now < ldtTimeout
          System.Threading.Thread.Sleep(5)
        End While
      End Sub
      Public Overrides Sub Dispose()

        MyBase.Dispose()
      End Sub
      Public Overrides Sub Enqueue(ByVal poMsg As Object)
        Me.EnqueueRange(New Object() {poMsg})
      End Sub
      ''' <summary>
      ''' ExecuteCallback is called inside the lock, so the send itself happens while SyncCtl is
      ''' held.
      ''' </summary>
      Public Overrides Sub EnqueueRange(ByVal poMsgs As System.Collections.ICollection)
        SyncCtl.EnterLock("Connection::EnqueueRange")
        Try
          If mbAsyncThread Then
            Me.QueueMessages(poMsgs)

          Else
            ' Example: three messages arrive while idle with one-per-callback set. One message is
            ' sent at once and two are queued for later calls to CallbackComplete. They are queued
            ' before the send, so a limit violation throws before anything is sent.
            If poMsgs.Count > 1 AndAlso Me.OneMessagesPerCallback Then
              Dim loCall As New System.Collections.ArrayList()
              Dim loQueue As New System.Collections.ArrayList()

              For Each lo As Message In poMsgs
                If loCall.Count < 1 Then
                  loCall.Add(lo)
                Else
                  loQueue.Add(lo)
                End If
              Next

              Me.QueueMessages(loQueue)

              If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::EnqueueRange Executing some [{0}] messages", loCall.Count), "T4Connection")
              mbAsyncThread = True
              Me.ExecuteCallback(loCall)


            Else
              If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::EnqueueRange Executing all [{0}] messages", poMsgs.Count), "T4Connection")
              mbAsyncThread = True
              Me.ExecuteCallback(poMsgs)
            End If


          End If
        Finally
          SyncCtl.ExitLock("Connection::EnqueueRange")
        End Try
      End Sub
      Private Sub QueueMessages(ByVal poMsgs As System.Collections.ICollection)
        ' Both limits are checked before anything is added, so a rejected batch leaves the queue
        ' unchanged. Example: with a maximum of 1000 and 999 already queued, adding 2 throws.
        If Me.Count + poMsgs.Count > miMaxCount Then
          Throw New Exception(String.Format("Adding [{0}] messages to [{1}] already queued would exceed max queue count of [{2}]", poMsgs.Count, Me.Count, miMaxCount))
        End If

        Dim llAddSize As Long = 0
        For Each lo As Message In poMsgs
          llAddSize += lo.Length
        Next

        If Me.Size + llAddSize > mlMaxSize Then
          Throw New Exception(String.Format("Adding [{0:#,###,##0} bytes] messages to [{1:#,###,##0} bytes] already queued would exceed max queue size of [{2:#,###,##0} bytes]", llAddSize, Me.Size, mlMaxSize))
        End If
        mlSize += llAddSize


        If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::QueueMessages Adding [{0}, {1:#,###,##0} bytes] messages to [{2}, {3:#,###,##0} bytes] already queued", poMsgs.Count, llAddSize, Me.Count, Me.Size), "T4Connection")
        moList.AddRange(poMsgs)
      End Sub
      Public Overrides ReadOnly Property Count() As Integer
        Get
          Return moList.Count
        End Get
      End Property
      Public ReadOnly Property Size() As Long
        Get
          Return mlSize
        End Get
      End Property

      ''' <summary>
      ''' Callback exceptions are logged and swallowed. If the callback fails before reporting
      ''' completion, mbAsyncThread stays True.
      ''' </summary>
      Private Sub ExecuteCallback(ByVal poMsgs As System.Collections.ICollection)
        Dim loMethod As OnMessages = Me.moCallbacks

        Try
          loMethod.Invoke(poMsgs)

        Catch ex As Exception
          Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::ExecuteCallback Error: {0}", ex.ToString), "Error")

        End Try
      End Sub

      ''' <summary>
      ''' Called when a delivery finishes. With pbContinue False the pending messages stay queued
      ''' but the queue goes idle; the next EnqueueRange then starts a new callback with its own
      ''' messages.
      ''' </summary>
      Public Sub CallbackComplete(ByVal pbContinue As Boolean)
        SyncCtl.EnterLock("Connection::EventQueueSelfThreadMessage::CallbackComplete")
        Try
          If pbContinue Then
            ' In one-per-callback mode the head message is removed and its length is subtracted
            ' from the tracked size. Otherwise the whole list is swapped for a new one and the
            ' size is reset to zero.
            If moList.Count > 1 AndAlso Me.OneMessagesPerCallback Then
              Dim loList() As Object = New Object() {moList.Item(0)}
              moList.RemoveAt(0)

              Dim llRemoveSize As Long = CType(loList(0), Message).Length

              mlSize -= llRemoveSize

              If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::CallbackComplete Executing some [{0}, {1:#,###,##0} bytes] messages", loList.Length, llRemoveSize), "T4Connection")
              mbAsyncThread = True
              Me.ExecuteCallback(loList)

            ElseIf moList.Count > 0 Then
              If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::CallbackComplete Executing all [{0}, {1:#,###,##0} bytes] messages", Me.Count, Me.Size), "T4Connection")
              Dim loList As System.Collections.ArrayList = moList
              moList = New System.Collections.ArrayList
              mlSize = 0

              mbAsyncThread = True
              Me.ExecuteCallback(loList)

            Else
              If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::EventQueueSelfThreadMessage::CallbackComplete Nothing to process", "T4Connection")
              mbAsyncThread = False
            End If

          Else
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::EventQueueSelfThreadMessage::CallbackComplete Not processing further messages", "T4Connection")
            mbAsyncThread = False
          End If

        Finally
          SyncCtl.ExitLock("Connection::EventQueueSelfThreadMessage::CallbackComplete")
        End Try
      End Sub
    End Class
#End Region

  End Class
End Namespace
