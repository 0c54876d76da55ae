' Compresses and decompresses byte arrays in zlib format by streaming them through ZLibStream over
' memory streams. Failures are logged through Tracing.ErrorTrace and give an empty array, except
' that corrupt input to UncompressBytes rethrows InvalidDataException unless pbIgnoreDataErrors is
' True.
Imports System.IO
Imports System.IO.Compression

Namespace T4
Public Class ZipUtil

  Public Shared Function UncompressBytes(ByVal pbSrc() As Byte, Optional piDestLen As Integer = 8000, Optional pbIgnoreDataErrors As Boolean = False) As Byte()
    Try
      Using ms As New MemoryStream(pbSrc)
        Using oZlib As New ZLibStream(ms, CompressionMode.Decompress)
          Using dms As New MemoryStream()
            oZlib.CopyTo(dms)
            Return dms.ToArray
          End Using
        End Using
      End Using
    Catch ex As Exception
      Tracing.ErrorTrace(String.Format("ZipUtil.UncompressBytes(), Error: {0}", ex))
      If Not pbIgnoreDataErrors AndAlso TypeOf ex Is InvalidDataException Then Throw
      ' Any other failure gives an empty array, the same result as empty decompressed content.
      Return {}
    End Try
  End Function

  Public Shared Function CompressBytes(ByVal pbSrc() As Byte, Optional piDestLen As Integer = 8000) As Byte()
    Try
      Using ms As New MemoryStream()
        Using oZlib As New ZLibStream(ms, CompressionMode.Compress)
          oZlib.Write(pbSrc, 0, pbSrc.Length)
        End Using
        ' ToArray is called only after the ZLibStream is disposed, because disposing writes the
        ' final block and checksum; MemoryStream.ToArray still works after the stream is closed.
        Return ms.ToArray
      End Using
    Catch ex As Exception
      Tracing.ErrorTrace(String.Format("ZipUtil.CompressBytes(), Error: {0}", ex))
      Return {}
    End Try
  End Function
End Class
End Namespace
