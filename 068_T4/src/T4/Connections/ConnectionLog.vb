' Writes connection traffic to a trace file through a background event queue. The constructors
' resolve the log folder, the size limit and the category switches, then create the queue with
' OnMessages as its batch handler. LogMessage and Rename only enqueue items, so the file is
' touched only on the queue's thread, in arrival order, with one flush per batch. NewStream starts
' a file and prunes old logs, RenameImp moves the open file to a new name, and Close flushes the
' file and compresses it into a .t4zip archive unless zipping is turned off.
Imports T4.Messages
Imports System.Configuration
Imports System.IO.Compression

Namespace T4.Connections
  Partial Public Class ConnectionLog
    Implements IDisposable

    ''' <summary>
    ''' Stays Nothing until NewStream opens a file; RenameImp and Close only act while it is set.
    ''' </summary>
    Private moFileStream As IO.FileStream
    Private msPath As String = ""
    ''' <summary>
    ''' Holds bytes: Construct multiplies the configured megabyte figure by 1,000,000.
    ''' </summary>
    Private mlMaxFileSize As Long
    Private mbLogOrders As Boolean
    Private mbLogDepth As Boolean
    Private mbLogAccounts As Boolean
    Private mbLogMisc As Boolean
    Private mlFileSize As Long

    Private msName As String = ""
    Private msGUID As String = ""
    ''' <summary>
    ''' Stays empty until NewStream names a file; RenameImp skips the move while it is empty.
    ''' </summary>
    Private msFilename As String = ""
    Private mbServer As Boolean
    Private mlLastTicks As Long = 0

    Private moQueue As EventQueue
    Private miKeepOldFilesMinDays As Integer = 7
    Private miKeepOldFilesMaxDays As Integer = 7
    ''' <summary>
    ''' Set once opening a file fails for access or a missing folder; after that NewStream does
    ''' nothing for the object's lifetime.
    ''' </summary>
    Private mbInvalidPath As Boolean = False

    ''' <summary>
    ''' Local time, unlike LogItem.Time, which is UTC.
    ''' </summary>
    Public ReadOnly CreationTime As DateTime = HighResolutionDateTime.Now

    Private ReadOnly mbLogNoZip As Boolean

    Public Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal psGUID As String, ByVal psName As String, ByVal pbServer As Boolean, ByVal piKeepOldFilesMinDays As Integer)
      Me.New(poConfig, psGUID, psName, pbServer, piKeepOldFilesMinDays, False)
    End Sub
    Public Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal psGUID As String, ByVal psName As String, ByVal pbServer As Boolean, ByVal piKeepOldFilesMinDays As Integer, ByVal pbLogNoZip As Boolean)
      msGUID = psGUID
      msName = psName
      ' An app setting of "ConnectionLog" = "-1" turns on every category whatever the per-server
      ' flags say.
      mbLogOrders = CBool(poConfig("LogOrders")) OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
      mbLogAccounts = CBool(poConfig("LogAccounts")) OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
      mbLogDepth = CBool(poConfig("LogDepth")) OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
      mbLogMisc = CBool(poConfig("LogMisc")) OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
      mbLogNoZip = pbLogNoZip
      mbServer = pbServer
      miKeepOldFilesMinDays = piKeepOldFilesMinDays
      ' LogPath is used only when DataPath is missing, empty or fails to expand; otherwise the
      ' folder becomes DataPath\Trace\.
      Dim lsPath As String = poConfig("LogPath")
      Try
        Dim lsDataPath As String = ConfigurationManager.AppSettings("DataPath")
        If lsDataPath <> "" Then
          ' Tokens are replaced with trailing backslashes trimmed, so "%CommonApplicationData%\T4"
          ' never gets a doubled separator.
          lsDataPath = lsDataPath.Replace("%CommonApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd("\"c))
          lsDataPath = lsDataPath.Replace("%LocalApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).TrimEnd("\"c))
          Dim lsServerType As String = Trim(ConfigurationManager.AppSettings("ServerType"))
          lsDataPath = lsDataPath.Replace("%ServerType%", lsServerType)
          lsPath = lsDataPath.TrimEnd("\"c) + "\Trace\"
        End If
      Catch ex As Exception

      End Try

      ' Convert.ToInt64 throws on a non-numeric LogMaxFileSize, so a bad size setting fails the
      ' constructor, unlike a bad DataPath.
      Construct(lsPath, Convert.ToInt64(poConfig("LogMaxFileSize")))
    End Sub
    Public Sub New(ByVal psName As String, ByVal psLogPath As String, ByVal piKeepOldFilesMinDays As Integer)
      ' Defaults: orders, accounts and misc on, depth off, a 5 MB limit (5,000,000 bytes), seven
      ' days at most, zipping on.
      Me.New(psName, psLogPath, True, True, False, True, 5, piKeepOldFilesMinDays, 7)
    End Sub
    Public Sub New(ByVal psName As String, ByVal psLogPath As String, ByVal pbLogOrders As Boolean, ByVal pbLogAccounts As Boolean, ByVal pbLogDepth As Boolean, ByVal pbLogMisc As Boolean, ByVal plLogMaxFileSize As Long, ByVal piKeepOldFilesMinDays As Integer, Optional piKeepOldFilesMaxDays As Integer = 7)
      Me.New(psName, psLogPath, pbLogOrders, pbLogAccounts, pbLogDepth, pbLogMisc, plLogMaxFileSize, piKeepOldFilesMinDays, piKeepOldFilesMaxDays, False)
    End Sub

    Public Sub New(ByVal psName As String, ByVal psLogPath As String, ByVal pbLogOrders As Boolean, ByVal pbLogAccounts As Boolean, ByVal pbLogDepth As Boolean, ByVal pbLogMisc As Boolean, ByVal plLogMaxFileSize As Long, ByVal piKeepOldFilesMinDays As Integer, ByVal piKeepOldFilesMaxDays As Integer, ByVal pbNoLogZip As Boolean)
      msGUID = ""
      msName = psName
      mbLogOrders = pbLogOrders OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
      mbLogAccounts = pbLogAccounts OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
      mbLogDepth = pbLogDepth OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
      mbLogMisc = pbLogMisc OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
      mbLogNoZip = pbNoLogZip
      mbServer = False
      miKeepOldFilesMinDays = piKeepOldFilesMinDays
      miKeepOldFilesMaxDays = piKeepOldFilesMaxDays
      Construct(psLogPath, plLogMaxFileSize)
    End Sub
    Private Sub Construct(ByVal psLogPath As String, ByVal plLogMaxFileSize As Long)
      Try

        '
        ' Allow for just the path or drive name to be provided
        '
        If InStr(psLogPath, ":\") = 0 Then
          Dim lsAppPath As String = System.Windows.Forms.Application.StartupPath
          If Right(lsAppPath, 1) = "\" Then lsAppPath = Left(lsAppPath, Len(lsAppPath) - 1)
          ' A trailing "bin" in any case is dropped so logs sit beside the build folder, not
          ' inside it.
          If UCase(Right(lsAppPath, 3)) = "BIN" Then
            lsAppPath = Left(lsAppPath, Len(lsAppPath) - 3)
          End If
          If Right(lsAppPath, 1) = "\" Then lsAppPath = Left(lsAppPath, Len(lsAppPath) - 1)
          msPath = lsAppPath + "\Trace\"
          If Trim(psLogPath) <> "" Then
            msPath += psLogPath + "\"
          End If

        Else
          msPath = psLogPath
          ' A trailing backslash is required because file names are appended by plain
          ' concatenation.
          If Right(msPath, 1) <> "\" Then msPath += "\"
        End If

      Catch ex As Exception

      End Try

      ' Compares the "X:\" prefix with the machine's drives; if it is absent, the letter is
      ' replaced by C, so "E:\Logs\" becomes "C:\Logs\".
      Dim drv As String = Left(msPath, 3).ToUpper()
      Dim drvExists As Boolean = False
      For Each drive As String In IO.Directory.GetLogicalDrives()
        If drv = drive.ToUpper() Then
          drvExists = True
          Exit For
        End If
      Next

      If drvExists = False Then
        msPath = "C" + msPath.Substring(1)
      End If

      Try
        ' Failures are ignored here; an unusable folder shows up later when NewStream catches the
        ' open error.
        IO.Directory.CreateDirectory(msPath)
      Catch ex As Exception

      End Try

      mlMaxFileSize = plLogMaxFileSize * 1000000

      ' Every write, rename and flush runs in OnMessages on this queue's thread, so the file
      ' fields are not locked.
      moQueue = New EventQueueLockFreeThread("ConnectionLog", AddressOf OnMessages)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Try


        ' The queue is shut down and cleared before Close, so later LogMessage or Rename calls are
        ' dropped and the file is closed and zipped last.
        If moQueue IsNot Nothing Then
          moQueue.JoinAndDispose()
          moQueue = Nothing
        End If
        Close()

      Catch ex As Exception

      End Try
    End Sub

    Private Sub NewStream()
      If mbInvalidPath = False Then
        Try

          ' Closing first means the previous file is flushed and, unless zipping is off, archived
          ' before the new one opens.
          Close()

          msFilename = GetFileName()
          ' Append mode reuses an existing file of the same name; FileShare.Read lets other tools
          ' read the log while it is written.
          moFileStream = New IO.FileStream(msPath + msFilename, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
          ' Counts bytes written to this file only, starting again with each new stream.
          mlFileSize = 0

          ' Delete any old files
          FileUtil.DeleteOldFiles(msPath, "*.T4ConnectionLog*", miKeepOldFilesMinDays, miKeepOldFilesMaxDays, 2000000000D)

        Catch ex As UnauthorizedAccessException
          mbInvalidPath = True

          ' Paths under IIS Express log the failure as a warning rather than an error.
          If msPath.Contains("IIS Express") Then
            Trace.WriteLine("ConnectionLog::NewStream Error: " + ex.ToString(), "Warning")
          Else
            Trace.WriteLine("ConnectionLog::NewStream Error: " + ex.ToString(), "Error")
          End If
        Catch ex As IO.DirectoryNotFoundException
          mbInvalidPath = True

          If msPath.Contains("IIS Express") Then
            Trace.WriteLine("ConnectionLog::NewStream Error: " + ex.ToString(), "Warning")
          Else
            Trace.WriteLine("ConnectionLog::NewStream Error: " + ex.ToString(), "Error")
          End If
        Catch ex As Exception
          Trace.WriteLine("ConnectionLog::NewStream Error: " + ex.ToString(), "Error")
        End Try
      End If
    End Sub

    Public Sub LogMessage(ByVal poMessage As Message, ByVal penType As LogMessageType, ByVal pbData As Byte())
      ' Enqueue-only, so callers never wait on disk; items sent after Dispose are silently lost.
      If moQueue IsNot Nothing Then moQueue.Enqueue(New LogItem(poMessage, penType, pbData))
    End Sub

    Private Class LogItem
      Public ReadOnly Message As Message
      Public ReadOnly Type As LogMessageType
      Public ReadOnly Data As Byte()
      ''' <summary>
      ''' Stamped when the item is created, i.e. at enqueue time, not when the queue writes it.
      ''' </summary>
      Public ReadOnly Time As DateTime = HighResolutionDateTime.UtcNow

      Public Sub New(ByVal poMessage As Message, ByVal penType As LogMessageType, ByVal pbData As Byte())
        Message = poMessage
        Type = penType
        If poMessage IsNot Nothing Then
          ' The payload is scrubbed at enqueue time through the message, so the stored bytes can
          ' differ from pbData; with no message the bytes are kept as given.
          Data = poMessage.GetScrubbedBytes(pbData)
        Else
          Data = pbData
        End If
      End Sub
    End Class

    Private Sub OnMessages(ByVal poMsgs As ICollection)
      For Each loItem As LogItem In poMsgs
        ' RequestScrubbedBytes with no message marks a rename request from Rename, so it is
        ' checked before LogType, which would read a Nothing message.
        If loItem.Type = LogMessageType.RequestScrubbedBytes Then
          RenameImp(loItem)
        ElseIf LogType(loItem.Message) Then
          WriteItem(loItem)
        End If
      Next

      ' One flush per batch, not per item.
      If moFileStream IsNot Nothing Then moFileStream.Flush()
    End Sub

    ''' <summary>
    ''' Category flags are tested in order: account, order, market data; a message matching a
    ''' disabled category still falls through to the misc flag.
    ''' </summary>
    Private Function LogType(ByVal poMessage As Message) As Boolean
      Try
        If (poMessage.MessageCategory And MessageCategory.Account) = MessageCategory.Account AndAlso mbLogAccounts Then
          Return True
        End If
        If (poMessage.MessageCategory And MessageCategory.Order) = MessageCategory.Order AndAlso mbLogOrders Then
          Return True
        End If
        If (poMessage.MessageCategory And MessageCategory.MarketData) = MessageCategory.MarketData AndAlso mbLogDepth Then
          Return True
        End If
        Return mbLogMisc
      Catch ex As Exception
        ' On an exception the function ends without a Return and yields False, so the item is
        ' skipped.
        Trace.WriteLine("ConnectionLog::LogType Error: " + ex.ToString(), "Error")
      End Try
    End Function

    Public Sub Rename(ByVal psName As String)
      If moQueue IsNot Nothing Then
        ' The new name travels as ASCII bytes; with no message attached LogItem keeps them
        ' unscrubbed, which keeps the rename in order with queued writes.
        moQueue.Enqueue(New LogItem(Nothing, LogMessageType.RequestScrubbedBytes, System.Text.Encoding.ASCII.GetBytes(psName)))
      End If
    End Sub

    Private Sub RenameImp(ByVal poItem As LogItem)
      ' Updating msName matters even with no open file, because the next NewStream builds its name
      ' from it.
      msName = System.Text.Encoding.ASCII.GetString(poItem.Data)
      Dim lsNewFilename As String = GetFileName()
      Try
        If moFileStream IsNot Nothing Then
          moFileStream.Flush()
          moFileStream.Close()
          moFileStream = Nothing
          Try
            If msFilename <> "" Then IO.File.Move(msPath + msFilename, msPath + lsNewFilename)
            ' If the move fails, msFilename keeps the old name and the stream below reopens the
            ' old file.
            msFilename = lsNewFilename
          Catch ex As Exception
            Trace.WriteLine("ConnectionLog::Rename Error: " + ex.ToString(), "Error")
          End Try
          moFileStream = New IO.FileStream(msPath + msFilename, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
        End If
      Catch ex As Exception
        Trace.WriteLine("ConnectionLog::Rename Error: " + ex.ToString(), "Error")
      End Try
    End Sub

    Private Function GetFileName() As String
      ' A name already ending in ".T4ConnectionLog" (any case) is used as is, so renaming to a
      ' full file name keeps it exact.
      If msName.ToLower.EndsWith(".t4connectionlog") Then
        Return msName
      ElseIf msGUID <> "" Then
        ' E.g. name "Feed", client side, GUID "abc" gives
        ' "Feed_Client_yyyyMMdd_HHmmss_abc.T4ConnectionLog" in local time.
        Return String.Format("{0}_{1}_{2:yyyyMMdd}_{2:HHmmss}_{3}.T4ConnectionLog", msName, CStr(IIf(mbServer, "Server", "Client")), HighResolutionDateTime.Now, msGUID)
      Else
        Return String.Format("{0}_{1:yyyyMMdd}_{1:HHmmss}.T4ConnectionLog", msName, HighResolutionDateTime.Now)
      End If

    End Function

    Public Sub Close()
      Try
        If moFileStream IsNot Nothing Then
          moFileStream.Flush()
          moFileStream.Close()
          moFileStream = Nothing

          ' zip connection log here
          If Not mbLogNoZip Then
            Dim sourcePath = System.IO.Path.Combine(msPath, msFilename)
            Dim destinationPath As String = sourcePath + ".t4zip"

            ' An existing zip of the same name is kept; a numbered name is used instead.
            Dim liIndex As Integer = 1
            ' E.g. if "x.T4ConnectionLog.t4zip" exists, "x.T4ConnectionLog.1.t4zip" is tried next,
            ' then ".2", and so on.
            While System.IO.File.Exists(destinationPath)
              destinationPath = sourcePath + "." + liIndex.ToString() + ".t4zip"
              liIndex += 1
            End While
            Using archive As System.IO.Compression.ZipArchive = New System.IO.Compression.ZipArchive(New System.IO.FileStream(destinationPath, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None), System.IO.Compression.ZipArchiveMode.Create)
              archive.CreateEntryFromFile(sourcePath, System.IO.Path.GetFileName(msFilename))
            End Using

            ' The plain log is deleted only once the archive file exists; any exception leaves it
            ' on disk and is swallowed.
            If System.IO.File.Exists(destinationPath) Then
              System.IO.File.Delete(sourcePath)
            End If
          End If
        End If
      Catch ex As Exception

      End Try

    End Sub

    Public ReadOnly Property Name() As String
      Get
        Return msName
      End Get
    End Property

  End Class

End Namespace
