Imports System.IO
Imports System.Threading
Imports System.Management

Namespace T4
Public Class FileUtil
    ''' <summary>
    ''' Holds a copy of the arguments for the worker thread; the fields are ReadOnly.
    ''' </summary>
    Private Class DeleteItem
        Public Sub New(ByVal psPath As String, ByVal psFilter As String, ByVal piKeepOldFilesMinDays As Int32, ByVal piKeepOldFilesMaxDays As Int32, ByVal pdecMinFreeDiskSpace As Decimal)
            Path = psPath
            Filter = psFilter
            KeepOldFilesMinDays = piKeepOldFilesMinDays
            KeepOldFilesMaxDays = piKeepOldFilesMaxDays
            MinFreeDiskSpace = pdecMinFreeDiskSpace
        End Sub

        Public ReadOnly Path As String
        Public ReadOnly Filter As String
        Public ReadOnly KeepOldFilesMinDays As Int32
        Public ReadOnly KeepOldFilesMaxDays As Int32
        Public ReadOnly MinFreeDiskSpace As Decimal
    End Class
    
    ''' <summary>
    ''' Returns at once. Deletion runs on the thread pool, and errors are only traced.
    ''' MinFreeDiskSpace is in bytes, compared with GetDiskSpace.
    ''' </summary>
    Public Shared Sub DeleteOldFiles(ByVal psPath As String, ByVal psFilter As String, ByVal piKeepOldFilesMinDays As Int32, Optional ByVal piKeepOldFilesMaxDays As Int32 = 7, Optional ByVal pdecMinFreeDiskSpace As Decimal = 2000000000)
        ThreadPool.QueueUserWorkItem(AddressOf DeleteOldFiles, New DeleteItem(psPath, psFilter, piKeepOldFilesMinDays, piKeepOldFilesMaxDays, pdecMinFreeDiskSpace))
    End Sub

    Private Shared Sub DeleteOldFiles(ByVal state As [Object])
        ' This Static local is one controller shared by all calls. When TryEnterLock returns
        ' False, the request is dropped, not queued.
        Static sc As New SyncController("FileUtil::DeleteOldFiles")
        Dim di As DeleteItem = CType(state, DeleteItem)
        Dim lockKey As String = String.Format("{0}\{1}", di.Path, di.Filter)
        If sc.TryEnterLock(lockKey) Then
            Try
                ' Passes run from the oldest cutoff to the newest. For example, with Max 7 and Min
                ' 2 and enough space, passes run at 8 and 7 days and then exit. With too little
                ' space they continue down to 2. If Min is greater than Max + 1, no pass runs.
                For iDay As Int32 = di.KeepOldFilesMaxDays + 1 To di.KeepOldFilesMinDays Step -1
                    Dim dt As DateTime = HighResolutionDateTime.Now.AddDays(-iDay)
                    ' The files are listed again on each pass, so files deleted earlier are not
                    ' revisited.
                    For Each sFile As String In Directory.GetFiles(di.Path, di.Filter)
                        Dim dtLastWrite As DateTime = File.GetLastWriteTime(sFile)
                        If dtLastWrite < dt Then
                            'Prevent attempting to delete current files that
                            '  happen to match the filter
                            If dtLastWrite < HighResolutionDateTime.Now.AddHours(-1) Then
                                Try
                                    File.Delete(sFile)
                                Catch ex As Exception
                                    Trace.WriteLine(String.Format("FileUtil::DeleteOldFiles Error deleting old trace file {0}, {1:o}: {2}", sFile, dtLastWrite, ex.ToString()))
                                End Try
                            End If
                        End If
                    Next

                    ' A -1 or -2 from GetDiskSpace is traced and treated like low space, so passes
                    ' continue down to KeepOldFilesMinDays.
                    Dim decFreeSpace As Decimal = GetDiskSpace(di.Path)
                    If decFreeSpace >= 0 Then
                        If decFreeSpace > di.MinFreeDiskSpace Then
                            'We have enough space, so we only delete down to
                            '  KeepOldFilesMax to keep as much info as long as possible
                            If iDay > di.KeepOldFilesMaxDays Then Continue For
                            Exit For
                        Else
                            'If the free space is < pdecMin, then the loop continues here, ignoring the KeepOldFilesMax
                            Trace.WriteLine(String.Format("FileUtil::DeleteOldFiles Current Free Disk Space: {0:#,###,##0}mb", decFreeSpace / 1000000), "Error")
                        End If
                    Else
                        Trace.WriteLine("FileUtil::DeleteOldFiles Unable to determine free disk space")
                    End If
                Next
            Catch ex As Exception
                Trace.WriteLine(String.Format("FileUtil::DeleteOldFiles Error deleting old trace files {0}: {1}", di.Path, ex.ToString()))
            Finally
                ' The lock is released even when a pass throws, so later calls for the same key
                ' can run.
                sc.ExitLock(lockKey)
            End Try
        End If
    End Sub
    
    ''' <summary>
    ''' Returns free bytes, -1 on a WMI error, or -2 when no logical disk matches. Decimal holds the
    ''' full UInt64 range as well as the negative codes.
    ''' </summary>
    Public Shared Function GetDiskSpace(ByVal psDisk As String) As Decimal
        'Return a Decimal to allow the valid value of max UInt64
        
        If Environment.OSVersion.Platform = PlatformID.Unix Then
        	' On Unix psDisk is ignored, and the drive of the current directory is measured.
        	Dim drive As New DriveInfo(".")
        	Return CDec(drive.AvailableFreeSpace)
        Else
	        Try
	            ' Takes the drive letter and colon to match the Win32_LogicalDisk Name; for
	            ' example, "c:\logs" becomes "C:". A UNC path gives "\\" and matches no disk.
	            Dim sDrive As String = UCase(Left(psDisk, 2))
	            Using mc As New ManagementClass("Win32_LogicalDisk")
	                Using moCol As ManagementObjectCollection = mc.GetInstances()
	                    For Each mo As ManagementObject In moCol
	                        Using mo
	                            If CStr(mo("Name")) = sDrive Then
	                                Return CDec(CULng(mo("FreeSpace")).ToString())
	                            End If
	                        End Using
	                    Next
	                End Using
	            End Using
	            Trace.WriteLine(String.Format("FileUtil::GetDiskSpace Drive not found: {0}", psDisk), "Error")
	            Return -2
	        Catch ex As Exception
	            Trace.WriteLine(String.Format("FileUtil::GetDiskSpace Error: {0}", ex.ToString()), "Error")
	            Return -1
	        End Try
        End If
    End Function
End Class
End Namespace
