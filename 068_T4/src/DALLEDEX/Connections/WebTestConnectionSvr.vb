' Checks a web address on a timer instead of accepting connections. OnListen starts a
' System.Threading.Timer. Each tick fetches the configured HostAddress with a unique query stamp,
' reads the whole body into memory, and traces whether the reply looks like a valid HTTP answer.
' OnStopListening disposes the timer, and IsListening reports whether a timer exists. The
' certificate callback installed before each request decides which server certificates are
' accepted.
Imports T4.Connections
Imports System.Net
Imports System.IO
Imports T4.Message

Namespace T4.Connections
Public Class WebTestConnectionSvr
    Inherits ConnectionSvr

    Private moTimer As System.Threading.Timer

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)

        MyBase.New(poConfig)

    End Sub

    Protected Overrides Function OnListen() As Boolean
        ' The first check runs 10 ms after listening starts, then every Timer milliseconds. CInt
        ' throws if the Timer setting is not numeric.
        moTimer = New System.Threading.Timer(AddressOf OnTimer, Nothing, 10, CInt(Me.Config("Timer")))
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread. If the period is shorter than a slow request, which can take
    ''' up to the 10 second timeout, two checks can run at once.
    ''' </summary>
    Private Sub OnTimer(state As Object)
        Dim sURL As String = Me.Config("HostAddress")
        Try
            ' Nothing here means GetWebServerData failed before it created its buffer, and that
            ' case is traced as an empty result.
            Dim moMS As System.IO.MemoryStream = GetWebServerData(sURL)
            If moMS IsNot Nothing Then
                Dim sData As String = New StreamReader(moMS).ReadToEnd.Trim
                If ValidateHTTP(sData) Then
                    Trace.WriteLine(String.Format("WebTestConnectionSvr::OnTimer [{0}] Request succeeded, Bytes received: {1}", sURL, sData.Length), gcsCatagory)
                Else
                    Trace.WriteLine(String.Format("WebTestConnectionSvr::OnTimer [{0}] Request Failed: [{1}]", sURL, sData), gcsErrorCatagory)
                End If
            Else
                Trace.WriteLine(String.Format("WebTestConnectionSvr::OnTimer [{0}] returned nothing", sURL), gcsCatagory)
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("WebTestConnectionSvr::OnTimer [{0}] Error: {1}", sURL, ex.ToString), gcsErrorCatagory)
        End Try
    End Sub

    Protected Overrides Sub OnStopListening()
        Trace.WriteLine("WebTestConnectionSvr::OnStopListening", gcsCatagory)
        If moTimer IsNot Nothing Then
            moTimer.Dispose()
            moTimer = Nothing
        End If
    End Sub

    Public Overrides ReadOnly Property IsListening As Boolean
        Get
            Return moTimer IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Accepts the status text 200 or 302. Any other value, including the 0 returned for
    ''' unparseable text, passes only if the text contains an opening or closing html tag in any
    ''' letter case.
    ''' </summary>
    Private Function ValidateHTTP(ByVal Data As String) As Boolean

        Select Case GetHTTPCode(Data)
            Case "200"
                Return True
            Case "302" ' moved temporarily
                Return True
            Case Else
                Return ((InStr(Data, "<html>", CompareMethod.Text) > 0) OrElse (InStr(Data, "</html>", CompareMethod.Text) > 0))
        End Select

    End Function

    ' Get the 3 digit HTTP code out of response
    Private Function GetHTTPCode(ByVal Data As String) As String

        Dim iPos As Integer

        ' Returns the text between the first and second spaces of whatever it is given, here the
        ' response body. For "HTTP/1.1 200 OK", the first space is at position 9, the remainder is
        ' "200 OK", and the result is "200". Text with fewer than two spaces gives "0".
        iPos = InStr(Data, " ")
        If iPos = 0 Then Return "0"

        ' Get the 3 digits
        Dim sTemp As String
        sTemp = Mid(Data, iPos + 1)
        iPos = InStr(sTemp, " ")
        If iPos = 0 Then Return "0"
        Return Mid(sTemp, 1, iPos - 1)

    End Function

    ' Get data from a webserver via URL
    Private Function GetWebServerData(ByVal psURL As String) As System.IO.MemoryStream

        Dim moWResponse As WebResponse = Nothing
        Dim moRStream As Stream = Nothing
        Dim moMS As MemoryStream = Nothing

        Try
            ' ensure it looks correct
            If psURL.Contains("?") Then
                ' The dt tick stamp makes each URL unique, so caches cannot answer the check. For
                ' example, "page?a=1" becomes "page?a=1&dt=" followed by the ticks.
                psURL = psURL + "&"
            Else
                psURL = psURL + "?"
            End If
            ' Add 'fresh' stamp
            psURL = psURL + String.Format("dt={0}", HighResolutionDateTime.Now.Ticks)

            Trace.WriteLine("WebTestConnectionSvr::GetWebServerData URL: [" & psURL & "]", gcsCatagory)
            ' global handler for certificates
            ServicePointManager.ServerCertificateValidationCallback = AddressOf ServerCertificateValidationCallback

            ' The certificate callback was set process-wide just above, so it applies to every
            ' HTTPS request in the application domain from here on, not only this one.
            Dim moWRequest As WebRequest = WebRequest.Create(psURL)
            moWRequest.Timeout = 10000 '10 seconds
            moWResponse = moWRequest.GetResponse()
            moRStream = moWResponse.GetResponseStream

            ' now extract all the data from the Response into memory
            Dim iRead As Integer
            Dim iRecvBuffSize As Integer = 10240 '10k

            ' VB array bounds are inclusive, so this array holds 10241 bytes while each Read asks
            ' for at most 10240.
            Dim recvBuff(iRecvBuffSize) As Byte

            moMS = New MemoryStream()

            ' Copies chunks until Read returns 0, which marks the end of the body.
            While True
                iRead = moRStream.Read(recvBuff, 0, iRecvBuffSize)
                If iRead > 0 Then
                    Trace.WriteLine(String.Format("WebTestConnectionSvr::GetWebServerData Read [{0}], url: {1}", iRead, psURL), gcsCatagory)
                    moMS.Write(recvBuff, 0, iRead)
                Else
                    Exit While
                End If
            End While
            ' Rewinds the stream so the StreamReader in OnTimer starts at the first byte.
            moMS.Seek(0, 0)
        Catch ex As Exception
            Trace.WriteLine("WebTestConnectionSvr::GetWebServerData [" & psURL & "] Error: " & ex.ToString, gcsErrorCatagory)
        Finally
            ' Close failures are swallowed so they cannot replace the returned stream or an error
            ' already traced.
            If moRStream IsNot Nothing Then
                Try
                    moRStream.Close()
                Catch ex As Exception
                End Try
            End If
            If moWResponse IsNot Nothing Then
                Try
                    moWResponse.Close()
                Catch ex As Exception
                End Try
            End If
        End Try

        Return moMS

    End Function

    ''' <summary>
    ''' Accepts any certificate without policy errors. With errors, it accepts only subjects that
    ''' start with one of the listed CN prefixes or match one of the listed Like patterns; otherwise
    ''' it traces the certificate and rejects it.
    ''' </summary>
    Private Function ServerCertificateValidationCallback(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Select Case sslPolicyErrors
            Case Net.Security.SslPolicyErrors.None
                Trace.WriteLine("WebTestConnectionSvr::ServerCertificateValidationCallback Received Certificate: " & certificate.Subject & ", " & certificate.Issuer, gcsCatagory)
                Return True
            Case Else
                Trace.WriteLine("WebTestConnectionSvr::ServerCertificateValidationCallback  PolicyErrors: " & sslPolicyErrors.ToString & vbCrLf & "Received Certificate: " & certificate.ToString(True), gcsCatagory)
                If certificate.Subject.StartsWith("CN=*.tradeportal.example,") OrElse certificate.Subject.StartsWith("CN=*.sim.tradeportal.example,") OrElse _
                   certificate.Subject Like "*.tradeportal.example" OrElse certificate.Subject Like "*.sim.tradeportal.example" Then
                    Return True
                ElseIf certificate.Subject.StartsWith("CN=live.brokerdesk.example,") OrElse certificate.Subject.StartsWith("CN=sim.brokerdesk.example,") OrElse _
                  certificate.Subject Like "live.brokerdesk.example" OrElse certificate.Subject Like "sim.brokerdesk.example" Then
                    Return True
                End If
                Trace.WriteLine("WebTestConnectionSvr::ServerCertificateValidationCallback  Rejected Certificate. PolicyErrors: " & sslPolicyErrors.ToString & vbCrLf & "Received Certificate: " & certificate.ToString(True), gcsCatagory)
                Return False
        End Select
    End Function
End Class

End Namespace
