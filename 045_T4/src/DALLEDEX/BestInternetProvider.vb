' Keeps a shared list of two internet providers, and each provider starts an asynchronous ICMP
' ping to its host when it is created. GetInternetProviderList uses those round-trip times to
' decide whether to return the providers ordered by ping. The shared constructor builds the list
' on first use of the class, so pings still in flight leave a provider at Long.MaxValue. Each
' provider resolves web server URLs per APIServerType, and a T4ServerURL setting overrides both
' the ping host and every GetServerURL result.
Imports System.Net.NetworkInformation


Namespace T4
Public Class BestInternetProvider
    ''' <summary>
    ''' Filled only by the shared constructor. Callers receive copies, never this list.
    ''' </summary>
    Private Shared moInternetProviders As List(Of InternetProvider) = New List(Of InternetProvider)

    ''' <summary>
    ''' The application setting "T4ServerURL" (e.g. http://127.0.0.1:5000), or else the environment
    ''' variable of that name, when given, points the providers' pings at its host and every server
    ''' list request at it.
    ''' </summary>
    Private Shared ReadOnly Property ServerURLSetting As String
        Get
            Dim lsURL As String = Configuration.ConfigurationManager.AppSettings("T4ServerURL")
            If String.IsNullOrEmpty(lsURL) Then lsURL = Environment.GetEnvironmentVariable("T4ServerURL")
            Return lsURL
        End Get
    End Property

    Shared Sub New()
        Trace.WriteLine("BestInternetProvider::New")
        Try
            Dim lsPingHost As String = Nothing
            ' A malformed T4ServerURL makes the Uri constructor throw, and the Catch then leaves
            ' the list without any provider.
            If Not String.IsNullOrEmpty(ServerURLSetting) Then lsPingHost = New Uri(ServerURLSetting).Host
            Dim loIP = New InternetProvider("Internap", If(lsPingHost, "isp-a.trading.example"))
            loIP.AddServerURL(APIServerType.Live, "https://www.trading.example")
            loIP.AddServerURL(APIServerType.Simulator, "https://admin.sim.trading.example")
            moInternetProviders.Add(loIP)

            loIP = New InternetProvider("Level3", If(lsPingHost, "isp-b.trading.example"))
            loIP.AddServerURL(APIServerType.Live, "https://www1.trading.example")
            loIP.AddServerURL(APIServerType.Simulator, "https://sim2.trading.example")
            moInternetProviders.Add(loIP)
        Catch ex As Exception
            Trace.WriteLine(String.Format("BestInternetProvider::New Error: {0}", ex.ToString), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' The empty body still makes the runtime run the shared constructor first, so calling Init
    ''' early starts the pings before the list is needed.
    ''' </summary>
    Public Shared Sub Init()

    End Sub

    Public Shared Function GetInternetProviderList(ByVal pbIncludeDefault As Boolean) As List(Of InternetProvider)
        Trace.WriteLine(String.Format("BestInternetProvider::GetInternetProviderList List: {0}", String.Join(", ", moInternetProviders)))
        Dim lbHaveSomePings = False
        For Each loIP As InternetProvider In moInternetProviders
            ' Only measured pings strictly between 100 and 100000 ms count. An unanswered ping
            ' stays at Long.MaxValue and a fast one (100 ms or less) does not count. Example:
            ' pings of 40 and 60 ms leave the flag False.
            If (loIP.Ping > 100 AndAlso loIP.Ping < 100000) Then
                lbHaveSomePings = True
            End If
        Next
        If (lbHaveSomePings = True) Then
            ' The list is copied before sorting so the shared list keeps its defined order.
            ' CompareTo orders by ascending ping, so a provider still at Long.MaxValue sorts last.
            Dim loTemp = New List(Of InternetProvider)(moInternetProviders)
            loTemp.Sort()
            Trace.WriteLine(String.Format("BestInternetProvider::GetInternetProviderList Returning: {0}", String.Join(", ", loTemp)))
            Return loTemp
        ElseIf (pbIncludeDefault = True) Then
            Trace.WriteLine("BestInternetProvider::GetInternetProviderList None are slow")
            Return New List(Of InternetProvider)(moInternetProviders) 'since they are not sorted they are in defined order so Internap will be first
        Else
            Trace.WriteLine("BestInternetProvider::GetInternetProviderList None are slow")
            Return New List(Of InternetProvider)
        End If
    End Function

    Public Shared Function GetPing(ByVal psName As String) As Long
        ' Names are stored lowercased, so the lookup ignores case. An unknown name returns -1.
        Dim lsName = psName.ToLower
        For Each loIP As InternetProvider In moInternetProviders
            If (loIP.Name = lsName) Then
                Return loIP.Ping
            End If
        Next

        Return -1
    End Function

    Public Class InternetProvider
        Implements IComparable(Of InternetProvider)

        Public ReadOnly Name As String
        Private ReadOnly URL As String
        ''' <summary>
        ''' Long.MaxValue means no successful reply yet. Only a successful ping reply overwrites it.
        ''' </summary>
        Private mlPing As Long = Long.MaxValue
        Private msStatus As String = "Pending"
        Private moServerURLs As New Dictionary(Of APIServerType, String)


        Public ReadOnly Property Ping As Long
            Get
                Return mlPing
            End Get
        End Property

        Friend Sub New(ByVal psName As String, ByVal psURL As String)
            Name = psName.ToLower
            URL = psURL
            ' The ping is only started here, and its result arrives later through
            ' PingCompletedCallback.
            SendPing()
        End Sub

        Friend Sub AddServerURL(ByVal penServerType As APIServerType, ByVal psServerURL As String)
            ' A second call for the same server type replaces the earlier URL.
            moServerURLs(penServerType) = psServerURL
        End Sub

        Public Function GetServerURL(ByVal penServerType As APIServerType) As String
            Dim lsHostURL = ""
            ' A configured T4ServerURL wins for every server type and every provider.
            If Not String.IsNullOrEmpty(ServerURLSetting) Then Return ServerURLSetting
            If (moServerURLs.TryGetValue(penServerType, lsHostURL)) Then 'If we havea specific URL for this provider
                Return lsHostURL                                         'then use it
            Else
                ' Used when this provider has no URL for the type. Live and any value not listed
                ' fall to Case Else.
                Select Case penServerType
                    Case APIServerType.Simulator
                        Return "https://sim2.trading.example"

                    Case APIServerType.Test
                        Return "https://www-test.trading.example"

                    Case APIServerType.Mirror
                        Return "https://www-mirror.trading.example"

                    Case APIServerType.T500
                        Return "https://web.partner.example"

                    Case APIServerType.T500Test
                        Return "https://partnertest.trading.example"

                    Case APIServerType.T500QA
                        Return "https://qa-web.partner.example"

                    Case Else
                        Return "https://www.trading.example"
                End Select
            End If

        End Function

        ''' <summary>
        ''' Depends only on the server type. It ignores both the provider and T4ServerURL.
        ''' </summary>
        Public Function GetAPIBaseURL(ByVal penServerType As APIServerType) As String
            Select Case penServerType
                Case APIServerType.Simulator
                    Return "https://api-sim.trading.example"
                Case APIServerType.Test
                    Return "https://api-test.trading.example"
                Case APIServerType.Mirror
                    Return "https://api-mirror.trading.example"
                Case APIServerType.T500
                    Return "https://api.partner.example"
                Case APIServerType.T500Test
                    Return "https://api-test.partner.example"
                Case APIServerType.T500QA
                    Return "https://api-qa.partner.example"
                Case Else
                    Return "https://api.trading.example"
            End Select
        End Function

        Private Sub SendPing()
            Dim loPing As System.Net.NetworkInformation.Ping = New System.Net.NetworkInformation.Ping
            AddHandler loPing.PingCompleted, AddressOf PingCompletedCallback

            Dim data As String = "aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa"
            Dim loBuffer() As Byte = Text.Encoding.ASCII.GetBytes(data)
            Dim liTimeout As Integer = 10000
            ' TTL 64 with the don't-fragment flag set. Together with the 32-byte payload and
            ' 10-second timeout, these are the send options.
            Dim loOptions As New PingOptions(64, True)

            loPing.SendAsync(URL, liTimeout, loBuffer, loOptions, Nothing)
        End Sub

        Private Sub PingCompletedCallback(ByVal sender As Object, ByVal e As System.Net.NetworkInformation.PingCompletedEventArgs)
            If e.Cancelled Then
                msStatus = "Cancelled"
            ElseIf Not e.Error Is Nothing Then
                msStatus = e.Error.Message
            Else
                Dim lo As PingReply = e.Reply

                ' On cancellation, an error or a non-success status, only msStatus changes, so
                ' mlPing keeps its previous value.
                If (lo.Status = System.Net.NetworkInformation.IPStatus.Success) Then
                    mlPing = lo.RoundtripTime
                    msStatus = "Complete"
                Else
                    msStatus = lo.Status.ToString
                End If
            End If

            Trace.WriteLine(String.Format("BestInternetProvider::InternetProvider::PingCompletedCallback [{0}] Ping: {1:#,###,##0}ms, Status: {2}", Name, mlPing, msStatus))
        End Sub

        ''' <summary>
        ''' Used by the trace lines in GetInternetProviderList. Example: "level3: Complete 85ms".
        ''' </summary>
        Public Overloads Overrides Function ToString() As String
            Return String.Format("{0}: {1} {2:#,###,##0}ms", Name, msStatus, mlPing)
        End Function

        Public Function CompareTo(ByVal other As InternetProvider) As Integer Implements IComparable(Of InternetProvider).CompareTo
            Return mlPing.CompareTo(other.mlPing)
        End Function
    End Class
End Class
End Namespace
