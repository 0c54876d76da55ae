' Detects the platform and converts path separators between Windows and Linux as plain strings,
' without touching the file system.
Imports System.Runtime.InteropServices

Namespace T4
Public Module OSUtil
    Public Function IsWindows() As Boolean
        Return RuntimeInformation.IsOSPlatform(OSPlatform.Windows)
    End Function
    Public Function IsWindowsPath(psPath As String) As Boolean
        Return psPath.Contains("\"c) OrElse psPath.Contains(":"c)
    End Function

    ''' <summary>
    ''' A path holding a backslash or colon gains a leading slash, so "C:\data" becomes "/C:/data".
    ''' </summary>
    Public Function ToLinuxPath(psPath As String) As String
        If IsWindowsPath(psPath) Then
            psPath = "/" & psPath
        End If

        Return psPath.Replace("\\", "/").Replace("\"c, "/"c)
    End Function

    Public Function ToWindowsPath(psPath As String) As String
        Return psPath.Replace("/"c, "\"c)
    End Function
End Module
End Namespace
