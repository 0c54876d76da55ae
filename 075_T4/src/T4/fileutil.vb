' Removes aged files matching a wildcard in one directory on a background thread, and reports a
' drive's free space through WMI. The public DeleteOldFiles packs its arguments into a DeleteItem
' and queues the private overload on the thread pool, so the caller returns at once and never sees
' the worker's exceptions. The worker runs only when TryEnterLock succeeds for a key built from
' the path and the filter, and it releases that key in Finally. While free space, as returned by
' GetDiskSpace, stays at or below the threshold, each pass lowers the age cutoff by one day.
Imports System.Management

Namespace T4
    Public Class FileUtil

        '*************************************************************
        Private Class DeleteItem
            Public ReadOnly Path As String
            Public ReadOnly Filter As String
            Public ReadOnly KeepOldFilesMinDays As Integer
            Public ReadOnly KeepOldFilesMaxDays As Integer
            ''' <summary>
            ''' Bytes, the same unit GetDiskSpace returns.
            ''' </summary>
            Public ReadOnly MinFreeDiskSpace As Decimal

            Public Sub New(psPath As String, psFilter As String, piKeepOldFilesMinDays As Integer,
                   piKeepOldFilesMaxDays As Integer, pdecMinFreeDiskSpace As Decimal)
                Path = psPath
                Filter = psFilter
                KeepOldFilesMinDays = piKeepOldFilesMinDays
                KeepOldFilesMaxDays = piKeepOldFilesMaxDays
                MinFreeDiskSpace = pdecMinFreeDiskSpace
            End Sub
        End Class

        '*************************************************************
        Public Shared Sub DeleteOldFiles(psPath As String, psFilter As String, piKeepOldFilesMinDays As Integer,
            Optional piKeepOldFilesMaxDays As Integer = 7, Optional pdecMinFreeDiskSpace As Decimal = 2000000000)
            ' Defaults are a 7-day maximum age and 2,000,000,000 bytes of required free space.
            Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf DeleteOldFiles),
                New DeleteItem(psPath, psFilter, piKeepOldFilesMinDays, piKeepOldFilesMaxDays, pdecMinFreeDiskSpace))
        End Sub

        '*************************************************************
        'Delete old trace files
        Private Shared Sub DeleteOldFiles(state As Object)
            ' A Static local in a Shared method is created once and shared by every call on every
            ' thread.
            Static SyncController As New SyncController("FileUtil::DeleteOldFiles")
            Dim oDeleteItem As DeleteItem
            Dim sLockKey As String

            oDeleteItem = DirectCast(state, DeleteItem)

            ' For example, path C:\Logs with filter *.log gives the key C:\Logs\*.log.
            sLockKey = String.Format("{0}\{1}", oDeleteItem.Path, oDeleteItem.Filter)

            If SyncController.TryEnterLock(sLockKey) Then
                Try
                    'Always delete files older than KeepOldFilesMaxDays,
                    '   but if free disk space is low, keep deleting
                    '   newer files down to KeepOldFilesMinDays
                    For iRun As Int32 = oDeleteItem.KeepOldFilesMaxDays To oDeleteItem.KeepOldFilesMinDays Step -1
                        ' Ages run from the maximum down to the minimum; with max 7 and min 2, the
                        ' first pass deletes files older than 7 days, and each low-space pass
                        ' moves the cutoff one day newer, stopping after 2 days. If min exceeds
                        ' max, no pass runs.
                        Dim dtCutOff As DateTime = HighResolutionDateTime.Now.AddDays(-iRun)
                        ' The directory is listed again on each pass, so files deleted earlier are
                        ' not retried.
                        For Each sFile As String In IO.Directory.GetFiles(oDeleteItem.Path, oDeleteItem.Filter)
                            Dim dtFileDate As DateTime = IO.File.GetLastWriteTime(sFile)
                            If (dtFileDate < dtCutOff) Then
                                ' Files written within the last hour are always kept, even when
                                ' the day cutoff is zero or negative.
                                If dtFileDate < HighResolutionDateTime.Now.AddHours(-1) Then
                                    'Delete file
                                    Try
                                        ' A file that fails to delete is traced and skipped, so
                                        ' the remaining files are still processed.
                                        IO.File.Delete(sFile)
                                    Catch ex As Exception
                                        Trace.WriteLine(String.Format("FileUtil::DeleteOldFiles Error deleting old trace file {0}, {1:o}: {2}",
                                                                               sFile, dtFileDate, ex.ToString))
                                    End Try
                                End If
                            End If
                        Next

                        Dim decFreeDiskSpace As Decimal = GetDiskSpace(oDeleteItem.Path)

                        ' Negative values are GetDiskSpace error codes; in that case no Exit For
                        ' is taken, so deletion continues down to the minimum age.
                        If decFreeDiskSpace >= 0 Then
                            If decFreeDiskSpace <= oDeleteItem.MinFreeDiskSpace Then
                                'Disk is too full, delete additional old files
                                Trace.WriteLine(String.Format("FileUtil::DeleteOldFiles Current Free Disk Space: {0:#,###,##0}mb",
                                                (decFreeDiskSpace / (1000 * 1000))), "Error")
                            Else
                                Exit For 'Exit if no free disk space issue
                            End If
                        Else
                            Trace.WriteLine("FileUtil::DeleteOldFiles Unable to determine free disk space")
                        End If

                    Next

                Catch ex As Exception
                    Trace.WriteLine(String.Format("FileUtil::DeleteOldFiles Error deleting old trace files {0}: {1}",
                            oDeleteItem.Path, ex.ToString))
                Finally
                    ' Runs even when a pass throws, so the key is always released.
                    SyncController.ExitLock(sLockKey)
                End Try
            End If

        End Sub

        '*************************************************************
        Public Shared Function GetDiskSpace(psDisk As String) As Decimal
            Try
                ' Only a drive-letter prefix can match a WMI disk Name; for example c:\logs
                ' becomes C:, while a UNC path matches nothing and returns -2.
                Dim sDisk As String = UCase(Left(psDisk, 2))
                Using oLogical As New ManagementClass("Win32_LogicalDisk")
                    Using oInstances As ManagementObjectCollection = oLogical.GetInstances
                        For Each oDisk As ManagementObject In oInstances
                            Using oDisk

                                If CStr(oDisk("Name")) = sDisk Then
                                    ' WMI reports FreeSpace as UInt64; converting it through its
                                    ' string form yields a Decimal byte count.
                                    Dim decSpace As Decimal = CType(CType(oDisk("FreeSpace"), UInt64).ToString, Decimal)
                                    Return decSpace
                                End If

                            End Using
                        Next
                    End Using
                End Using
                Trace.WriteLine(String.Format("FileUtil::GetDiskSpace Drive not found: {0}", psDisk), "Error")
                ' -2 means no logical disk matched and -1 means the query threw; DeleteOldFiles
                ' treats any negative value as unknown.
                Return -2
            Catch ex As Exception
                Trace.WriteLine(String.Format("FileUtil::GetDiskSpace Error: {0}", ex.ToString), "Error")
            End Try

            ' Error
            Return -1
        End Function

    End Class
End Namespace
