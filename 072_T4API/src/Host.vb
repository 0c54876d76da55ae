' Connects a client application to the trading servers and routes everything they send back.
' Construction checks native dependencies, downloads an XML configuration from the first provider
' URL that answers, and builds the market, account and user lists. It then either starts the main
' HostConnection or, when the configured minimum version is above this assembly's file version,
' arms a timer that reports LicenseRequired instead. Connection events tag each message with its
' HostConnection and either queue it or handle it inline under SyncRoot, and OnReceiveQueue
' dispatches each message by type to the lists. Outgoing messages go through SendMessage, either
' directly or through the delayed send queue, and the order helpers wrap one order in a batch.
Imports System.Configuration
Imports System.Xml
Imports System.Data
Imports System.Reflection
Imports System.Management
Imports System.Data.SqlClient
Imports System.Timers
Imports System.Linq
Imports System.Collections.Generic
Imports System.Net
Imports System.IO
Imports Microsoft.VisualBasic
Imports T4.Messages
''' <summary>
''' Owns the connections, both event queues, the account list and the performance counters, and
''' Dispose tears them down in a set order.
''' </summary>
Public Class Host
    Implements IDisposable
    ''' <summary>
    ''' Shared, so one value applies to every Host in the process; it starts as True.
    ''' </summary>
    Public Shared TradeSummary As Boolean = True
    Public Event LoginResponse(e As LoginResponseEventArgs)
    ''' <summary>
    ''' Any exception thrown by a LoginResponse subscriber is caught and traced here, so a failing
    ''' handler does not abort the receive batch or timer callback that raised the event.
    ''' </summary>
    Friend Sub RaiseLoginResponse(poUser As User, penReason As LoginResult, Optional psText As String = "", Optional po2FA As Msg2FactorAuthentication = Nothing)
        Try
            RaiseEvent LoginResponse(New LoginResponseEventArgs(poUser, penReason, psText, po2FA))
        Catch ex As Exception
            Trace.WriteLine("UserList::RaiseLoginResult Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Public Event Notification(e As NotificationEventArgs)
    ''' <summary>
    ''' Called only from ProcessNotification once the exchange and market ids have been resolved;
    ''' subscriber exceptions are traced, not rethrown.
    ''' </summary>
    Private Sub RaiseNotification(psText As String, pbImportant As Boolean, poExchange As Exchange, poMarket As Market)
        Try
            RaiseEvent Notification(New NotificationEventArgs(psText, pbImportant, poExchange, poMarket))
        Catch ex As Exception
            Trace.WriteLine("Host::RaiseNotification Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Cut to 30 characters in the constructor; sent in the login message and in the configuration
    ''' query string.
    ''' </summary>
    Private ReadOnly msFirm As String
    Private ReadOnly msAppName As String
    ''' <summary>
    ''' Normalised through System.Guid, so a license string that is not a GUID makes the constructor
    ''' throw before any network work.
    ''' </summary>
    Private ReadOnly msAppLicense As String
    Private ReadOnly moMasterUser As User
    ''' <summary>
    ''' Non-empty only when the firm is ADMIN and the application name carries a "|server" suffix;
    ''' SetupConnections passes it to HostConnection.
    ''' </summary>
    Private ReadOnly msSpecificServer As String
    Private WithEvents moConMain As HostConnection
    ''' <summary>
    ''' Shares its event handlers with moConMain; SendMessage uses it for type 402 when the main
    ''' connection is neither MainQuote nor MainLogical.
    ''' </summary>
    Private WithEvents moConQuote As HostConnection
    Private moAccountList As AccountList
    Private ReadOnly moMarketData As MarketData
    Private moPerformance As Performance
    Private moConfig As APIConfiguration
    Private ReadOnly moBrand As New Brand
    Private moPerformanceMonitor As PerformanceMonitor
    Private ReadOnly menServer As APIServerType
    ''' <summary>
    ''' Created only when NewVersionRequired is True at construction, and cleared after it fires
    ''' once.
    ''' </summary>
    Private WithEvents moNewVersionRequired As Timers.Timer
    Private msConnectionDesc As String = ""
    Private ReadOnly moUserList As UserList
    Public ReadOnly CurrencyData As CurrencyList
    Private mbFirstConnect As Boolean = True
    ''' <summary>
    ''' Nothing when the UseReceiveQueue setting is "0"; every message handler checks this to choose
    ''' between queuing and inline processing under SyncRoot.
    ''' </summary>
    Private moReceiveQueue As EventQueue
    Private mbPwdComplexity As Boolean
    ''' <summary>
    ''' Counts messages found more than 30 seconds old in OnReceiveQueue; once it passes five, the
    ''' login is failed instead of retried.
    ''' </summary>
    Private mlAPIMessageBacklogFailedCount As Long = 0
    ''' <summary>
    ''' Packed server version from GetVersion, set on each master login response.
    ''' </summary>
    Private mlServerVersion As Long = 0
    Private moDelayedSendQueue As EventQueue
    Private mblnIncludeTestEnvironments As Boolean = False

    ''' <summary>
    ''' Empty until SetupConnections creates the main connection, and again after Disconnect clears
    ''' it.
    ''' </summary>
    Public ReadOnly Property ServerName As String
        Get
            If moConMain Is Nothing Then
                Return ""
            Else
                Return moConMain.Description
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same as the four-argument overload with account subscription turned off.
    ''' </summary>
    Public Shared Function Login(penServer As APIServerType, psAppName As String, psAppLicense As String) As Host
        Return Host.Login(penServer, psAppName, psAppLicense, False)
    End Function

    ''' <summary>
    ''' Prepares the machine fingerprint and the provider list, then shows the modal login form,
    ''' whose Display result is returned. Any exception is traced and shown in a message box, and
    ''' Nothing is returned, so callers test the result for Nothing rather than catching.
    ''' </summary>
    Public Shared Function Login(penServer As APIServerType, psAppName As String, psAppLicense As String, pbSubscribeToAccounts As Boolean) As Host
        Try
            FingerPrint.CalcFingerPrint(True, True)
            BestInternetProvider.Init()

            Dim oLogin As New frmLogin
            Login = oLogin.Display(penServer, psAppName, psAppLicense, pbSubscribeToAccounts, False)
            oLogin.Dispose()
        Catch ex As Exception
            Trace.WriteLine("Host::Login Error: " & ex.ToString, "Error")
            MsgBox(ResourceManager.GetResourceString(GetType(Host), "Error occurred while logging in") & ": " & ex.ToString(), MsgBoxStyle.Critical, ResourceManager.GetResourceString(GetType(Host), "Login Error"))
            Login = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passes 0 as the server type and forwards the test-environment flag to the form; otherwise it
    ''' matches the overload above.
    ''' </summary>
    Public Shared Function Login(psAppName As String, psAppLicense As String, pbSubscribeToAccounts As Boolean, pbIncludeTestEnvironments As Boolean) As Host
        Try
            FingerPrint.CalcFingerPrint(True, True)
            BestInternetProvider.Init()

            Dim oLogin As New frmLogin
            Login = oLogin.Display(0, psAppName, psAppLicense, pbSubscribeToAccounts, pbIncludeTestEnvironments)
            oLogin.Dispose()
        Catch ex As Exception
            Trace.WriteLine("Host::Login Error: " & ex.ToString, "Error")
            MsgBox(ResourceManager.GetResourceString(GetType(Host), "Error occurred while logging in") & ": " & ex.ToString(), MsgBoxStyle.Critical, ResourceManager.GetResourceString(GetType(Host), "Login Error"))
            Login = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Plain login without a password change: the new password is passed as an empty string.
    ''' </summary>
    Public Sub New(penServer As APIServerType, psAppName As String, psAppLicense As String, psFirm As String, psUsername As String, psPassword As String)
        Me.New(penServer, psAppName, psAppLicense, psFirm, psUsername, psPassword, "")
    End Sub

	''' <summary>
	''' Steps run in a fixed order: dependency checks, configuration download, queues and lists,
	''' master user, then connection or version timer. Any failure disposes whatever was built and
	''' rethrows the original exception, so the caller never gets a partly built host.
	''' </summary>
	Sub New(penServer As APIServerType, psAppName As String, psAppLicense As String, psFirm As String, psUsername As String, psPassword As String, psNewPassword As String)
        Try
            CheckInstall()
            menServer = penServer
            msFirm = Left(psFirm, 30)
            ' Parsing and re-formatting gives one canonical text form whatever braces or letter
            ' case the caller used; an invalid value throws FormatException here.
            msAppLicense = New System.Guid(psAppLicense).ToString()
            Dim vAppName As String() = Split(psAppName, "|")
            ' The check ignores case and needs at least one "|". Example: firm "admin" with app
            ' "Tool|srvA" gives msAppName "Tool" and msSpecificServer "srvA", and any further
            ' parts are ignored. For other firms the whole string, pipe included, becomes the app
            ' name, cut to 30 characters.
            If UCase(msFirm) = "ADMIN" AndAlso vAppName.GetUpperBound(0) > 0 Then
                msAppName = Left(vAppName(0), 30)
                msSpecificServer = vAppName(1)
            Else
                msAppName = Left(psAppName, 30)
                msSpecificServer = ""
            End If
            ' Must run before NewVersionRequired and SetupConnections, since both read moConfig;
            ' it throws when no usable configuration arrives.
            GetServerConfig(psUsername)
            Dim useReceiveQueueValue As String = ConfigurationManager.AppSettings("UseReceiveQueue")
            ' A missing setting reads as Nothing, which VB compares equal to "", so the queue is
            ' created unless the value is exactly "0".
            If useReceiveQueueValue <> "0" Then
                moReceiveQueue = New EventQueueLockFreeThread("APIHostReceive", AddressOf OnReceiveQueue)
            End If
            ' Always created, whatever UseReceiveQueue says; DelaySendMessage relies on it until
            ' Dispose clears it.
            moDelayedSendQueue = New EventQueueLockFreeThread("APIHostDelayedSend", AddressOf OnDelaySendQueue)
            moPerformance = New API.Performance
            CurrencyData = New CurrencyList
            moMarketData = New API.MarketData(Me)
            moAccountList = New AccountList(Me, Nothing)
            moUserList = New UserList(Me)
            ' Needs moUserList, so it follows the list's construction.
            moMasterUser = moUserList.CreateMasterUser(psUsername, psPassword, psNewPassword)

            ' An event raised inside the constructor could reach no handler, because the caller
            ' can only subscribe after New returns. The one-shot, one-second timer defers the
            ' LicenseRequired report, and no connection is started.
            If NewVersionRequired Then
                moNewVersionRequired = New System.Timers.Timer
                moNewVersionRequired.Interval = 1000
                moNewVersionRequired.AutoReset = False
                moNewVersionRequired.Start()
            Else
                SetupConnections()
            End If
        Catch ex As Exception
            ' Dispose runs on a partly built object, and Throw without an argument keeps the
            ' original stack trace.
            Dispose()
            Throw
        End Try
    End Sub

    Public Property IncludeTestEnvironments As Boolean
        Get
            IncludeTestEnvironments = mblnIncludeTestEnvironments
        End Get
        Set(value As Boolean)
            mblnIncludeTestEnvironments = value
        End Set
    End Property

    ''' <summary>
    ''' Runs one throwaway operation against each external dependency, so a missing or wrong-bitness
    ''' DLL fails construction with a clear message instead of failing later mid-session. The
    ''' results are discarded.
    ''' </summary>
    Private Sub CheckInstall()
        Try
            Dim testData() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes("Hello World")
            Dim compressed() As Byte = ZipUtil.CompressBytes(testData, 1000)
        Catch ex As Exception
            Throw New Exception("Host::CheckInstall Error: zlib1.dll not found or working. Note: This file has different versions with the same name for x86 and x64 environments.", ex)
        End Try

        Try
            Dim OpenDB As New System.Data.SQLite.SQLiteConnection
            ' An in-memory database touches no file; opening and closing it is enough to load the
            ' native library.
            OpenDB.ConnectionString = "Data Source=:memory:;New=True;Compress=False;Synchronous=Off;UTF8Encoding=False;Version=3"
            Call OpenDB.Open()
            Call OpenDB.Close()
            Call OpenDB.Dispose()
        Catch ex As Exception
            Throw New Exception("Host::CheckInstall Error: System.Data.SQLite.40.DLL not found or working. Note: This file has different versions with the same name for x86 and x64 environments.", ex)
        End Try

        Try
            Dim ad As New ActivationData
            ad.SubmitTime = DateTime.Now
            ' Serialising an ActivationData loads the JSON library.
            Dim json As String = ActivationData.ToInvariant(ad)
        Catch ex As Exception
            Throw New Exception("Host::CheckInstall Error: Newtonsoft.JSON.dll not found or working.", ex)
        End Try

        ' Repeated here so a host built with New directly, without the Login helpers, still has a
        ' fingerprint and provider list.
        FingerPrint.CalcFingerPrint(False, True)
        BestInternetProvider.Init()
    End Sub

    ''' <summary>
    ''' Stops the delayed send queue first so nothing queued is sent into closing connections, then
    ''' drops market data and connections, then joins the receive queue. The first exception ends
    ''' the remaining steps and is swallowed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If moDelayedSendQueue IsNot Nothing Then
                Call moDelayedSendQueue.JoinAndDispose()
                moDelayedSendQueue = Nothing
            End If
            MarketData.Dispose()
            Disconnect()
            If moReceiveQueue IsNot Nothing Then
                Call moReceiveQueue.JoinAndDispose()
            End If
            If moAccountList IsNot Nothing Then
                moAccountList.Dispose()
                moAccountList = Nothing
            End If
            If moPerformance IsNot Nothing Then
                moPerformance.Dispose()
                moPerformance = Nothing
            End If
        Catch ex As Exception
            'this exception isn't interesting as it happens due to different closedown order, just trap and log.
        End Try
    End Sub

    ''' <summary>
    ''' Fills the identity, culture, OS and version fields plus the machine details gathered by
    ''' GetClientIPAndMacAddress.
    ''' </summary>
    Friend Function GenerateLoginMessage() As MsgLogin
        Dim oMsg As New MsgLogin
        oMsg.Firm = msFirm
        oMsg.AppName = msAppName
        oMsg.AppLicense = msAppLicense
        oMsg.Culture = ResourceManager.CurrentCulture
        oMsg.OSPlatform = My.Computer.Info.OSFullName
        oMsg.OSVersion = My.Computer.Info.OSVersion
        oMsg.Version = GetAssemblyVersion()
        GetClientIPAndMacAddress(oMsg)
        Return oMsg
    End Function

    Private Function GetAssemblyVersion() As String
        Dim attributes As Attribute() = System.Attribute.GetCustomAttributes(System.Reflection.Assembly.GetExecutingAssembly())
        For Each attribute As Attribute In attributes
            If TypeOf attribute Is AssemblyFileVersionAttribute Then
                Return CType(attribute, AssemblyFileVersionAttribute).Version
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Runs once on a timer thread. Naming the thread can throw if it already has a name, so that
    ''' error is ignored. The timer is stopped, disposed and cleared before LicenseRequired is
    ''' raised for the master user.
    ''' </summary>
    Private Sub moNewVersionRequired_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles moNewVersionRequired.Elapsed
        Try
            System.Threading.Thread.CurrentThread.Name = "Host-NewVersionRequired"
        Catch ex As Exception
        End Try
        moNewVersionRequired.Stop()
        moNewVersionRequired.Dispose()
        moNewVersionRequired = Nothing
        RaiseLoginResponse(MasterUser, LoginResult.LicenseRequired)
    End Sub

    ''' <summary>
    ''' ClientIP becomes the first address of the first IP-enabled adapter that has a default
    ''' gateway, read through WMI. MACAddress carries the machine fingerprint. Either falls back to
    ''' "&lt;unknown&gt;" when nothing is found, and provider latencies are attached last.
    ''' </summary>
    Private Sub GetClientIPAndMacAddress(poMessage As MsgLogin)
        poMessage.MACAddress = ""
        poMessage.ClientIP = ""
        Try
            Using oConfigClass As New ManagementClass("Win32_NetworkAdapterConfiguration")
                Using oConfigInstances As ManagementObjectCollection = oConfigClass.GetInstances()

                    For Each oConfig As ManagementObject In oConfigInstances
                        Try
                            ' Each adapter object is disposed in Finally, including the one that
                            ' ends the loop with Exit For.
                            If CType(oConfig.Item("ipEnabled"), Boolean) = True Then
                                Dim vGateWays As String() = CType(oConfig.Item("DefaultIPGateway"), String())
                                If vGateWays IsNot Nothing AndAlso vGateWays.Length > 0 Then
                                    Dim vAddresses As String() = CType(oConfig.Item("IPAddress"), String())
                                    If vAddresses.Length > 0 Then
                                        poMessage.ClientIP = vAddresses(0)
                                    End If
                                    Exit For
                                End If
                            End If
                        Finally
                            oConfig.Dispose()
                        End Try
                    Next
                End Using
            End Using
        Catch ex As Exception
            Trace.WriteLine("Host::GetClientIPAndMacAddress ManagementClass Error: " & ex.ToString, "T4API")
        End Try

        Try
            poMessage.MACAddress = FingerPrint.Value()
        Catch ex As Exception
            Trace.WriteLine("Host::GetClientIPAndMacAddress FingerPrint Error: " & ex.ToString, "T4API")
        End Try

        ' Outside any Try, so a failure here propagates to GenerateLoginMessage.
        poMessage.VirtualMachine = FingerPrint.IsVirtualMachine()

        If String.IsNullOrEmpty(poMessage.ClientIP) Then
            poMessage.ClientIP = "<unknown>"
        End If
        If String.IsNullOrEmpty(poMessage.MACAddress) Then
            poMessage.MACAddress = "<unknown>"
        End If

        ' Four fixed provider names are looked up in BestInternetProvider, which was initialised
        ' by Login or CheckInstall.
        poMessage.InternetProviders.Internap = BestInternetProvider.GetPing("Internap")
        poMessage.InternetProviders.Level3 = BestInternetProvider.GetPing("Level3")
        poMessage.InternetProviders.Yipes = BestInternetProvider.GetPing("Yipes")
        poMessage.InternetProviders.ATT = BestInternetProvider.GetPing("ATT")
    End Sub

    ''' <summary>
    ''' Calls Disconnect first so running it again never leaves an old connection open. Only the
    ''' main connection is created here, in MainQuote mode; an empty server string means no server
    ''' is pinned.
    ''' </summary>
    Private Sub SetupConnections()
        Disconnect()
        If msSpecificServer <> "" Then
            moConMain = New HostConnection(Me, DriverMode.MainQuote, moConfig.Connections, msSpecificServer)
            moConMain.Start()
        Else
            moConMain = New HostConnection(Me, DriverMode.MainQuote, moConfig.Connections, "")
            moConMain.Start()
        End If
    End Sub

    ''' <summary>
    ''' One handler serves both connections; it only traces.
    ''' </summary>
    Private Sub OnConnected(poCon As HostConnection) Handles moConMain.Connected, moConQuote.Connected
        If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("Host::OnConnected Connected", "T4API")
        End If
    End Sub

    ''' <summary>
    ''' The disconnect is not handled on the connection's thread. It is wrapped in a
    ''' MsgDisconnecting tagged with the connection and reason, and then goes down the same path as
    ''' data, so it is processed after messages already received.
    ''' </summary>
    Private Sub OnDisconnected(poCon As HostConnection, psReason As String) Handles moConMain.Disconnected, moConQuote.Disconnected
        Trace.WriteLine("Host::OnDisconnected Disconnected: " & psReason, "Error")
        Dim oMsg = New MsgDisconnecting
        oMsg.TagData.Tag("HostConnection") = poCon
        oMsg.TagData.Tag("Reason") = psReason
        If moReceiveQueue Is Nothing Then
            OnReceiveQueue(New Message() {oMsg})
        Else
            moReceiveQueue.Enqueue(oMsg)
        End If
    End Sub

    ''' <summary>
    ''' Takes the lock itself. Monitor lets the owning thread re-enter, so this also works when
    ''' OnReceiveQueue already holds SyncRoot in no-queue mode.
    ''' </summary>
    Private Sub ProcessDisconnected(poMessage As Message)
        Try
            EnterLock("Host::ProcessDisconnected")
            'Clearing this flag while sending backlogged messages would trigger more backlogged messages. Leave flag set, as data is still delayed.
            RaiseLoginResponse(MasterUser, LoginResult.Disconnected)
            ' The connection's mode decides which lists lose their connection data: MainQuote
            ' clears accounts, market data and the monitor; Main clears only accounts; Quote
            ' clears only market data. Any other mode clears nothing.
            Select Case CType(poMessage.TagData.Tag("HostConnection"), HostConnection).Mode
                Case DriverMode.MainQuote
                    moAccountList.DeInitialiseConnectionData()
                    moMarketData.DeInitialiseConnectionData()
                    If moPerformanceMonitor IsNot Nothing Then
                        moPerformanceMonitor.DeInitialiseConnectionData()
                    End If
                Case DriverMode.Main
                    moAccountList.DeInitialiseConnectionData()
                Case DriverMode.Quote
                    moMarketData.DeInitialiseConnectionData()
            End Select
        Finally
            ExitLock("Host::ProcessDisconnected")
        End Try
    End Sub

    ''' <summary>
    ''' Tags the response with its connection so ProcessMasterLoginResponse can reply on the same
    ''' one.
    ''' </summary>
    Private Sub OnLoginResponse(poCon As HostConnection, poMessage As MsgLoginResponse2) Handles moConMain.LoginResponse, moConQuote.LoginResponse
        poMessage.TagData.Tag("HostConnection") = poCon
        If moReceiveQueue Is Nothing Then
            OnReceiveQueue(New Message() {poMessage})
        Else
            moReceiveQueue.Enqueue(poMessage)
        End If
    End Sub

    ''' <summary>
    ''' Replies with connection settings, records the server version, and prepares market data. Then
    ''' it runs the messages embedded in the response before the user and account setup. It is also
    ''' called with a synthetic CantConnect response built by the backlog check.
    ''' </summary>
    Private Sub ProcessMasterLoginResponse(poMessage As Message)
        Dim oCon As HostConnection = DirectCast(poMessage.TagData.Tag("HostConnection"), HostConnection)

        ' send the HostUserType through here for now since we have only one conn for a host 
        Dim oSettingsMsg = New MsgConnectionSettings
        oSettingsMsg.Application = Application.HostUserType
        oCon.SendMessage(oSettingsMsg)

        Dim oMsg As MsgLoginResponse2 = CType(poMessage, MsgLoginResponse2)
        ' For example, "4.7.12" is packed as 400007000012; see GetVersion.
        mlServerVersion = GetVersion(oMsg.ServerVersion)
        ''READ THE NOTES ABOUT THE TRADE LEVEL REPLIES BELOW BEFORE MARKING THIS IS SUPER SERVER CONNECT: code changes may be required, ie currently there is connection loss issues at login during 'InitialiseConnectionData'.

        moMarketData.InitialiseConnectionData(oCon.Mode)
        OnReceiveQueue(oMsg.Messages) 'execute the responses before processing the other calls here (TN583: These calls were invalid PriceField requests that are now sent by the server before the LoginResponse is constructed so they need to be processed before the marketdata is used in the next calls!)
        ' A Quote-mode connection sets up only market data; user and account state is set up only
        ' for Main or MainQuote.
        Select Case oCon.Mode
            Case DriverMode.MainQuote, DriverMode.Main
                moUserList.ProcessLoginResponse(oMsg)

                moAccountList.InitialiseConnectionData()
                moUserList.InitialiseConnectionData()
                If moPerformanceMonitor IsNot Nothing Then
                    moPerformanceMonitor.InitialiseConnectionData()
                End If
            Case DriverMode.Quote
                'no connectionData set when super trade server connected.
        End Select
    End Sub

    ''' <summary>
    ''' The master user handles its own second-factor replies; other users go through moUserList.
    ''' </summary>
    Private Sub ProcessMaster2FAResponse(po2FA As Msg2FactorAuthentication)
        moMasterUser.Process2FAResponse(po2FA)
    End Sub

    ''' <summary>
    ''' Tagging lets every later stage know which connection delivered the message.
    ''' </summary>
    Private Sub OnMessage(poCon As HostConnection, poMessage As Message) Handles moConMain.Message, moConQuote.Message
        poMessage.TagData.Tag("HostConnection") = poCon
        If moReceiveQueue Is Nothing Then
            OnReceiveQueue(New Message() {poMessage})
        Else
            moReceiveQueue.Enqueue(poMessage)
        End If
    End Sub

    ''' <summary>
    ''' Handles one batch, either on the receive queue's thread or inline under SyncRoot when there
    ''' is no queue. Each message's age is checked first: a message over 30 s old forces a retry or
    ''' a failed login and drops the rest of the batch. Otherwise the message is dispatched by type.
    ''' An exception stops the batch at that message, is traced, and the lock is still released.
    ''' </summary>
    Private Sub OnReceiveQueue(poMsgs As System.Collections.ICollection)
        Dim oPerfTimer As New PerformanceTimer(True)
        Dim iBatchIndex As Integer = 0
        ' A local variable despite its prefix; it holds only this batch's lock wait, for the trace
        ' below.
        Dim mlLockWaitTime As Decimal = 0

        Try
            'In API sever the receive queue is disabled => we need the lock to ensure single point of handling to internal structures.
            If moReceiveQueue Is Nothing Then
                ' Measures how long this batch waited for SyncRoot.
                Dim opt As New PerformanceTimer(True)
                EnterLock("Host::OnMessage")
                mlLockWaitTime = opt.ElapsedMilliseconds
                Tracing.Trace("Host::OnReceiveQueue(), Lock acquisition time: {0} ms", mlLockWaitTime)
            End If
            For Each oMsg As Message In poMsgs
                iBatchIndex += 1
                ' Read as milliseconds, matching the "ms" in the traces. The bands are: over 30000
                ' fails the link, over 1000 warns, over 10 logs at info level, and over 1 logs at
                ' verbose level.
                Dim dblAge As Double = CType(oMsg.TagAge, Double)
                If dblAge > 30000 Then
                    'something is broken, disconnect
                    Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}, disconnecting.", oMsg.MessageType, dblAge, iBatchIndex), "Error")
                    mlAPIMessageBacklogFailedCount += 1
                    ' Example: the first five stale messages each make both connections fail and
                    ' retry. The sixth, with the count at 6, builds a CantConnect login response
                    ' for the master user.
                    If mlAPIMessageBacklogFailedCount > 5 Then
                        Dim oFailMsg As New MsgLoginResponse2
                        oFailMsg.Result = LoginResult.CantConnect
                        oFailMsg.UserID = moMasterUser.UserID
                        oFailMsg.UserName = moMasterUser.Username
                        ' Copies the HostConnection tag so ProcessMasterLoginResponse can find the
                        ' connection to use.
                        oFailMsg.TagDataCopyFrom(oMsg)
                        ProcessMasterLoginResponse(oFailMsg)
                    Else
                        If moConMain IsNot Nothing Then
                            moConMain.FailAndRetry()
                        End If
                        If moConQuote IsNot Nothing Then
                            moConQuote.FailAndRetry()
                        End If
                    End If
                    ' Messages after the stale one in this batch are not dispatched.
                    Exit For
                ElseIf dblAge > 1000 Then
                    Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2} of {3}", oMsg.MessageType, dblAge, iBatchIndex, poMsgs.Count), "Warning")
                ElseIf dblAge > 10 Then
                    If goSwitchTrace.TraceInfo Then
                        Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2} of {3}", oMsg.MessageType, dblAge, iBatchIndex, poMsgs.Count), "T4API")
                    End If
                ElseIf dblAge > 1 Then
                    If goSwitchTrace.TraceVerbose Then
                        Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2} of {3}", oMsg.MessageType, dblAge, iBatchIndex, poMsgs.Count), "T4API")
                    End If
                End If

                Select Case oMsg.MessageType
                    Case MessageType.Disconnected
                        ProcessDisconnected(oMsg)
                    Case MessageType.Msg2FACode
                        Dim oMsg2FA As Msg2FactorAuthentication = CType(oMsg, Msg2FactorAuthentication)
                        ' master user or blank id 
                        If String.IsNullOrWhiteSpace(oMsg2FA.UserID) OrElse oMsg2FA.UserID = moMasterUser.UserID OrElse String.IsNullOrWhiteSpace(moMasterUser.UserID) Then
                            ProcessMaster2FAResponse(oMsg2FA)
                        Else
                            moUserList.Process2FAResponse(oMsg2FA)
                        End If


                    Case MessageType.LoginResponse
                        ' Before the first login the master's UserID may be blank, so any login
                        ' response then counts as the master's.
                        If CType(oMsg, MsgLoginResponse2).UserID = moMasterUser.UserID OrElse String.IsNullOrWhiteSpace(moMasterUser.UserID) Then
                            ProcessMasterLoginResponse(oMsg)
                        Else
                            moUserList.ProcessLoginResponse(oMsg)
                        End If
                    Case MessageType.ChangePasswordResponse
                        moUserList.ProcessChangePasswordResponse(oMsg)
                    Case MessageType.Notification
                        ProcessNotification(oMsg)
                    ' Account-level messages feed the account list and the account update counter.
                    Case MessageType.Account,
                             MessageType.AccountMulti,
                             MessageType.AccountSummary,
                             MessageType.AccountPosition,
                             MessageType.OptionsAccount,
                             MessageType.OptionsOptionAccount,
                             MessageType.OptionsStrategyAccount
                        moAccountList.Message(oMsg)
                        moPerformance.IncrementAccountUpdates()
                    ' Order and trade messages also go to the account list, but count as order
                    ' updates.
                    Case MessageType.OrderConfirmation,
                             MessageType.TradeConfirmation,
                             MessageType.OrderExternalData
                        moAccountList.Message(oMsg)
                        moPerformance.IncrementOrderUpdates()
                    Case MessageType.Summary,
                             MessageType.Quote,
                             MessageType.MarketByPrice,
                             MessageType.Greeks,
                             MessageType.QuoteCall,
                             MessageType.OptionsQuoteCall,
                             MessageType.OptionsQuoteCallInterval,
                             MessageType.Book,
                             MessageType.TickSize,
                             MessageType.BookDepth
                        moMarketData.Message(oMsg)
                        moPerformance.IncrementMarketUpdates()
                    ' Handled like the market data group above; it is a separate case, but the
                    ' handling is the same.
                    Case MessageType.OptionsStrategy
                        moMarketData.Message(oMsg)
                        moPerformance.IncrementMarketUpdates()
                    Case MessageType.UserAccounts
                        moUserList.ProcessUserAccounts(oMsg)
                    Case MessageType.UserSettings
                        moUserList.ProcessUserSettings(oMsg)
                    ' Dropped when no performance monitor exists, which is the case until the
                    ' PerformanceMonitor property creates one.
                    Case MessageType.PerfMonCommand,
                             MessageType.PerfMonLog,
                             MessageType.PerfTick
                        If moPerformanceMonitor IsNot Nothing Then
                            moPerformanceMonitor.ProcessTrace(oMsg)
                        End If
                    Case MessageType.AccountCurrency
                        CurrencyData.ProcessAccountCurrency(oMsg)
                    ' Goes to market data without touching the performance counters.
                    Case MessageType.PriceField
                        moMarketData.Message(oMsg)
                    Case MessageType.SystemCommand, MessageType.SystemCommand2, MessageType.SystemRequest
                        'ignore
                    Case MessageType.ExchangeStatus
                        'unused
                    Case Else
                        ' Types not listed above also go to market data.
                        moMarketData.Message(oMsg)
                End Select
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("Host::OnReceiveQueue Error: {0}", ex.ToString), "Error")
        Finally
            ' Releases SyncRoot only in the mode where this method took it, even after an
            ' exception.
            If moReceiveQueue Is Nothing Then
                'In API we must release the lock as soon as we are ready.
                ExitLock("Host::OnMessage")
            End If
        End Try

        ' Batch duration is traced as a warning over 1000 ms, at info level over 1 ms, and at
        ' verbose level otherwise.
        If oPerfTimer.StopMilliseconds > 1000 Then
            Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", oPerfTimer.ElapsedMilliseconds, iBatchIndex), "Warning")
        ElseIf oPerfTimer.ElapsedMilliseconds > 1 Then
            If goSwitchTrace.TraceInfo Then
                Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", oPerfTimer.ElapsedMilliseconds, iBatchIndex), "Timing")
            End If
        Else
            If goSwitchTrace.TraceVerbose Then
                Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", oPerfTimer.ElapsedMilliseconds, iBatchIndex), "Timing")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Message type 402 goes to the main connection when that connection carries quotes (MainQuote
    ''' or MainLogical), otherwise to the quote connection; every other type goes to the main
    ''' connection. Returns False with an error trace when the chosen connection does not exist, for
    ''' example after Disconnect.
    ''' </summary>
    Friend Function SendMessage(poMessage As Message, Optional pbCompressed As Boolean = False) As Boolean
        Dim oCon As HostConnection
        Select Case poMessage.MessageType
            Case 402 ''MessageType.AllTicks
                If moConMain IsNot Nothing AndAlso (moConMain.Mode = DriverMode.MainQuote OrElse moConMain.Mode = DriverMode.MainLogical) Then
                    oCon = moConMain
                Else
                    oCon = moConQuote
                End If
            Case Else
                oCon = moConMain
        End Select
        If oCon Is Nothing Then
            Trace.WriteLine(String.Format("Host::SendMessage No Connection to send message: {0}", poMessage.MessageType.ToString), "Error")
            Return False
        End If
        Return oCon.SendMessage(poMessage)
    End Function

    ''' <summary>
    ''' After Dispose has cleared the queue, messages passed here are dropped without notice.
    ''' </summary>
    Friend Sub DelaySendMessage(poMessage As Message)
        If moDelayedSendQueue IsNot Nothing Then
            moDelayedSendQueue.Enqueue(poMessage)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the delayed send queue's thread; SendMessage's result is ignored, so a failed send
    ''' shows up only in its trace.
    ''' </summary>
    Private Sub OnDelaySendQueue(poMsgs As System.Collections.ICollection)
        For Each oMsg As Message In poMsgs
            Call SendMessage(oMsg)
        Next
    End Sub

    ''' <summary>
    ''' Stops and disposes each connection, ignoring errors from either step, and always clears the
    ''' field. Later SendMessage calls then return False.
    ''' </summary>
    Friend Sub Disconnect()
        If moConMain IsNot Nothing Then
            Try
                moConMain.Stop()
            Catch ex As Exception
            End Try
            Try
                moConMain.Dispose()
            Catch ex As Exception
            End Try
            moConMain = Nothing
        End If
        If moConQuote IsNot Nothing Then
            Try
                moConQuote.Stop()
            Catch ex As Exception
            End Try
            Try
                moConQuote.Dispose()
            Catch ex As Exception
            End Try
            moConQuote = Nothing
        End If
    End Sub

    Public ReadOnly Property Accounts As AccountList
        Get
            Return moAccountList
        End Get
    End Property

    Public ReadOnly Property Users As UserList
        Get
            Return moUserList
        End Get
    End Property

    Public ReadOnly Property MarketData As MarketData
        Get
            Return moMarketData
        End Get
    End Property

    Public ReadOnly Property Firm As String
        Get
            Return msFirm
        End Get
    End Property

    Public ReadOnly Property AppName As String
        Get
            Return msAppName
        End Get
    End Property

    Friend ReadOnly Property Performance As Performance
        Get
            Return moPerformance
        End Get
    End Property

    'GetConfig casing changed to Config
    Friend ReadOnly Property Config As APIConfiguration
        Get
            Return moConfig
        End Get
    End Property

    ''' <summary>
    ''' Every connection that exists must report connected for the result to be True.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            IsConnected = True
            If moConMain IsNot Nothing Then IsConnected = IsConnected And moConMain.IsConnected
            If moConQuote IsNot Nothing Then IsConnected = IsConnected And moConQuote.IsConnected
        End Get
    End Property

    ''' <summary>
    ''' Created lazily on first read, and only if the master user has the Monitor role; otherwise
    ''' this stays Nothing and the monitor branches elsewhere are skipped.
    ''' </summary>
    Public ReadOnly Property PerformanceMonitor As PerformanceMonitor 'GetPerformanceMonitor
        Get
            If moPerformanceMonitor Is Nothing AndAlso moMasterUser.IsInRole("Monitor") Then
                moPerformanceMonitor = New PerformanceMonitor(Me)
            End If
            Return moPerformanceMonitor
        End Get
    End Property

    Public ReadOnly Property Brand As Brand
        Get
            Return moBrand
        End Get
    End Property

    Public ReadOnly Property Server As APIServerType
        Get
            Server = menServer
        End Get
    End Property

    Public ReadOnly Property Version As String
        Get
            Dim oAssembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim verStr As String = "0.0.0.0"
            Dim attributes As Attribute() = System.Attribute.GetCustomAttributes(oAssembly)
            For Each attribute As Attribute In attributes
                If TypeOf attribute Is AssemblyFileVersionAttribute Then
                    verStr = CType(attribute, AssemblyFileVersionAttribute).Version
                    Exit For
                End If
            Next
            Return verStr
        End Get
    End Property

    ''' <summary>
    ''' Reads the "Version" item of the configuration's NewVerion data; unlike the URL properties,
    ''' errors are not caught here.
    ''' </summary>
    Public ReadOnly Property NewVersion As String
        Get
            Return CStr(Config.NewVerion.Item("Version"))
        End Get
    End Property

    ''' <summary>
    ''' A value starting with "/" is treated as relative to Config.URL: base "X" with "/setup" gives
    ''' "Xsetup" preceded by the slash, that is "X/setup". Any failure, including a missing item,
    ''' gives "".
    ''' </summary>
    Public ReadOnly Property NewVersionURL As String
        Get
            Try
                Dim url As String = CStr(Config.NewVerion.Item("URL"))
                If url.StartsWith("/") Then url = Config.URL & url
                NewVersionURL = url
            Catch ex As Exception
                NewVersionURL = ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same resolution as NewVersionURL, but uses the "UpgradeURL" item.
    ''' </summary>
    Friend ReadOnly Property NewVersionUpgradeURL As String
        Get
            Try
                Dim url As String = CStr(Config.NewVerion.Item("UpgradeURL"))
                If url.StartsWith("/") Then url = Config.URL & url
                NewVersionUpgradeURL = url
            Catch ex As Exception
                NewVersionUpgradeURL = ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Compares the first three dot-separated numbers, major first. Example: configured 4.8.0
    ''' against assembly 4.7.15 gives True at the minor part, while 4.7.15 against 4.7.15 gives
    ''' False. A fourth part is ignored, and any missing or non-numeric part returns False.
    ''' </summary>
    Public ReadOnly Property NewVersionAvailable As Boolean
        Get
            Try
                Dim vNew As String() = Split(CStr(Config.NewVerion.Item("Version")), ".")
                Dim oAssembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
                Dim verStr As String = "0.0.0.0"
                Dim attributes As Attribute() = System.Attribute.GetCustomAttributes(oAssembly)
                For Each attribute As Attribute In attributes
                    If TypeOf attribute Is AssemblyFileVersionAttribute Then
                        verStr = CType(attribute, AssemblyFileVersionAttribute).Version
                        Exit For
                    End If
                Next
                Dim vMy As String() = Split(verStr, ".")
                Dim iThisMajor As Integer = Convert.ToInt32(vMy(0))
                Dim iThisMinor As Integer = Convert.ToInt32(vMy(1))
                Dim iThisRevision As Integer = Convert.ToInt32(vMy(2))
                If Convert.ToInt32(vNew(0)) > iThisMajor Then
                    Return True
                ElseIf Convert.ToInt32(vNew(0)) = iThisMajor Then
                    If Convert.ToInt32(vNew(1)) > iThisMinor Then
                        Return True
                    ElseIf Convert.ToInt32(vNew(1)) = iThisMinor Then
                        Return Convert.ToInt32(vNew(2)) > iThisRevision
                    End If
                End If
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same comparison against "MinVersion"; True means this build is below the minimum, and the
    ''' constructor then skips connecting. A malformed or missing value returns False, so it never
    ''' blocks the connection.
    ''' </summary>
    Public ReadOnly Property NewVersionRequired As Boolean
        Get
            Try
                Dim vNew As String() = Split(CStr(Config.NewVerion.Item("MinVersion")), ".")
                Dim oAssembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
                Dim verStr As String = "0.0.0.0"
                Dim attributes As Attribute() = System.Attribute.GetCustomAttributes(oAssembly)
                For Each attribute As Attribute In attributes
                    If TypeOf attribute Is AssemblyFileVersionAttribute Then
                        verStr = CType(attribute, AssemblyFileVersionAttribute).Version
                        Exit For
                    End If
                Next
                Dim vMy As String() = Split(verStr, ".")
                Dim iThisMajor As Integer = Convert.ToInt32(vMy(0))
                Dim iThisMinor As Integer = Convert.ToInt32(vMy(1))
                Dim iThisRevision As Integer = Convert.ToInt32(vMy(2))
                If Convert.ToInt32(vNew(0)) > iThisMajor Then
                    Return True
                ElseIf Convert.ToInt32(vNew(0)) = iThisMajor Then
                    If Convert.ToInt32(vNew(1)) > iThisMinor Then
                        Return True
                    ElseIf Convert.ToInt32(vNew(1)) = iThisMinor Then
                        Return Convert.ToInt32(vNew(2)) > iThisRevision
                    End If
                End If
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property FirmURL As String
        Get
            FirmURL = Config.URL
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the local high-resolution clock when there is no main connection.
    ''' </summary>
    Public Function RemoteTime() As DateTime
        If moConMain Is Nothing Then
            Return HighResolutionDateTime.Now
        End If
        Return moConMain.RemoteTime()
    End Function

    ''' <summary>
    ''' Without a main connection the argument is ignored and the current local time is returned.
    ''' </summary>
    Public Function RemoteTime(pdTime As DateTime) As DateTime
        If moConMain Is Nothing Then
            Return HighResolutionDateTime.Now
        End If
        Return moConMain.RemoteTime(pdTime)
    End Function

    Public ReadOnly Property MasterUser As User
        Get
            Return moMasterUser
        End Get
    End Property

    ''' <summary>
    ''' Resolves the exchange and market named in the message. A non-empty id that does not resolve
    ''' drops the notification without raising it. An exchange id ending in "_" is not looked up, so
    ''' for example "ABC_" raises the event with no exchange.
    ''' </summary>
    Private Sub ProcessNotification(poMessage As Message)
        Dim oMsg As MsgNotification = CType(poMessage, MsgNotification)
        If goSwitchTrace.TraceInfo Then
            Trace.WriteLine(String.Format("Host::ProcessNotification Text: {0}, Important: {1}, ExchangeID: {2}, MarketID: {3}", oMsg.Text, oMsg.Important, oMsg.ExchangeID, oMsg.MarketID), "T4API")
        End If
        Dim oExchange As Exchange = Nothing
        If Not String.IsNullOrWhiteSpace(oMsg.ExchangeID) AndAlso Not oMsg.ExchangeID.EndsWith("_") Then
            oExchange = MarketData.Exchanges(oMsg.ExchangeID)
            If oExchange Is Nothing Then
                Exit Sub
            End If
        End If

        Dim oMarket As Market = Nothing
        If Not String.IsNullOrWhiteSpace(oMsg.MarketID) Then
            oMarket = MarketData.GetMarket(oMsg.MarketID)
            If oMarket Is Nothing Then
                Exit Sub
            End If
        End If

        RaiseNotification(oMsg.Text, oMsg.Important, oExchange, oMarket)
    End Sub

    ''' <summary>
    ''' The query string carries the firm and app name cut to 30 characters, the user cut to 20, and
    ''' the server type as an integer. Each top-level element is checked: a T4API element becomes
    ''' moConfig unless it has a FailReason, and an html element becomes an exception carrying its
    ''' message text. Every failure is traced and rethrown to the constructor.
    ''' </summary>
    Private Sub GetServerConfig(psUsername As String)
        If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("Host::GetServerConfig", "T4API")
        End If

        Try
            Dim oXmlConfig As XmlDocument = GetServerFile(String.Format("GetServers.aspx?firm={0}&user={1}&app={2}&sys={3}", Left(msFirm, 30), Left(psUsername, 20), Left(msAppName, 30), CInt(menServer)))
            If oXmlConfig IsNot Nothing Then
                Dim oSection As IConfigurationSectionHandler = New APIConfigurationSectionHandler
                For Each oNode As XmlNode In oXmlConfig.ChildNodes
                    If oNode.NodeType = XmlNodeType.Element Then
                        Select Case oNode.Name
                            Case "T4API"
                                Dim sFailReason As String = XMLUtil.GetAttribute(oNode, "FailReason", "")
                                If String.IsNullOrEmpty(sFailReason) Then
                                    ' The section handler reads only the node; parent and context
                                    ' are passed as Nothing.
                                    moConfig = CType(oSection.Create(Nothing, Nothing, oNode), APIConfiguration)
                                Else
                                    Trace.WriteLine("Host::GetServerConfig Config file request failed: " & sFailReason, "Error")
                                    Throw New Exception(sFailReason)
                                End If
                            Case "html"
                                'Parole server html response
                                'Process and end exectuion
                                Dim oTitleNode As XmlNode = oXmlConfig.SelectSingleNode("//p[@id='apimsg']")
                                ' Prefers the paragraph with id apimsg, then the page title. An
                                ' html reply with neither falls through to the "No T4API node"
                                ' error below.
                                If oTitleNode Is Nothing Then
                                    oTitleNode = oXmlConfig.SelectSingleNode("//title")
                                End If
                                If oTitleNode IsNot Nothing Then
                                    Dim sRespTitle As String = oTitleNode.InnerText.Trim()
                                    Trace.WriteLine("Host::GetServerConfig HTML: " & sRespTitle, "Error")
                                    Throw New Exception(sRespTitle)
                                End If
                        End Select
                    End If
                Next
                If moConfig IsNot Nothing Then
                    If goSwitchTrace.TraceInfo Then
                        ' Reading these two properties here parses the freshly loaded version
                        ' data, so a bad value shows up in this trace.
                        Trace.WriteLine("Host::GetServerConfig NewVersionAvailable: " & CStr(NewVersionAvailable) & ", NewVersionRequired: " & CStr(NewVersionRequired), "T4API")
                    End If
                Else
                    Trace.WriteLine("Host::GetServerConfig No T4API node", "Error")
                    Throw New Exception("Unable to process server configuration")
                End If
            Else
                Trace.WriteLine("Host::GetServerConfig Config file not found", "Error")
                Throw New Exception("Unable to connect to server")
            End If
        Catch ex As Exception
            Trace.WriteLine("Host::GetServerConfig Error: " & ex.ToString, "Error")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Tries each provider's server URL in list order. The first non-empty reply that parses as XML
    ''' wins; parse failures are traced and the next provider is tried. Returns Nothing when none
    ''' succeeds.
    ''' </summary>
    Private Function GetServerFile(psFilename As String) As XmlDocument
        Dim oDoc As XmlDocument = Nothing
        Dim sConfig As String = ""
        Dim servers As List(Of BestInternetProvider.InternetProvider) = BestInternetProvider.GetInternetProviderList(True)
        For Each server As BestInternetProvider.InternetProvider In servers
            Dim serverURL As String = server.GetServerURL(menServer)

            Dim sURL As String = String.Format("{0}/Servers/{1}", serverURL, psFilename)
            sConfig = GetServerConfigFile(sURL, True)
            If sConfig <> "" Then
                Try
                    Dim iClosingTagIndex As Integer = sConfig.IndexOf("</T4API>")
                    ' Only trims when the closing tag is found after index 0 and text follows it.
                    ' Example: a body ending in "</T4API>xyz" has "xyz" traced and removed before
                    ' parsing.
                    If iClosingTagIndex > 0 AndAlso iClosingTagIndex + "</T4API>".Length < sConfig.Length Then
                        'In this situation is overwhelming probability that chunked transfer have been received
                        Dim newContent = sConfig.Substring(0, iClosingTagIndex + "</T4API>".Length)
                        Trace.WriteLine("Host::GetServerFile Removing content after closing </T4API> tag: " & sConfig.Substring(iClosingTagIndex + "</T4API>".Length), "Warning")
                        sConfig = newContent
                    End If
                    Dim oXml As New XmlDocument
                    oXml.LoadXml(sConfig)
                    oDoc = oXml
                    Return oDoc
                Catch ex As Exception
                    Trace.WriteLine(String.Format("Host::GetServerFile [{0}], XML: [{1}], Error: {2}", sURL, sConfig, ex.ToString), "Error")
                End Try

            End If
        Next
        Return oDoc
    End Function


    ''' <summary>
    ''' Returns the trimmed response body, or "" on any failure, which GetServerFile treats as no
    ''' answer. pbImportant only chooses the trace category of the error.
    ''' </summary>
    Private Function GetServerConfigFile(psURL As String, pbImportant As Boolean) As String
        Dim sContents As String = ""
        Dim resp As WebResponse = Nothing
        Dim dataStream As Stream = Nothing

        Try

            If psURL.Contains("?") Then
                psURL &= "&"
            Else
                psURL &= "?"
            End If
            ' Appends a tick count so every request URL is unique, for example "a.aspx?firm=F"
            ' becomes "a.aspx?firm=F&dt=…" and "b.xml" becomes "b.xml?dt=…".
            psURL &= String.Format("dt={0}", HighResolutionDateTime.Now.Ticks)

            Trace.WriteLine(String.Format("Host::GetServerConfigFile [{0}]", psURL), "T4API")
            Dim req As WebRequest = WebRequest.Create(psURL)
            ' Ten-second timeout for each provider, so a dead provider delays the loop in
            ' GetServerFile by at most that long.
            req.Timeout = 10000
            resp = req.GetResponse()
            dataStream = resp.GetResponseStream()
            sContents = New StreamReader(dataStream).ReadToEnd().Trim()
            Return sContents
        Catch ex As Exception
            If pbImportant Then
                Trace.WriteLine("Host::GetServerConfigFile [" & psURL & "] Error: " & ex.ToString, "Error")
            Else
                Trace.WriteLine("Host::GetServerConfigFile [" & psURL & "] Error: " & ex.ToString, "T4API")
            End If
        Finally
            If dataStream IsNot Nothing Then
                Try
                    dataStream.Close()
                Catch ex As Exception
                End Try
            End If
            If resp IsNot Nothing Then
                Try
                    resp.Close()
                Catch ex As Exception

                End Try
            End If
        End Try
        Return sContents
    End Function

    ''' <summary>
    ''' Monitor does not expose its owner, so EnterLock records the thread and tag here for the
    ''' waiting-thread traces.
    ''' </summary>
    Private moLockOwner As System.Threading.Thread 'Mantis 273: The monitor keeps no info about past lock owner 
    Private msLockOwnerTag As String 'Mantis 273: The monitor keeps no info about past lock owner 
    ''' <summary>
    ''' Public, so other code can lock on it too; only EnterLock records the owner information.
    ''' </summary>
    Public ReadOnly SyncRoot As New Object
    ''' <summary>
    ''' Enter lock.
    ''' </summary>
    Public Sub EnterLock()
        EnterLock("")
    End Sub

    ''' <summary>
    ''' Enter lock with tag supplied.
    ''' </summary>
    ''' <param name="psTag">Tag to identify operation</param>
    Public Sub EnterLock(ByVal psTag As String)
        Dim oPerfTimer As PerformanceTimer = Nothing
        While Not System.Threading.Monitor.TryEnter(SyncRoot, 1000)
            If oPerfTimer Is Nothing Then
                'Start to measure the duration once the first lock attempt fails
                oPerfTimer = New PerformanceTimer(True)
            End If
            Dim lockOwner As System.Threading.Thread = moLockOwner
            Dim lockOwnerInfo As String
            Try
                ' The owner can be Nothing between another thread's release and its next
                ' acquisition; formatting then fails and "<error>" is shown.
                lockOwnerInfo = String.Format("[{0}, {1}]", lockOwner.GetHashCode().ToString(), lockOwner.Name)
            Catch ex As Exception
                lockOwnerInfo = "<error>"
            End Try
            If CType(oPerfTimer.StopMilliseconds, Integer) > 5000 Then
                Trace.WriteLine(String.Format("Host::EnterLock Thread [{0}, {1}] Tag [{2}] unable to obtain lock after {3}ms.{6}Lock owner: {4} {7}{6}My stack: {5}", System.Threading.Thread.CurrentThread.GetHashCode().ToString(), System.Threading.Thread.CurrentThread.Name, psTag, CType(oPerfTimer.StopMilliseconds(), Integer) + 1000, lockOwnerInfo, "", Environment.NewLine, msLockOwnerTag), "Error")
            Else
                Trace.WriteLine(String.Format("Host::EnterLock Thread [{0}, {1}] Tag [{2}] unable to obtain lock after {3}ms.{5}Lock owner: {4}", System.Threading.Thread.CurrentThread.GetHashCode().ToString(), System.Threading.Thread.CurrentThread.Name, psTag, CType(oPerfTimer.StopMilliseconds(), Integer) + 1000, lockOwnerInfo, Environment.NewLine), "Warning")
            End If
        End While
        ' Recorded only after the lock is held, so the fields always describe the current holder.
        moLockOwner = Threading.Thread.CurrentThread
        msLockOwnerTag = psTag
    End Sub

    Public Sub ExitLock()
        ExitLock("")
    End Sub

    ''' <summary>
    ''' Clears the owner fields before Monitor.Exit, because once the lock is released another
    ''' thread may acquire it and record itself. Calling this without holding the lock makes
    ''' Monitor.Exit throw SynchronizationLockException.
    ''' </summary>
    Public Sub ExitLock(ByVal psTag As String)
        moLockOwner = Nothing
        msLockOwnerTag = ""
        System.Threading.Monitor.Exit(SyncRoot)
    End Sub

    ''' <summary>
    ''' Shows the modal password form for the master user and returns its result. It returns False
    ''' when there is no master user or when an error occurs, and the error is shown in a message
    ''' box.
    ''' </summary>
    Public Function ChangePassword() As Boolean
        Try
            Dim oUser As User = MasterUser
            Dim retVal As Boolean = False
            If oUser IsNot Nothing Then
                Dim oPassword As New frmChangePassword
                retVal = oPassword.Display(Me, MasterUser)
                oPassword.Dispose()
                Return retVal
            End If
        Catch ex As Exception
            MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Error occurred while changing password") & ": " & ex.ToString(), MsgBoxStyle.Critical, ResourceManager.GetResourceString(Me.GetType(), "Password Change Error"))
        End Try
    End Function

    ''' <summary>
    ''' Packs the first three numeric parts into five digits each. Example: "4.7.12" becomes
    ''' "000040000700012", which is 400007000012. Fewer than three parts gives 0; a non-numeric part
    ''' throws to ProcessMasterLoginResponse.
    ''' </summary>
    Private Function GetVersion(psVersion As String) As Long
        Dim sParts As String() = psVersion.Split(New Char() {"."c})
        If sParts.Length < 3 Then Return 0
        Return Convert.ToInt64(Format(Convert.ToInt32(sParts(0)), "00000") & Format(Convert.ToInt32(sParts(1)), "00000") & Format(Convert.ToInt32(sParts(2)), "00000"))
    End Function

    ''' <summary>
    ''' Default batch with OrderLink.Separate.
    ''' </summary>
    Public Function GetOrderSubmission() As OrderSubmissionBatch
        Return GetOrderSubmission(T4.OrderLink.Separate)
    End Function

    Public Function GetOrderSubmission(penOrderLink As T4.OrderLink) As OrderSubmissionBatch
        Return New OrderSubmissionBatch(Me, penOrderLink)
    End Function

    Public Function GetOrderRevision() As OrderRevisionBatch
        Return New OrderRevisionBatch(Me)
    End Function

    Public Function GetOrderPull() As OrderPullBatch
        Return New OrderPullBatch(Me)
    End Function

    ''' <summary>
    ''' Each SubmitOrder overload builds a one-order batch, sends it at once and returns the first
    ''' order from Send. Exceptions from Add or Send reach the caller, and First throws if Send
    ''' returns no orders.
    ''' </summary>
    Public Function SubmitOrder(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, piVolume As Integer, poLimitPrice As Decimal?) As Order
        Dim oSubmission As OrderSubmissionBatch = GetOrderSubmission()
        oSubmission.Add(poAccount, poMarket, penBuySell, penPriceType, piVolume, poLimitPrice)
        Return oSubmission.Send().First()
    End Function

    Public Function SubmitOrder(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String) As Order
        Dim oSubmission As OrderSubmissionBatch = GetOrderSubmission()
        oSubmission.Add(poAccount, poMarket, penBuySell, penPriceType, piVolume, poLimitPrice, poStopPrice, psTag)
        Return oSubmission.Send().First()
    End Function

    ' With a time type, but no trail or activation (the form 001 calls).
    Public Function SubmitOrder(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer,
                                poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String) As Order
        ' Fills in no trail price, ActivationType.None and no activation data.
        Return SubmitOrder(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag, Nothing, ActivationType.None, Nothing)
    End Function

    Public Function SubmitOrder(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer,
                                poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String, poTrailPrice As Decimal?, penActivationType As ActivationType, poActivationData As ActivationData) As Order
        Dim oSubmission As OrderSubmissionBatch = GetOrderSubmission()
        oSubmission.Add(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag, poTrailPrice, penActivationType, poActivationData)
        Return oSubmission.Send().First()
    End Function

    Public Function SubmitOrder(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer,
                                poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String, poTrailPrice As Decimal?, penActivationType As ActivationType, poActivationData As ActivationData,
                                piMaxShow As Integer, piMaxVolume As Integer) As Order
        Dim oSubmission As OrderSubmissionBatch = GetOrderSubmission()
        oSubmission.Add(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag, poTrailPrice, penActivationType, poActivationData, piMaxShow, piMaxVolume)
        Return oSubmission.Send().First()
    End Function

    Public Function SubmitOrder(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer,
                                poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String, poTrailPrice As Decimal?, penActivationType As ActivationType, poActivationData As ActivationData,
                                piMaxShow As Integer, piMaxVolume As Integer, poUser As User, pbManualOrderIndicator As Boolean) As Order
        ' Passes True for the primary-user flag; the next overload lets the caller choose it.
        Dim oSubmission As OrderSubmissionBatch = GetOrderSubmission()
        oSubmission.Add(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag, poTrailPrice, penActivationType, poActivationData, piMaxShow,
                        piMaxVolume, poUser, pbManualOrderIndicator, True)
        Return oSubmission.Send().First()
    End Function

    Public Function SubmitOrder(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer,
                                poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String, poTrailPrice As Decimal?, penActivationType As ActivationType, poActivationData As ActivationData,
                                piMaxShow As Integer, piMaxVolume As Integer, poUser As User, pbManualOrderIndicator As Boolean, pbPrimaryUser As Boolean) As Order
        Dim oSubmission As OrderSubmissionBatch = GetOrderSubmission()
        oSubmission.Add(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag, poTrailPrice, penActivationType, poActivationData, piMaxShow,
                        piMaxVolume, poUser, pbManualOrderIndicator, pbPrimaryUser)
        Return oSubmission.Send().First()
    End Function

    ''' <summary>
    ''' Each ReviseOrder overload wraps one revision in a batch and sends it immediately; nothing is
    ''' returned.
    ''' </summary>
    Public Sub ReviseOrder(poOrder As Order, piVolume As Integer, poLimitPrice As Decimal?)
        Dim oRevision As OrderRevisionBatch = GetOrderRevision()
        oRevision.Add(poOrder, piVolume, poLimitPrice)
        oRevision.Send()
    End Sub

    Public Sub ReviseOrder(poOrder As Order, piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?)
        Dim oRevision As OrderRevisionBatch = GetOrderRevision()
        oRevision.Add(poOrder, piVolume, poLimitPrice, poStopPrice)
        oRevision.Send()
    End Sub

    Public Sub ReviseOrder(poOrder As Order, piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, poTrailPrice As Decimal?, poActivationData As ActivationData, piMaxShow As Integer,
                           poUser As User, pbManualOrderIndicator As Boolean)
        Dim oRevision As OrderRevisionBatch = GetOrderRevision()
        oRevision.Add(poOrder, piVolume, poLimitPrice, poStopPrice, poTrailPrice, poActivationData, piMaxShow, poUser, pbManualOrderIndicator)
        oRevision.Send()
    End Sub

    ''' <summary>
    ''' Pulls one order through a single-item batch, sent immediately.
    ''' </summary>
    Public Sub PullOrder(poOrder As Order)
        Dim oPull As OrderPullBatch = GetOrderPull()
        oPull.Add(poOrder)
        oPull.Send()
    End Sub

    ''' <summary>
    ''' Same as above, but records the acting user and the manual-order flag.
    ''' </summary>
    Public Sub PullOrder(poOrder As Order, poUser As User, pbManualOrderIndicator As Boolean)
        Dim oPull As OrderPullBatch = GetOrderPull()
        oPull.Add(poOrder, poUser, pbManualOrderIndicator)
        oPull.Send()
    End Sub

End Class
