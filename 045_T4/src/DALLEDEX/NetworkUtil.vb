' Computes two process-wide values once, in the shared constructor, before either field is first
' read. MachineName prefers T4_MACHINE_NAME, then T4ServiceName, then the DNS host name, and is
' upper-cased.
Namespace T4
Public Class NetworkUtil
    Public Shared ReadOnly MachineName As String
    Public Shared ReadOnly TempPath As String

    Shared Sub New()
        Dim value = Environment.GetEnvironmentVariable("T4ServiceName")
        Dim hostname = Net.Dns.GetHostName()
        MachineName = If(If(Environment.GetEnvironmentVariable("T4_MACHINE_NAME"), value), hostname).ToUpper()

        ' If the configured TempPath is missing, or cannot be created (which is traced), the
        ' system temp folder is used instead.
        TempPath = Configuration.ConfigurationManager.AppSettings("TempPath")
        If Not String.IsNullOrWhiteSpace(TempPath) Then
            Try
                If Not (IO.Directory.Exists(TempPath)) Then
                    IO.Directory.CreateDirectory(TempPath)
                End If
            Catch e As Exception
                Tracing.ErrorTrace($"NetworkUtil::New Error creating TempPath [{TempPath}], Error: {e.ToString}")
                TempPath = ""
            End Try
        End If
        If String.IsNullOrWhiteSpace(TempPath) Then
            TempPath = IO.Path.GetTempPath()
        End If

    End Sub

End Class
End Namespace
