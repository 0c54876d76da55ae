' Compresses and decompresses byte arrays with zlib's one-shot compress and uncompress functions,
' called through P/Invoke into the native zlib1 library. Each public method sizes an output buffer
' from the caller's expected length, lets zlib write into it and report the real length through
' destLen, then trims the buffer to that length. On any failure the exception is written to the
' trace and the method returns Nothing.
Imports System.Runtime.InteropServices

Namespace T4
Public Class ZipUtil
    ''' <summary>
    ''' These mirror zlib's integer return codes, so results can be compared and named in error
    ''' messages.
    ''' </summary>
    Private Enum zlibStatus
        OK = 0
        StreamEnd = 1
        NeedDict = 2
        ErrNo = -1
        StreamError = -2
        DataError = -3
        MemError = -4
        BufError = -5
        VersionError = -6
    End Enum

    <DllImport("zlib1",
    CharSet:=CharSet.Ansi,
    EntryPoint:="compress",
    ExactSpelling:=True,
    SetLastError:=True)>
    Private Shared Function Compress(ByVal Dest() As Byte, ByRef destLen As Int32, ByVal Src() As Byte, ByVal srcLen As Int32) As Int32
    End Function

    <DllImport("zlib1",
    CharSet:=CharSet.Ansi,
    EntryPoint:="uncompress",
    ExactSpelling:=True,
    SetLastError:=True)>
    Private Shared Function Uncompress(ByVal Dest() As Byte, ByRef destLen As Int32, ByVal Src() As Byte, ByVal srcLen As Int32) As Int32
    End Function

    ''' <summary>
    ''' The buffer is piDestLen plus the larger of 1000 and a tenth of piDestLen, so the default of
    ''' 8000 gives 9000 bytes and 100000 gives 110000. destLen goes in as that capacity and comes
    ''' back as the number of bytes written; output that does not fit returns BufError, and the
    ''' method then returns Nothing.
    ''' </summary>
    Public Shared Function UncompressBytes(ByVal pbSrc() As Byte, Optional piDestLen As Integer = 8000, Optional pbIgnoreDataErrors As Boolean = False) As Byte()
        Try
            Dim liDestLen As Int32 = piDestLen + Math.Max(1000, CInt(piDestLen / 10))     'expand the dest buffer
            Dim lbDest(liDestLen - 1) As Byte
            Dim retval As zlibStatus = Uncompress(lbDest, liDestLen, pbSrc, pbSrc.Length)
            ' When pbIgnoreDataErrors is True, a DataError result is also accepted, and the buffer
            ' is trimmed to the length zlib reported.
            If retval = zlibStatus.OK Or (pbIgnoreDataErrors And retval = zlibStatus.DataError) Then
                ReDim Preserve lbDest(liDestLen - 1)
                Return lbDest
            Else
                Throw New Exception("zlib::uncompress returned " & retval.ToString())
            End If
        Catch ex As Exception
            Trace.WriteLine("ZibUtil::UncompressBytes Error: " & ex.ToString())
        End Try
    End Function

    ''' <summary>
    ''' piDestLen is not derived from pbSrc, so a source larger than the buffer that does not
    ''' compress well fails with BufError; pass a length at least as large as the source.
    ''' </summary>
    Public Shared Function CompressBytes(ByVal pbSrc() As Byte, Optional piDestLen As Integer = 8000) As Byte()
        Try
            Dim liDestLen As Int32 = piDestLen + Math.Max(1000, CInt(piDestLen / 10))     'expand the dest buffer
            Dim lbDest(liDestLen - 1) As Byte
            Dim retval As zlibStatus = Compress(lbDest, liDestLen, pbSrc, pbSrc.Length)
            If retval = zlibStatus.OK Then
                ReDim Preserve lbDest(liDestLen - 1)
                Return lbDest
            Else
                Throw New Exception("zlib::compress returned " & retval.ToString())
            End If
        Catch ex As Exception
            Trace.WriteLine("ZibUtil::CompressBytes Error: " & ex.ToString())
        End Try
    End Function
End Class
End Namespace
