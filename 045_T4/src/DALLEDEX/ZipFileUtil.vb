' Reports whether a path names an existing file that opens as a readable zip archive; a missing
' file or any failure to open gives False.
Imports System.IO
Imports System.IO.Compression

Namespace T4
Public Class ZipFileUtil

  Public Shared Function IsZipFile(ByVal psFilePath As String) As Boolean
    If Not File.Exists(psFilePath) Then Return False
    Try
      Using oZip As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.Open(psFilePath, System.IO.Compression.ZipArchiveMode.Read)
        Return True
      End Using
    Catch ex As Exception
    End Try
    Return False
  End Function

End Class
End Namespace
