' Runs an Excel real-time data server that turns messages from an RTDConnection into cell updates.
' Incoming messages go through a receive queue into OnReceiveQueue. There, connection and
' notification messages become updates for general topics, and market and account messages are
' handed to the MarketData and AccountData objects, which report their own updates through
' TopicUpdate events. Every update is placed in a concurrent queue, and UpdateNotify tells Excel
' to call RefreshData, which merges the queued updates into the two-row array Excel expects. Topic
' requests are offered first to MarketData, then to AccountData, and then to the general topic
' factory.
Imports System.Runtime.InteropServices
Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Configuration
Imports T4.Message
Imports T4.Messages
Imports T4.Connection
Imports Microsoft.Office.Interop


#Region "RTDServer"
''' <summary>
''' The ProgId is the server name an Excel RTD formula refers to, and the Guid is the class identity
''' under which COM registers it.
''' </summary>
<ComVisible(True)>
<Guid("20027f12-3ee7-470e-8042-d805a6290f62")>
<ProgId("T4")>
Public Class RTD
    Implements Excel.IRtdServer

    ''' <summary>
    ''' Raised from TryProcessConnection whenever a connection message arrives with Verified set,
    ''' including cached messages replayed for a new topic.
    ''' </summary>
    Public Event ConnectionVerified()
    ''' <summary>
    ''' Raised last in the disconnect handler, after both cached connection messages have been reset
    ''' and queued.
    ''' </summary>
    Public Event Disconnected(ByVal reason As String)
#Region "Variable Declarations"
    ''' <summary>
    ''' Handed out through the Settings property.
    ''' </summary>
    Private moSettings As New Settings
    ''' <summary>
    ''' Created on the first ServerStart and reused by later starts; its Message, Connected,
    ''' Disconnected and ConnectionFailed events drive the handlers below.
    ''' </summary>
    Private WithEvents moConnection As RTDConnection
    ''' <summary>
    ''' Counts batches cut short by a message older than 30 seconds; it decides between retrying the
    ''' connection and telling the user about the backlog.
    ''' </summary>
    Private mlRTDMessageBacklogFailedCount As Long = 0
    ''' <summary>
    ''' Excel's callback, stored in ServerStart and cleared in ServerTerminate; every path that
    ''' queues data to Excel calls UpdateNotify on it.
    ''' </summary>
    Private moRTDUpdate As Excel.IRTDUpdateEvent
    ''' <summary>
    ''' Holds only the general topics, keyed by UniqueID; market and account topics live inside
    ''' MarketData and AccountData. This dictionary is also the lock object guarding moTopicsByID,
    ''' so both maps change together.
    ''' </summary>
    Private moTopicsByKey As New Dictionary(Of String, Topic)
    ''' <summary>
    ''' Same topics as moTopicsByKey but keyed by Excel's topic ID, so DisconnectData can find the
    ''' UniqueID to remove.
    ''' </summary>
    Private moTopicsByID As New Dictionary(Of Integer, Topic)
    Private moReceiveQueue As EventQueue
    Private moSendQueue As EventQueue
    ''' <summary>
    ''' Each entry is one batch of updates keyed by TopicID; RefreshData drains all batches at once,
    ''' so several notifications between refreshes cost nothing extra.
    ''' </summary>
    Private mqRTDDataToExcel As New ConcurrentQueue(Of Dictionary(Of Integer, UpdateData))
    Private WithEvents moMarketData As MarketData
    Private WithEvents moAccountData As AccountData
    ' The Notifications, ToT4, and T4ToServer topics need special handling since
    'they're also used as a Tag source in Excel, so separate topic requests are always triggered
    'by Excel, and so we need to cache and provide the last message in order to
    'immediatly respond with a current, (rather than the less informative, stating connected but unknown state)
    'state.
    Private mmsgLastToT4 As Messages.MsgRTDConnection
    ''' <summary>
    ''' Starts as a default message from the constructor and is replaced whenever a T4ToServer
    ''' connection message is processed or the connection drops or fails.
    ''' </summary>
    Private mmsgLastT4ToServer As Messages.MsgRTDConnection

#End Region

#Region "ConstructorDestructor"


    ''' <summary>
    ''' Installs the trace listener before anything else so later construction can be traced. It
    ''' seeds both cached connection messages so that a topic requested before any connection event
    ''' still gets an answer.
    ''' </summary>
    Public Sub New()
        AddTraceListener()
        mmsgLastToT4 = New Messages.MsgRTDConnection("ToT4")
        mmsgLastT4ToServer = New Messages.MsgRTDConnection("T4ToServer")
        moMarketData = New MarketData(Me)
        moAccountData = New AccountData(Me)
    End Sub

    '******************************************************************
    ' Add Trace Listener in Code rather than in App.Config to work 
    ' around Excel 2010 not reading the correct App.Config file 
    ' as it's running our RTD inside the XLRTD.exe process.
    '
    ' http://social.msdn.microsoft.com/Forums/en-US/excel/thread/da5e5875-c65b-4967-8e99-f8ed1fcdd606/
    '******************************************************************
    Private Sub AddTraceListener()
        ' CodeBase is a URI, so it is converted to a local path before opening the config that
        ' sits next to this assembly rather than the host process's config.
        Dim lsAssemblyPath As String = System.Configuration.ConfigurationManager.OpenExeConfiguration(New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath).FilePath
        Dim loXmlDoc As New System.Xml.XmlDocument()
        loXmlDoc.Load(lsAssemblyPath)
        ' Picks every listener entry under system.diagnostics/trace/listeners, wherever that
        ' section sits in the document.
        Dim loMethodNodes As System.Xml.XmlNodeList = loXmlDoc.SelectNodes("descendant-or-self::system.diagnostics/trace/listeners/add")
        For Each loNode As System.Xml.XmlNode In loMethodNodes
            Dim lsName As String = ""
            Dim lsType As String = ""
            Dim lsInitializeData As String = ""
            For Each loAttribute As System.Xml.XmlAttribute In loNode.Attributes
                Select Case loAttribute.Name
                    Case "name"
                        lsName = loAttribute.Value
                    Case "type"
                        lsType = loAttribute.Value
                    Case "initializeData"
                        lsInitializeData = loAttribute.Value
                End Select
            Next
            ' Only the one listener with this exact name and type is added; any other entry is
            ' ignored. For example, an initializeData of {APPDATALOCAL}\T4\rtd.log becomes a path
            ' under the current user's local application data folder.
            If lsName = "T4RTDTrace" AndAlso lsType = "T4.TraceListener.T4TraceListener, T4TraceListener.47" Then
                Dim lsLocalApplicationData As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
                lsInitializeData = Replace(lsInitializeData, "{APPDATALOCAL}", lsLocalApplicationData)
                Trace.Listeners.Add(New T4.TraceListener.T4TraceListener(lsInitializeData))
            End If
        Next
    End Sub

#End Region

#Region "MarketData"
    Friend ReadOnly Property MarketData() As MarketData
        Get
            Return moMarketData
        End Get
    End Property

    Friend ReadOnly Property AccountData() As AccountData
        Get
            Return moAccountData
        End Get
    End Property


    ''' <summary>
    ''' Before ServerStart has built the receive queue, a message is processed at once on the
    ''' raising thread as a one-item batch; afterwards it is queued so OnReceiveQueue sees messages
    ''' in batches.
    ''' </summary>
    Private Sub moConnection_Message(ByVal msg As Message) Handles moConnection.Message
        If moReceiveQueue Is Nothing Then
            OnReceiveQueue(New Message() {msg})
        Else
            moReceiveQueue.Enqueue(msg)
        End If
    End Sub

    ''' <summary>
    ''' Handles one batch. It measures each message's TagAge, in milliseconds, to spot a backlog,
    ''' routes each message by type, and pushes the general-topic updates to Excel as a single
    ''' dictionary.
    ''' </summary>
    Private Sub OnReceiveQueue(ByVal poMsgs As ICollection)
        Dim oTimer As New PerformanceTimer(True)
        Dim lnMessageIndex As Integer = 0
        If poMsgs.Count > 0 Then
            ' Keyed by TopicID, so when one batch carries two updates for the same topic only the
            ' later one survives.
            Dim loRTDDataDictionary As New Dictionary(Of Integer, UpdateData)
            ' A failure on one message is traced inside the loop and does not stop the rest of the
            ' batch.
            For Each oMsg As Message In poMsgs
                Try
                    lnMessageIndex += 1
                    Dim ldblDurationMS As Double = Convert.ToDouble(oMsg.TagAge)
                    ' A message older than 30 seconds ends the batch. For the first five such
                    ' batches the counter reaches 1 to 5 and the connection is told to fail and
                    ' retry; from the sixth on, a notification about the backlog is sent to the
                    ' Notifications topic instead.
                    If ldblDurationMS > 30000 Then
                        Tracing.ErrorTrace(String.Format("RTDServer::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}, disconnecting.", oMsg.MessageType, ldblDurationMS, lnMessageIndex))
                        mlRTDMessageBacklogFailedCount += 1
                        If mlRTDMessageBacklogFailedCount > 5 Then
                            Dim loNotify As New MsgRTDNotification("", "", False, "RTDServer::OnReceiveQueue Message backlog.")
                            Dim loData As UpdateData = Nothing
                            If TryProcessNotification(loNotify, loData) Then
                                loRTDDataDictionary(loData.TopicID) = loData
                            End If
                        Else
                            'Hopefully this won't be called, but well have it here as a possible way 
                            'out of a large message backlog.
                            If moConnection IsNot Nothing Then
                                moConnection.FailAndRetry()
                            End If
                        End If
                        ' Leaves the rest of the batch unprocessed; updates already collected in
                        ' loRTDDataDictionary are still delivered below.
                        Exit For
                    ElseIf ldblDurationMS > 1000 Then
                        Tracing.WarningTrace(String.Format("RTDServer::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}", oMsg.MessageType, ldblDurationMS, lnMessageIndex))
                    ElseIf ldblDurationMS > 10 Then
                        Tracing.InfoTrace(String.Format("RTDServer::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}", oMsg.MessageType, ldblDurationMS, lnMessageIndex), "T4RTDServer")
                    ElseIf ldblDurationMS > 1 Then
                        Tracing.InfoTrace(String.Format("RTDServer::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}", oMsg.MessageType, ldblDurationMS, lnMessageIndex), "T4RTDServer")
                    End If

                    ' Only notifications and connection messages produce updates here; market and
                    ' account messages send their updates back through the TopicUpdate handlers.
                    Select Case oMsg.MessageType
                        Case Messages.MessageType.RTDNotification
                            Dim loData As UpdateData = Nothing
                            If TryProcessNotification(oMsg, loData) Then
                                loRTDDataDictionary(loData.TopicID) = loData
                            End If

                        Case Messages.MessageType.RTDConnection
                            Dim loData As UpdateData = Nothing
                            If TryProcessConnection(oMsg, loData) Then
                                loRTDDataDictionary(loData.TopicID) = loData
                            End If

                        Case Messages.MessageType.RTDMarketData, _
                                Messages.MessageType.RTDMarketOrders, _
                                Messages.MessageType.MarketPriceLevelUpdate, _
                                Messages.MessageType.SecurityDefinition
                            MarketData.Message(oMsg)

                        Case Messages.MessageType.SecurityMMOrders, _
                                Messages.MessageType.RTDMMMarketOrders
                            MarketData.Message(oMsg)

                        Case Messages.MessageType.RTDAccount, _
                         MessageType.AccountData, _
                         MessageType.AccountAllocation, _
                         MessageType.SecurityLimits
                            AccountData.Message(oMsg)

                        Case MessageType.AccountOrders
                            AccountData.Message(oMsg)

                    End Select
                Catch ex As Exception
                    Tracing.ErrorTrace(String.Format("RTDServerOnReceiveQueue Error: {0}", ex.ToString))
                End Try

            Next oMsg

            ' Excel is notified only when the batch produced at least one update, so an all-market
            ' batch adds nothing to this queue.
            If loRTDDataDictionary.Count > 0 Then
                mqRTDDataToExcel.Enqueue(loRTDDataDictionary)
                moRTDUpdate.UpdateNotify()
            End If

        End If
        ' StopMilliseconds stops the timer, and ElapsedMilliseconds then reads that same stopped
        ' value in the later branches.
        If oTimer.StopMilliseconds > 1000 Then
            Tracing.WarningTrace(String.Format("RTDServerOnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", oTimer.ElapsedMilliseconds, lnMessageIndex))
        ElseIf oTimer.ElapsedMilliseconds > 1 Then
            Tracing.InfoTrace(String.Format("RTDServerOnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", oTimer.ElapsedMilliseconds, lnMessageIndex), "Timing")
        Else
            Tracing.InfoTrace(String.Format("RTDServerOnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", oTimer.ElapsedMilliseconds, lnMessageIndex), "Timing")
        End If

    End Sub

    ''' <summary>
    ''' Market updates bypass the batch dictionary and are queued straight away; RefreshData merges
    ''' them with everything else by TopicID.
    ''' </summary>
    Private Sub moMarketData_TopicUpdate(sender As Object, e As TopicUpdateEventArgs) Handles moMarketData.TopicUpdate
        mqRTDDataToExcel.Enqueue(e.UpdateData)
        moRTDUpdate.UpdateNotify()
    End Sub

    Private Sub moAccountData_TopicUpdate(sender As Object, e As TopicUpdateEventArgs) Handles moAccountData.TopicUpdate
        mqRTDDataToExcel.Enqueue(e.UpdateData)
        moRTDUpdate.UpdateNotify()
    End Sub
#End Region 'MarketData

#Region "Public Properties"

    Friend ReadOnly Property Settings() As Settings
        Get
            Return moSettings
        End Get
    End Property

    ''' <summary>
    ''' Returns the local clock of this process, not a time received from the server.
    ''' </summary>
    Friend Function RemoteTime() As Date
        Return Now
    End Function

#End Region


#Region "Message Handlers"



#Region "Notification"

    ''' <summary>
    ''' Succeeds only when the message is an MsgRTDNotification and a general topic keyed
    ''' "Notifications" exists; the topic's cell then receives the notification text.
    ''' </summary>
    Private Function TryProcessNotification(ByVal poMessage As Message, ByRef data As UpdateData) As Boolean
        Dim lbSuccess As Boolean = False
        Dim loNotification As MsgRTDNotification = TryCast(poMessage, MsgRTDNotification)
        Dim loTopic As Topic = Nothing
        If loNotification IsNot Nothing Then
            SyncLock moTopicsByKey
                If moTopicsByKey.TryGetValue("Notifications", loTopic) Then
                    data = New UpdateData(loTopic.TopicID, loNotification.Text)
                    lbSuccess = True
                End If
            End SyncLock
        End If
        Tracing.InfoTrace(String.Format("Host::TryProcessNotification Important: {0} Notification: {1}", loNotification.Important, loNotification.Text), "T4RTDServer")
        Return lbSuccess

    End Function

#End Region

#Region "Connection"

    ''' <summary>
    ''' Builds an update for the general topic whose key equals the connection message's Name.
    ''' Verification and caching of the last ToT4 or T4ToServer message happen even when no such
    ''' topic exists, so a later topic request can be answered from the cache.
    ''' </summary>
    Private Function TryProcessConnection(ByVal poMessage As Message, ByRef data As UpdateData) As Boolean
        Dim lbSuccess As Boolean = False
        Dim loTopic As Topic = Nothing
        Dim loConnect As Messages.MsgRTDConnection = TryCast(poMessage, MsgRTDConnection)
        Dim lsText As String = ""
        If loConnect IsNot Nothing Then
            SyncLock moTopicsByKey
                If moTopicsByKey.TryGetValue(loConnect.Name, loTopic) Then
                    lsText = loConnect.ConnectionDetail
                    data = New UpdateData(loTopic.TopicID, lsText)
                    lbSuccess = True
                End If
            End SyncLock
            If loConnect.Verified Then
                RaiseEvent ConnectionVerified()
            End If

            ' These cached messages are what TryAddTopic replays when Excel asks for the ToT4 or
            ' T4ToServer topic.
            If loConnect.Name = "T4ToServer" Then
                mmsgLastT4ToServer = loConnect
            ElseIf loConnect.Name = "ToT4" Then
                mmsgLastToT4 = loConnect
            End If

        End If
        Tracing.InfoTrace(String.Format("Host::TryProcessConnection Text={0}", lsText), "T4RTDServer")
        Return lbSuccess

    End Function


#End Region


#End Region

#Region "IRtdServer"

    ''' <summary>
    ''' Reuses an existing connection but calls Start on every server start. The receive queue is
    ''' created after Start, so messages raised before it exists take the direct path in
    ''' moConnection_Message. Returning 1 reports success to Excel.
    ''' </summary>
    Public Function ServerStart(ByVal CallbackObject As Microsoft.Office.Interop.Excel.IRTDUpdateEvent) As Integer Implements Microsoft.Office.Interop.Excel.IRtdServer.ServerStart
        Tracing.InfoTrace("RTDServer::ServerStart")

        moRTDUpdate = CallbackObject
        If moConnection Is Nothing Then
            moConnection = New RTDConnection()
        End If
        moConnection.Start()

        If moReceiveQueue Is Nothing Then
            Tracing.InfoTrace("RTDServer::ServerStart Creating Queue")
            moReceiveQueue = New EventQueueLockFreeThread("T4RTDServerReceive", AddressOf OnReceiveQueue)
        End If

        Return 1 ' success
    End Function

    ''' <summary>
    ''' Returns the UpdateData from TryAddTopic when one was produced and Nothing otherwise. A topic
    ''' no handler accepts gets an error string, and an exception becomes an error string holding
    ''' the exception text.
    ''' </summary>
    Public Function ConnectData(ByVal topicid As Integer, ByRef strings As System.Array, ByRef getnewvalues As Boolean) As Object Implements Microsoft.Office.Interop.Excel.IRtdServer.ConnectData
        ConnectData = Nothing
        getnewvalues = True
        Try
            Dim loTopic As Topic = Nothing
            Dim loData As UpdateData = Nothing
            If TryAddTopic(topicid, strings, loTopic, loData) Then
                If loData IsNot Nothing Then
                    getnewvalues = True
                    Return loData
                End If
            Else
                Return "Error: Invalid Topic"
            End If

        Catch err As Exception
            Return "T4 RTD Error: " & err.ToString
        End Try
    End Function

    ''' <summary>
    ''' Offers the topic to MarketData, then AccountData, then the general factory, and stops at the
    ''' first that accepts it. Only general topics are stored in this class's dictionaries, and they
    ''' get an immediate value: the cached connection detail for ToT4 or T4ToServer, otherwise "--".
    ''' </summary>
    Private Function TryAddTopic(ByVal topicid As Integer, _
                                 ByVal strings As System.Array, _
                                 ByRef topic As Topic, _
                                 ByRef update As UpdateData) As Boolean
        Dim lbSuccess As Boolean = False

        If strings IsNot Nothing AndAlso strings.Length > 0 Then
            Dim loTopic As Topic = Nothing
            Dim loData As UpdateData = Nothing
            Dim lbTryAddTopicResult As Boolean

            ' Comparing with a variable fixed to True makes each branch equal to testing the
            ' TryAddTopic result directly.
            lbTryAddTopicResult = True
            If lbTryAddTopicResult = MarketData.TryAddTopic(topicid, strings, loTopic, loData) Then
                topic = loTopic
                update = loData
                Return True
            ElseIf lbTryAddTopicResult = AccountData.TryAddTopic(topicid, strings, loTopic, loData) Then
                topic = loTopic
                update = loData
                Return True
            ElseIf TopicGeneral.TryCreateTopic(topicid, strings, loTopic) Then
                If loTopic IsNot Nothing Then
                    SyncLock moTopicsByKey
                        moTopicsByKey(loTopic.UniqueID) = loTopic
                        moTopicsByID(loTopic.TopicID) = loTopic
                    End SyncLock
                End If
                topic = loTopic
                lbSuccess = True
                ' The cached message goes back through TryProcessConnection, so a verified cache
                ' also raises ConnectionVerified again.
                Select Case loTopic.Field
                    Case "ToT4"
                        If TryProcessConnection(mmsgLastToT4, loData) Then
                            update = loData
                        End If
                    Case "T4ToServer"
                        If TryProcessConnection(mmsgLastT4ToServer, loData) Then
                            update = loData
                        End If
                    Case Else
                        update = New UpdateData(loTopic.TopicID, "--")
                End Select
            End If
        End If

        Return lbSuccess
    End Function

    ''' <summary>
    ''' Removal follows the same order as creation. A general topic is found by ID, and its UniqueID
    ''' is then used to drop it from the key map, both under the one lock.
    ''' </summary>
    Friend Function TryRemoveTopic(ByVal topicid As Integer) As Boolean
        Dim lbSuccess As Boolean = False
        Dim lbTryRemoveTopicResult As Boolean

        lbTryRemoveTopicResult = True

        If lbTryRemoveTopicResult = MarketData.TryRemoveTopic(topicid) Then
            Return True
        ElseIf lbTryRemoveTopicResult = AccountData.TryRemoveTopic(topicid) Then
            Return True
        Else
            Dim loTopic As Topic = Nothing
            SyncLock moTopicsByKey
                If moTopicsByID.TryGetValue(topicid, loTopic) Then
                    moTopicsByKey.Remove(loTopic.UniqueID)
                    moTopicsByID.Remove(topicid)
                    lbSuccess = True
                End If
            End SyncLock
        End If
        Return lbSuccess
    End Function

    ''' <summary>
    ''' Looks a general topic up under the same lock as the writers, for the connection event threads.
    ''' </summary>
    Private Function HasTopic(ByVal key As String) As Boolean
        SyncLock moTopicsByKey
            Return moTopicsByKey.ContainsKey(key)
        End SyncLock
    End Function

    ''' <summary>
    ''' Depends on ServerStart having created the connection.
    ''' </summary>
    Public Function SendMessage(ByVal message As Message) As Boolean
        Return moConnection.SendMessage(message)
    End Function

    ''' <summary>
    ''' Drains every queued batch, letting later values for a TopicID overwrite earlier ones. For
    ''' example, batches {5:A} then {5:B, 7:C} give {5:B, 7:C}, sent as one array with TopicCount 2.
    ''' If nothing was queued, Nothing is returned and TopicCount is left unchanged.
    ''' </summary>
    Public Function RefreshData(ByRef TopicCount As Integer) As System.Array Implements Microsoft.Office.Interop.Excel.IRtdServer.RefreshData
        Dim lnCount As Integer = 0
        Dim loCumulativeRTDData As New Dictionary(Of Integer, UpdateData)
        'Accumulate the changes in a dictionary first. This will
        'ensure that all the updates are stored in the message to 
        'Excel with only the most current data for each Excel RTD 
        'TopicID.
        Dim loCurrentRTDDataDictionary As Dictionary(Of Integer, UpdateData) = Nothing
        Do While mqRTDDataToExcel.TryDequeue(loCurrentRTDDataDictionary)
            For Each loData As UpdateData In loCurrentRTDDataDictionary.Values
                loCumulativeRTDData(loData.TopicID) = loData
            Next loData
        Loop
        'When we finally have pulled all the data out of the concurrent queue 
        'send it all to Excel in one message.
        Dim lsaUpdateData As System.Array = Nothing
        If TryGetUpdateArray(loCumulativeRTDData, lsaUpdateData) Then
            lnCount = loCumulativeRTDData.Count
            TopicCount = lnCount
        End If
        Tracing.InfoTrace("RTDServer::RefreshData TopicCount=" & lnCount, "T4RTDServer")
        Return lsaUpdateData
    End Function

    ''' <summary>
    ''' Excel calls this when no cell uses the topic any more; the result of the removal is not
    ''' reported back.
    ''' </summary>
    Public Sub DisconnectData(ByVal TopicID As Integer) Implements Microsoft.Office.Interop.Excel.IRtdServer.DisconnectData
        TryRemoveTopic(TopicID)
    End Sub

    ''' <summary>
    ''' Returning 1 tells Excel the server is still alive.
    ''' </summary>
    Public Function Heartbeat() As Integer Implements Microsoft.Office.Interop.Excel.IRtdServer.Heartbeat
        Return 1
    End Function

    ''' <summary>
    ''' Stops and disposes the connection and waits for the receive queue to finish before the
    ''' callback is cleared.
    ''' </summary>
    Public Sub ServerTerminate() Implements Microsoft.Office.Interop.Excel.IRtdServer.ServerTerminate
        moConnection.Stop()
        moConnection.Dispose()
        If moReceiveQueue IsNot Nothing Then
            moReceiveQueue.JoinAndDispose()
        End If
        moRTDUpdate = Nothing
    End Sub


    ''' <summary>
    ''' Lays the updates out as a 2 by N array, with topic IDs in row 0 and values in row 1, one
    ''' column per topic. Three updates give Object(1, 2), filled columns 0 to 2 in dictionary
    ''' order.
    ''' </summary>
    Private Function TryGetUpdateArray(ByVal rtddatalist As Dictionary(Of Integer, UpdateData), ByRef updates As System.Array) As Boolean
        Dim lbSuccess As Boolean = False
        If rtddatalist IsNot Nothing AndAlso rtddatalist.Count > 0 Then
            Dim loUpdates(,) As Object = New Object(1, rtddatalist.Count - 1) {}
            Dim lnIndex As Integer
            For Each loData As UpdateData In rtddatalist.Values
                loUpdates(0, lnIndex) = loData.TopicID
                loUpdates(1, lnIndex) = loData.Value
                lnIndex += 1
            Next loData
            updates = loUpdates
            lbSuccess = True
        End If
        Return lbSuccess
    End Function

    ''' <summary>
    ''' Single-update form of the same layout: a 2 by 1 array holding one topic ID and its value.
    ''' </summary>
    Private Function TryGetUpdateArray(ByVal rtddata As UpdateData, ByRef update As Object) As Boolean
        Dim lbSuccess As Boolean = False
        If rtddata IsNot Nothing Then
            Dim loUpdates(,) As Object = New Object(1, 0) {}
            loUpdates(0, 0) = rtddata.TopicID
            loUpdates(1, 0) = rtddata.Value
            update = loUpdates
            lbSuccess = True
        End If
        Return lbSuccess
    End Function


#End Region

#Region "Connection Events"
    ''' <summary>
    ''' Replaces both cached connection messages with unverified ones that describe the drop. Each
    ''' one is queued only if its topic exists and the queue has been built; when queued it is
    ''' processed like a server message and reaches Excel.
    ''' </summary>
    Private Sub moConnection_Disconnected(ByVal psReason As String) Handles moConnection.Disconnected
        Tracing.ErrorTrace("RTDServer::moConnection_Disconnected: " & psReason)
        mmsgLastToT4 = New Messages.MsgRTDConnection("ToT4", _
                                                        False, _
                                                        "RTD Disconnected from T4 " & moConnection.LastServerType.ToString & " - " & psReason, _
                                                        "")
        If HasTopic("ToT4") AndAlso moReceiveQueue IsNot Nothing Then
            Tracing.InfoTrace("RTDServer::moConnection_ConnectionFailed: Enqueue ConnectionFailed")
            moReceiveQueue.Enqueue(mmsgLastToT4)
        End If
        'Reset T4ToServer connection details.
        mmsgLastT4ToServer = New Messages.MsgRTDConnection("T4ToServer", _
                                                        False, _
                                                        "T4 Connection to Server Unknown", _
                                                        "")
        If HasTopic("T4ToServer") AndAlso moReceiveQueue IsNot Nothing Then
            Tracing.InfoTrace("RTDServer::moConnection_ConnectionFailed: Enqueue ConnectionFailed")
            moReceiveQueue.Enqueue(mmsgLastT4ToServer)
        End If

        RaiseEvent Disconnected(psReason)
    End Sub

    ''' <summary>
    ''' After connecting, the fingerprint token is sent, and the ToT4 cell shows a verifying state
    ''' until a verified connection message arrives and raises ConnectionVerified.
    ''' </summary>
    Private Sub moConnection_Connected() Handles moConnection.Connected
        Tracing.InfoTrace("RTDServer::moConnection_Connected: Connection Established")
        Dim lsToken As String = FingerPrint.Value()
        'Once the connection is established, send the Fingerprint to the T4 server
        SendMessage(New Messages.MsgRTDConnection("Fingerprint", _
                                 False, _
                                 "RTD Security Token Verification", _
                                 lsToken))
        'and wait for the verification before notifying the Excel level subscribers 
        'of the service.
        mmsgLastToT4 = New MsgRTDConnection("ToT4")
        mmsgLastToT4.ConnectionDetail = "RTD Connected to T4 " & moConnection.LastServerType.ToString & " - " & "Verifying Security Token..."
        If HasTopic("ToT4") AndAlso moReceiveQueue IsNot Nothing Then
            Tracing.InfoTrace("RTDServer::moConnection_Connected: Enqueue Connected")
            moReceiveQueue.Enqueue(mmsgLastToT4)
        End If
    End Sub

    ''' <summary>
    ''' Like a disconnect, but the T4ToServer cache is reset to a default message and no
    ''' Disconnected event is raised.
    ''' </summary>
    Private Sub moConnection_ConnectionFailed(ByVal psReason As String) Handles moConnection.ConnectionFailed
        Tracing.InfoTrace("RTDServer::moConnection_ConnectionFailed: " & psReason)

        mmsgLastToT4 = New Messages.MsgRTDConnection("ToT4", _
                                                        False, _
                                                        "RTD Connection to T4 " & moConnection.LastServerType.ToString & " - " & " Failed  " & psReason, _
                                                        "")
        If HasTopic("ToT4") AndAlso moReceiveQueue IsNot Nothing Then
            Tracing.InfoTrace("RTDServer::moConnection_ConnectionFailed: Enqueue ConnectionFailed")
            moReceiveQueue.Enqueue(mmsgLastToT4)
        End If
        'Reset T4ToServer connection details.
        mmsgLastT4ToServer = New MsgRTDConnection("T4ToServer")
        If HasTopic("T4ToServer") Then
            If moReceiveQueue IsNot Nothing Then
                Tracing.InfoTrace("RTDServer::moConnection_ConnectionFailed: Enqueue ConnectionFailed")
                moReceiveQueue.Enqueue(mmsgLastT4ToServer)
            End If
        End If
    End Sub

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' False both before ServerStart has created a connection and whenever the connection reports
    ''' it is not connected.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            If moConnection IsNot Nothing AndAlso _
                    moConnection.IsConnected = True Then
                Return True
            End If
            Return False
        End Get
    End Property

#End Region

#Region "Migrated Helper routines."


    ''' <summary>
    ''' Converts a price into the form named by pricevolume: a plain decimal, a real or clearing
    ''' decimal for the market, or a formatted display string. An unknown mode sets rtdprice to
    ''' Nothing and returns False; a price with no value returns False and leaves rtdprice
    ''' untouched.
    ''' </summary>
    Friend Shared Function TryGetPrice(ByVal price As Nullable(Of T4.Price), _
                                       ByVal market As Market, _
                                       ByVal pricevolume As String, _
                                       ByRef rtdprice As Object) As Boolean
        Dim lbSuccess As Boolean = False
        If price.HasValue Then
            Select Case pricevolume
                Case "Decimal"
                    rtdprice = (price.Value).DecimalValue
                    lbSuccess = True

                Case "RealDecimal"
                    rtdprice = (price.Value).ToRealDecimal(market)
                    lbSuccess = True

                Case "ClearingDecimal"
                    rtdprice = (price.Value).ToClearingDecimal(market)
                    lbSuccess = True

                Case "PriceFormatAndDecimal"
                    rtdprice = T4.Price.ToDisplay(market, price, 9, PriceDisplayMode.PriceFormatAndDecimal)
                    lbSuccess = True

                Case "PriceFormatAndRealDecimal"
                    rtdprice = T4.Price.ToDisplay(market, price, 9, PriceDisplayMode.PriceFormatAndRealDecimal)
                    lbSuccess = True

                Case "PriceFormatAndClearingDecimal"
                    rtdprice = T4.Price.ToDisplay(market, price, 9, PriceDisplayMode.PriceFormatAndClearingDecimal)
                    lbSuccess = True
                Case Else
                    rtdprice = Nothing

            End Select
        End If

        Return lbSuccess
    End Function

#End Region 'Migrated Helper routines.

End Class

#End Region
