' Keeps chart batch data, the date spans it covers, active-market records and per-exchange cache
' generations in a local SQLite file, so chart data can be served without asking for it again. A
' shared constructor checks the configured file once: it creates the file, rebuilds it on a
' schema-version mismatch, or purges rows past their retention age. Each instance method opens its
' own connection through OpenCacheFile, does its work in a single transaction where it writes, and
' disposes the connection before returning. Writers build a row key from exchange, contract and
' optional market IDs plus a session string, and readers must build the same key to find those
' rows. The shared configuration helpers work out the file location and size limit from app
' settings.
Option Strict On
Option Explicit On
Imports System
Imports System.Data.SQLite
Imports System.Text
Imports System.Configuration
Imports System.IO
Imports T4.Messages
Imports System.Globalization

Friend Class ChartDataCacheManager
    ''' <summary>
    ''' Written into the file as SQLite user_version when it is created. A file with any other
    ''' stored value is rebuilt by CheckCacheFile and refused by OpenCacheFile, so raising this
    ''' number discards all existing cached data.
    ''' </summary>
    Private Const DATABASE_VERSION As Integer = 14

    ' The following slated to be configurable via config file, in future
    Private Const mciCompressThreshold As Integer = 512

    ''' <summary>
    ''' The batch writers, the generation read and the batch reads return at once in both Disabled
    ''' and ReadOnly. The two active-market reads return Nothing only in Disabled.
    ''' </summary>
    Public Enum CacheMode
        Enabled
        [ReadOnly]
        Disabled
    End Enum

#Region "Private Members"
    ''' <summary>
    ''' Set once in the constructor and never changed afterwards, so the mode an instance is built
    ''' with holds for its whole life.
    ''' </summary>
    Private mCacheMode As CacheMode = CacheMode.Enabled
    ''' <summary>
    ''' Path of the SQLite file. It stays Nothing when the constructor was given an empty name, and
    ''' in that case the mode is Disabled so no method reaches the file.
    ''' </summary>
    Private mCacheFile As String
#End Region

#Region "Constructor"
    ''' <summary>
    ''' In Visual Basic a Nothing string compares equal to String.Empty, so both Nothing and ""
    ''' force Disabled and ignore the mode argument.
    ''' </summary>
    Public Sub New(filename As String, Optional mode As CacheMode = CacheMode.Enabled)
        If filename = String.Empty Then
            mCacheMode = CacheMode.Disabled
        Else
            mCacheMode = mode
            mCacheFile = filename
        End If
    End Sub
#End Region

#Region "Static Constructor"
    ''' <summary>
    ''' Runs once, before the first use of the class. It checks the file at the configured path, not
    ''' the paths given to instances, so purging and version rebuilds happen only for that
    ''' configured file.
    ''' </summary>
    Shared Sub New()
        CheckCacheFile(GetConfiguredDiskCache())
    End Sub
#End Region

#Region "Main Cache Access Methods"
#Region "Chart Batch Data"
    ''' <summary>
    ''' Win32 ANSI entry point. It returns True on success and fills the three ByRef counters with
    ''' byte counts for the drive whose root path is passed.
    ''' </summary>
    Public Declare Function GetDiskFreeSpaceEx Lib "kernel32" Alias "GetDiskFreeSpaceExA" (ByVal lpRootPathName As String, ByRef lpFreeBytesAvailableToCaller As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Boolean

    ''' <summary>Insert new batch data.</summary>
    Public Sub CacheChartBatchData(psExchangeID As String, psContractID As String, psMarketID As String, penDataType As ChartDataType, pdtSessStartTime As Date, pdtSessEndTime As Date, poDateRange As DateRange, poData As IEnumerable, pdtGeneration As Date)
        ' Writes are skipped in ReadOnly as well as Disabled, so a read-only cache never changes
        ' the file.
        If mCacheMode = CacheMode.Disabled OrElse mCacheMode = CacheMode.ReadOnly Then Return

        ' Row key shared with the two batch readers. For exchange "E", contract "C" and market "M"
        ' it is "E-C-M", and without a market it is "E-C". A reader called with different market
        ' presence will not find rows written here.
        Dim lsId As String
        If (Not String.IsNullOrEmpty(psMarketID)) Then
            lsId = String.Format("{0}-{1}-{2}", psExchangeID, psContractID, psMarketID)
        Else
            lsId = String.Format("{0}-{1}", psExchangeID, psContractID)
        End If

        ' A session start of Date.MinValue, or a start equal to the end, gives an empty session
        ' string. Otherwise a session from 08:30 to 15:15 gives "08:30.15:15". Only the times of
        ' day go into the key.
        Dim lsSession As String = ""
        If ((Date.Compare(pdtSessStartTime, Date.MinValue) <> 0) AndAlso (Date.Compare(pdtSessStartTime, pdtSessEndTime) <> 0)) Then
            lsSession =
                String.Format("{0:HH:mm}.{1:HH:mm}", pdtSessStartTime, pdtSessEndTime)
        End If

        Tracing.InfoTrace("ChartDataCacheManager.CacheChartBatchData(), Caching {0}, {1}, {2} for dates {3}", lsId, penDataType, lsSession, poDateRange)

        ' OpenCacheFile returns Nothing for a wrong-version or unopenable file. A freshly created
        ' file comes back already open, so the state test covers both routes.
        Dim loConn As SQLiteConnection = OpenCacheFile()

        If loConn Is Nothing OrElse loConn.State <> ConnectionState.Open Then Return

        ' The batch rows, the span merge and the generation update all share one transaction. If
        ' any step throws, Commit is never reached and disposing the transaction discards every
        ' change.
        Try
            Using loTran As SQLiteTransaction = loConn.BeginTransaction()
                Using loCmd As SQLiteCommand = loConn.CreateCommand()
                    loCmd.Transaction = loTran
                    ' Values are bound by position, so the eleven parameters below must follow the
                    ' column order of chart_batch_data in CreateCacheFile. REPLACE overwrites any
                    ' earlier row with the same exchange, id, data type, session and trade date.
                    loCmd.CommandText = "REPLACE INTO chart_batch_data VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                    Dim loParam As SQLiteParameter
                    loParam = loCmd.CreateParameter()
                    loParam.DbType = DbType.String
                    loCmd.Parameters.Add(loParam)
                    loParam = loCmd.CreateParameter()
                    loParam.DbType = DbType.String
                    loCmd.Parameters.Add(loParam)
                    loParam = loCmd.CreateParameter()
                    loParam.DbType = DbType.Int32
                    loCmd.Parameters.Add(loParam)
                    loParam = loCmd.CreateParameter()
                    loParam.DbType = DbType.String
                    loCmd.Parameters.Add(loParam)
                    loParam = loCmd.CreateParameter()
                    loParam.DbType = DbType.String
                    loCmd.Parameters.Add(loParam)
                    loParam = loCmd.CreateParameter()
                    loParam.DbType = DbType.String
                    loCmd.Parameters.Add(loParam)
                    loParam = loCmd.CreateParameter()
                    loParam.DbType = DbType.Int32
                    loCmd.Parameters.Add(loParam)
                    loParam = loCmd.CreateParameter()
                    loParam.DbType = DbType.Int32
                    loCmd.Parameters.Add(loParam)
                    loParam = loCmd.CreateParameter()
                    loParam.DbType = DbType.Int32
                    loCmd.Parameters.Add(loParam)
                    loParam = loCmd.CreateParameter()
                    loParam.DbType = DbType.Int32
                    loCmd.Parameters.Add(loParam)
                    loParam = loCmd.CreateParameter()
                    loParam.DbType = DbType.Binary
                    loCmd.Parameters.Add(loParam)

                    ' Each element of poData is cast to MarketData. Parameters 0 to 3 repeat the
                    ' same key for every row, and only the per-day fields change.
                    For Each loData As MsgChartDataBatch.MarketData In poData
                        loParam = loCmd.Parameters(0)
                        loParam.Value = psExchangeID
                        loParam = loCmd.Parameters(1)
                        loParam.Value = lsId
                        loParam = loCmd.Parameters(2)
                        loParam.Value = penDataType
                        loParam = loCmd.Parameters(3)
                        loParam.Value = lsSession
                        loParam = loCmd.Parameters(4)
                        loParam.Value = loData.TradeDate.ToString("yyyy-MM-dd")
                        loParam = loCmd.Parameters(5)
                        loParam.Value = loData.MarketID
                        loParam = loCmd.Parameters(6)
                        loParam.Value = loData.TTV
                        loParam = loCmd.Parameters(7)
                        ' The stored format is always the binary indicator format, because any
                        ' other format is converted below before it is written.
                        loParam.Value = ChartDataFormat.CDT4BinaryIndicatorData

                        ' Get data as binary
                        Dim lbHoldData As Byte() = Nothing
                        ' Non-binary input is read through a converting reader into binary bytes.
                        ' Its data is passed with Date.MaxValue as the last argument, and the
                        ' converted reader is disposed once ReadToEnd has returned the bytes.
                        If loData.DataFormat <> ChartDataFormat.CDT4BinaryIndicatorData Then
                            Dim loConvertedReader As ChartDataReaderBin = DirectCast(ChartDataReader.GetChartDataReader(loData.Data, loData.TradeDate, loData.MarketID, loData.DataFormat, penDataType, Date.MaxValue).GetConvertedReader(penDataType, ChartDataFormat.CDT4BinaryIndicatorData, ChartFormat.Options.NoDexterity Or ChartFormat.Options.NoPadding), ChartDataReaderBin)
                            lbHoldData = loConvertedReader.ReadToEnd()
                            loConvertedReader.Dispose()
                        Else
                            lbHoldData = loData.BinData
                        End If

                        ' New Byte(0) {} is a one-element array, used as the stored blob when the
                        ' data is empty. For example, 0 bytes stores that placeholder with
                        ' data_len 0; 300 bytes stores the raw array; 600 bytes stores the
                        ' compressed output with data_compressed 1.
                        Dim lbDBData As Byte() = New Byte(0) {}
                        Dim liDBDataComp As Integer = 0
                        If (lbHoldData.Length > mciCompressThreshold) Then
                            lbDBData = ZipUtil.CompressBytes(lbHoldData, lbHoldData.Length)
                            liDBDataComp = 1
                        ElseIf (lbHoldData.Length > 0) Then
                            lbDBData = lbHoldData
                        End If
                        ' data_len always holds the uncompressed length. RetrieveBatchData passes
                        ' it to UncompressBytes and uses zero to mean that no data is present.
                        loParam = loCmd.Parameters(8)
                        loParam.Value = lbHoldData.Length
                        loParam = loCmd.Parameters(9)
                        loParam.Value = liDBDataComp
                        loParam = loCmd.Parameters(10)
                        loParam.Value = lbDBData

                        loCmd.ExecuteNonQuery()
                    Next
                End Using

                ' And update our date spans...
                Dim loBasisDateRange As DateRange = poDateRange

                ' Finds stored spans that overlap the new range or touch it within one day. The
                ' query widens the new range by a day on each side. For new days 11 to 15 it
                ' matches spans starting on or before day 16 and ending on or after day 10, so a
                ' span covering days 1 to 10 is picked up.
                Using loCheckCmd As SQLiteCommand = loConn.CreateCommand()
                    loCheckCmd.Transaction = loTran
                    loCheckCmd.CommandText =
                        String.Format("SELECT start_date, end_date " +
                        "FROM chart_batch_dates " +
                        "WHERE exchange_id = @exchange_id AND id = @id AND data_type = {0} AND session = '{1}'" +
                            "AND start_date <= '{3:yyyy-MM-dd}' AND end_date >= '{2:yyyy-MM-dd}'",
                            Convert.ToInt32(penDataType), lsSession,
                            poDateRange.StartDate.AddDays(-1), poDateRange.EndDate.AddDays(1))
                    loCheckCmd.Parameters.AddWithValue("@exchange_id", psExchangeID)
                    loCheckCmd.Parameters.AddWithValue("@id", lsId)

                    Using loDataRdr As SQLiteDataReader = loCheckCmd.ExecuteReader()
                        While loDataRdr.Read()
                            Dim ldtStartDate As Date = loDataRdr.GetDateTime(0)
                            Dim ldtEndDate As Date = loDataRdr.GetDateTime(1)
                            ' Each matched span is combined with the running range through
                            ' Expanded. Several adjacent spans can therefore fold into one basis
                            ' range before the delete and re-insert below.
                            loBasisDateRange = loBasisDateRange.Expanded(New DateRange(ldtStartDate, ldtEndDate))
                        End While
                    End Using
                End Using

                ' Okay, remove old entries
                Using loDelCmd As SQLiteCommand = loConn.CreateCommand()
                    ' Uses exactly the same conditions as the select above, so it removes exactly
                    ' the spans that were merged into loBasisDateRange. That way each run of
                    ' contiguous days is kept as a single row.
                    loDelCmd.Transaction = loTran
                    loDelCmd.CommandText =
                        String.Format("DELETE FROM chart_batch_dates " +
                        "WHERE exchange_id = @exchange_id AND id = @id AND data_type = {0} AND session = '{1}'" +
                            "AND start_date <= '{3:yyyy-MM-dd}' AND end_date >= '{2:yyyy-MM-dd}'",
                            Convert.ToInt32(penDataType), lsSession,
                            poDateRange.StartDate.AddDays(-1), poDateRange.EndDate.AddDays(1))
                    loDelCmd.Parameters.AddWithValue("@exchange_id", psExchangeID)
                    loDelCmd.Parameters.AddWithValue("@id", lsId)
                    loDelCmd.ExecuteNonQuery()
                End Using

                ' Re-insert with new span.
                Using loSpanCmd As SQLiteCommand = loConn.CreateCommand()
                    ' Inserts the merged span as the one row for this key. Its start_date forms
                    ' part of the primary key, and ON CONFLICT REPLACE handles an existing row
                    ' with the same start.
                    loSpanCmd.Transaction = loTran
                    loSpanCmd.CommandText = "INSERT INTO chart_batch_dates VALUES (?, ?, ?, ?, ?, ?)"
                    Dim loParam As SQLiteParameter
                    loParam = loSpanCmd.CreateParameter()
                    loParam.DbType = DbType.String
                    loSpanCmd.Parameters.Add(loParam)
                    loParam = loSpanCmd.CreateParameter()
                    loParam.DbType = DbType.String
                    loSpanCmd.Parameters.Add(loParam)
                    loParam = loSpanCmd.CreateParameter()
                    loParam.DbType = DbType.Int32
                    loSpanCmd.Parameters.Add(loParam)
                    loParam = loSpanCmd.CreateParameter()
                    loParam.DbType = DbType.String
                    loSpanCmd.Parameters.Add(loParam)
                    loParam = loSpanCmd.CreateParameter()
                    loParam.DbType = DbType.String
                    loSpanCmd.Parameters.Add(loParam)
                    loParam = loSpanCmd.CreateParameter()
                    loParam.DbType = DbType.String
                    loSpanCmd.Parameters.Add(loParam)

                    loParam = loSpanCmd.Parameters(0)
                    loParam.Value = psExchangeID
                    loParam = loSpanCmd.Parameters(1)
                    loParam.Value = lsId
                    loParam = loSpanCmd.Parameters(2)
                    loParam.Value = penDataType
                    loParam = loSpanCmd.Parameters(3)
                    loParam.Value = lsSession
                    loParam = loSpanCmd.Parameters(4)
                    loParam.Value = loBasisDateRange.StartDate.ToString("yyyy-MM-dd")
                    loParam = loSpanCmd.Parameters(5)
                    loParam.Value = loBasisDateRange.EndDate.ToString("yyyy-MM-dd")

                    loSpanCmd.ExecuteNonQuery()
                End Using

                ' Keeps one generation row per exchange, because exchange_id is the primary key.
                ' The value is stored as text in the same invariant format that
                ' RetrieveMaxCacheGeneration parses.
                Using loGenCmd As SQLiteCommand = loConn.CreateCommand()
                    loGenCmd.Transaction = loTran
                    loGenCmd.CommandText = "REPLACE INTO cache_generation VALUES (?, ?)"
                    Dim loParam As SQLiteParameter
                    loParam = loGenCmd.CreateParameter()
                    loParam.DbType = DbType.String
                    loGenCmd.Parameters.Add(loParam)
                    loParam = loGenCmd.CreateParameter()
                    loParam.DbType = DbType.String
                    loGenCmd.Parameters.Add(loParam)

                    loParam = loGenCmd.Parameters(0)
                    loParam.Value = psExchangeID
                    loParam = loGenCmd.Parameters(1)
                    loParam.Value = pdtGeneration.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture)

                    loGenCmd.ExecuteNonQuery()
                End Using

                ' Commit our transaction...
                loTran.Commit()
            End Using
        Catch ex As Exception
            ' Failures are only logged, so a caller cannot tell whether the batch was cached.
            Tracing.ErrorTrace("ChartDataCacheManager.CacheChartBatchData(), Error caching batch data: {0}", ex)
        Finally
            ' The connection is disposed on every path after it was opened, including after an
            ' error.
            loConn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the largest generation string in cache_generation, parsed back to a Date. Nothing
    ''' for a Date is its default value, and that is also the result when the table is empty or the
    ''' read fails.
    ''' </summary>
    Public Function RetrieveMaxCacheGeneration() As Date
        If mCacheMode = CacheMode.Disabled OrElse mCacheMode = CacheMode.ReadOnly Then Return Nothing

        Dim loGeneration As Date
        Dim loConn As SQLiteConnection = OpenCacheFile()
        If loConn Is Nothing OrElse loConn.State <> ConnectionState.Open Then Return Nothing
        Try
            Using loCmd As SQLiteCommand = loConn.CreateCommand()
                ' The column holds text, so max is taken over the stored strings, and the result
                ' row carries NULL when the table is empty.
                loCmd.CommandText = "SELECT max(generation) FROM cache_generation"
                Using loDataRdr As SQLiteDataReader = loCmd.ExecuteReader()
                    While loDataRdr.Read()
                        If Not loDataRdr.IsDBNull(0) Then
                            ' Reads with the exact invariant format that CacheChartBatchData and
                            ' PurgeExpiredCacheGenerations write; text in any other format throws
                            ' into the Catch below.
                            loGeneration = Date.ParseExact(loDataRdr.GetString(0), "MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
                        End If
                    End While
                End Using
            End Using
        Catch ex As Exception
            Tracing.ErrorTrace("ChartDataCacheManager.RetrieveCacheGeneration(), Error retrieving data: {0}", ex)
        Finally
            loConn.Dispose()
        End Try

        ' Holds the default Date unless the read loop parsed a value.
        Return loGeneration
    End Function

    ''' <summary>
    ''' Retrieve Date Ranges for chart types (Retrieves only begin/end span, not actual data, check for holes.)
    ''' </summary>
    ''' <remarks>Is there value in identifying and returning holes?</remarks>
    Public Function RetrieveBatchDateRanges(psExchangeID As String, psContractID As String, psMarketID As String, penDataType As ChartDataType, pdtSessStartTime As Date, pdtSessEndTime As Date, poDateRange As DateRange) As List(Of DateRange)
        ' Returns the stored span rows that overlap the requested range, one DateRange per row.
        ' Callers can compare them with the request to see which days are already cached, and an
        ' empty list means none are or the cache could not be used.
        Dim loRangeList As New List(Of DateRange)
        If mCacheMode = CacheMode.Disabled OrElse mCacheMode = CacheMode.ReadOnly Then Return loRangeList

        ' Okay, get our data...
        Dim lsId As String
        If (Not String.IsNullOrEmpty(psMarketID)) Then
            lsId = String.Format("{0}-{1}-{2}", psExchangeID, psContractID, psMarketID)
        Else
            lsId = String.Format("{0}-{1}", psExchangeID, psContractID)
        End If

        Dim lsSession As String = ""
        If ((Date.Compare(pdtSessStartTime, Date.MinValue) <> 0) AndAlso (Date.Compare(pdtSessStartTime, pdtSessEndTime) <> 0)) Then
            lsSession =
                String.Format("{0:HH:mm}.{1:HH:mm}", pdtSessStartTime, pdtSessEndTime)
        End If

        Dim loConn As SQLiteConnection = OpenCacheFile()

        If loConn Is Nothing OrElse loConn.State <> ConnectionState.Open Then Return loRangeList

        Try
            Using loCmd As SQLiteCommand = loConn.CreateCommand()
                ' Only id, data type and session are matched here, not exchange_id; the exchange
                ' is part of the id already. Plain overlap, no one-day widening: for a request of
                ' days 5 to 8, a span of days 1 to 4 is not returned, but a span of days 1 to 5
                ' is.
                loCmd.CommandText = String.Format("SELECT start_date, end_date " +
                        "FROM chart_batch_dates " +
                        "WHERE id = @id AND data_type = {0} AND session = '{1}'" +
                            "AND start_date <= '{3:yyyy-MM-dd}' AND end_date >= '{2:yyyy-MM-dd}'",
                        Convert.ToInt32(penDataType), lsSession,
                        poDateRange.StartDate, poDateRange.EndDate)
                loCmd.Parameters.AddWithValue("@id", lsId)

                Using loDataRdr As SQLiteDataReader = loCmd.ExecuteReader()
                    While loDataRdr.Read()
                        Dim ldtStartDate As Date = loDataRdr.GetDateTime(0)
                        Dim ldtEndDate As Date = loDataRdr.GetDateTime(1)

                        loRangeList.Add(New DateRange(ldtStartDate, ldtEndDate))
                    End While
                End Using
            End Using
        Catch ex As Exception
            Tracing.ErrorTrace("ChartDataCacheManager.RetrieveBatchDateRanges(), Error retrieving data: {0}", ex)
        Finally
            loConn.Dispose()
        End Try

        Return loRangeList
    End Function

    ''' <summary>Retrieve batch data.</summary>
    ''' <remarks>Assume for request params that endTime exclusive, to avoid partial data issue with current period.</remarks>
    Public Function RetrieveBatchData(psExchangeID As String, psContractID As String, psMarketID As String, penDataType As ChartDataType, pdtSessStartTime As Date, pdtSessEndTime As Date, poDateRange As DateRange) As List(Of MsgChartDataBatch.MarketData)
        ' Reads each cached trading day for the key in the inclusive date range and rebuilds
        ' MarketData from it. Unlike the other readers, any failure here is rethrown wrapped in an
        ' ApplicationException rather than swallowed.
        Dim loDataList As New List(Of MsgChartDataBatch.MarketData)
        If mCacheMode = CacheMode.Disabled OrElse mCacheMode = CacheMode.ReadOnly Then Return loDataList

        ' Okay, get our data...
        Dim lsId As String
        If (Not String.IsNullOrEmpty(psMarketID)) Then
            lsId = String.Format("{0}-{1}-{2}", psExchangeID, psContractID, psMarketID)
        Else
            lsId = String.Format("{0}-{1}", psExchangeID, psContractID)
        End If

        Dim lsSession As String = ""
        If ((Date.Compare(pdtSessStartTime, Date.MinValue) <> 0) AndAlso (Date.Compare(pdtSessStartTime, pdtSessEndTime) <> 0)) Then
            lsSession =
                String.Format("{0:HH:mm}.{1:HH:mm}", pdtSessStartTime, pdtSessEndTime)
        End If

        Dim loConn As SQLiteConnection = OpenCacheFile()

        If loConn Is Nothing OrElse loConn.State <> ConnectionState.Open Then Return loDataList

        Try
            Using loCmd As SQLiteCommand = loConn.CreateCommand()
                ' The key and session must be built the same way as in CacheChartBatchData. Trade
                ' dates are yyyy-MM-dd text, so the string comparison orders days correctly.
                loCmd.CommandText = String.Format("SELECT market_id, trade_date, ttv, data_format, data_len, data_compressed, data " +
                        "FROM chart_batch_data " +
                        "WHERE id = @id AND data_type = {0} AND session = '{1}'" +
                            "AND trade_date >= '{2:yyyy-MM-dd}' AND trade_date <= '{3:yyyy-MM-dd}'",
                        Convert.ToInt32(penDataType), lsSession,
                        poDateRange.StartDate, poDateRange.EndDate)
                loCmd.Parameters.AddWithValue("@id", lsId)

                Using loDataRdr As SQLiteDataReader = loCmd.ExecuteReader()
                    While loDataRdr.Read()
                        Dim loData As New MsgChartDataBatch.MarketData
                        loData.MarketID = loDataRdr.GetString(0)
                        loData.TradeDate = loDataRdr.GetDateTime(1)
                        loData.TTV = loDataRdr.GetInt32(2)
                        loData.DataFormat = CType(loDataRdr.GetInt32(3), ChartDataFormat)
                        Dim liDataLen As Integer = loDataRdr.GetInt32(4)
                        Dim liDataCompressed As Integer = loDataRdr.GetInt32(5)
                        ' The blob is taken as an Object so its runtime type can be checked before
                        ' it is cast to a byte array.
                        Dim loDBDataObj As Object = loDataRdr.Item(6)
                        Dim lbDBData As Byte()
                        ' Binary rows fill BinData. A compressed blob is expanded to data_len
                        ' bytes, and when data_len is 0 BinData is left unset rather than given
                        ' the one-byte placeholder.
                        If loData.DataFormat = ChartDataFormat.CDT4BinaryIndicatorData Then
                            If loDBDataObj.GetType Is GetType(Byte()) Then
                                If liDataCompressed <> 0 Then
                                    lbDBData = TryCast(loDBDataObj, Byte())
                                    loData.BinData = ZipUtil.UncompressBytes(lbDBData, liDataLen, False)
                                ElseIf liDataLen > 0 Then
                                    loData.BinData = TryCast(loDBDataObj, Byte())
                                End If
                            Else
                                ' This exception is inside the Try, so it is logged and rethrown
                                ' wrapped as the cache retrieval error below.
                                Throw New ApplicationException("ChartDataCacheManager.RetrieveBatchData(), Invalid data format encountered decoding cached data.")
                            End If
                        Else
                            ' Rows in any other format are decoded as UTF-8 text into Data, with
                            ' the same compression and zero-length rules as the binary branch.
                            Tracing.WarnTrace("ChartDataCacheManager.RetrieveBatchData(), Cached data not in binary format (using it anyway)")
                            If loDBDataObj.GetType Is GetType(Byte()) Then
                                If liDataCompressed <> 0 Then
                                    lbDBData = DirectCast(loDBDataObj, Byte())
                                    Dim lbData As Byte() = ZipUtil.UncompressBytes(lbDBData, liDataLen, False)
                                    loData.Data = Encoding.UTF8.GetString(lbData)
                                ElseIf liDataLen > 0 Then
                                    loData.Data = Encoding.UTF8.GetString(DirectCast(loDBDataObj, Byte()))
                                End If
                            Else
                                Throw New ApplicationException("ChartDataCacheManager.RetrieveBatchData(), Invalid data format encountered decoding cached data.")
                            End If
                        End If
                        loDataList.Add(loData)
                    End While
                End Using
            End Using
        Catch ex As Exception
            Tracing.ErrorTrace("ChartDataCacheManager.RetrieveBatchData(), Error retrieving data: {0}", ex)
            ' The original exception is kept as the inner exception. Rows read before the failure
            ' are dropped, because the list is never returned.
            Throw New ApplicationException("Error retrieving data from local cache.", ex)
        Finally
            loConn.Dispose()
        End Try

        Return loDataList
    End Function
#End Region

#Region "Startup / Intraday / Combined Active Markets"
    ''' <summary>
    ''' Lists the trade dates that have chart_data rows for one market, data type and exact session
    ''' times within an inclusive date range. It returns Nothing when disabled or when the file
    ''' cannot be opened, and otherwise returns an ArrayList of MarketInfo, which can be empty if
    ''' the query fails.
    ''' </summary>
    Public Function RetrieveChartTradeDates(psMarketID As String, penDataType As ChartDataType, _
                                       pdtStartDate As Date, pdtEndDate As Date, _
                                       pdtStartTime As Date, pdtEndTime As Date) As ICollection
        ' Only Disabled stops this read; ReadOnly still lets it query the file.
        If mCacheMode = CacheMode.Disabled Then Return Nothing

        Dim loConn As SQLiteConnection = OpenCacheFile()
        If loConn Is Nothing OrElse loConn.State <> ConnectionState.Open Then
            ' CloseConnection accepts Nothing, so it is safe on both failure routes.
            CloseConnection(loConn)
            Return Nothing
        End If

        Dim loList As New ArrayList()

        Try
            ' Session times are compared as HH:mm text and the dates as yyyy-MM-dd text; only the
            ' market ID goes in as a parameter.
            Dim lsQuery As String = _
                String.Format("SELECT trade_date, data_type FROM chart_data WHERE market_id = @market_id AND start_time = '{2:HH:mm}' AND end_time = '{3:HH:mm}' AND trade_date >= '{0:yyyy-MM-dd}' AND trade_date <= '{1:yyyy-MM-dd}' AND data_type = {4};", pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime, CInt(penDataType))
            Dim loAdapter As New SQLiteDataAdapter(lsQuery, loConn)
            loAdapter.SelectCommand.Parameters.AddWithValue("@market_id", psMarketID)
            Dim loTable As New DataTable

            loAdapter.Fill(loTable)

            For Each loRow As DataRow In loTable.Rows
                Try
                    Dim lsTradeDateRaw As String = CType(loRow(0), String)
                    ' A NULL data type becomes -1, the same marker ActiveMarket uses when no data
                    ' type is known.
                    Dim liDataType As Int32 = CInt(IIf(loRow(1) Is DBNull.Value, -1, loRow(1)))
                    Dim ldtTradeDate As DateTime = Date.ParseExact(lsTradeDateRaw, "yyyy-MM-dd", CultureInfo.CurrentCulture)
                    ' Rebuilding the date drops any time part, so every record's TradeDate is at
                    ' midnight.
                    ldtTradeDate = New DateTime(ldtTradeDate.Year, ldtTradeDate.Month, ldtTradeDate.Day, 0, 0, 0)
                    Dim loMarketRecord As New MarketInfo(ldtTradeDate, psMarketID, liDataType)
                    loList.Add(loMarketRecord)
                Catch ex As Exception
                    ' A row that fails to convert is logged and skipped, and the rest of the rows
                    ' are still returned.
                    Tracing.WarnTrace("ChartDataCacheManager.RetrieveActiveMarketData(), Error parsing row data from active_market: {0}", ex.ToString)
                End Try
            Next
        Catch ex As Exception
            Tracing.ErrorTrace("ChartDataCacheManager.RetrieveChartTradeDates() Query Failed. MarketID: [{0}], StartDate: {1:yyyy-MM-dd}, EndDate: {2:yyyy-MM-dd}, Error: {3}", psMarketID, pdtStartDate, pdtEndDate, ex.ToString)
        Finally
            ' Closes and disposes even when the query throws, leaving loList with whatever rows
            ' were added.
            CloseConnection(loConn)
        End Try

        Return loList
    End Function
 
    ''' <summary>
    ''' Inserts the given active-market records in one transaction, skipping any whose trade date is
    ''' not before the contract's current trade date. Each stored row also records that current
    ''' trade date in record_date.
    ''' </summary>
    Public Sub CacheActiveMarketData(poMarkets As ICollection(Of ActiveMarket))
        If mCacheMode = CacheMode.Disabled OrElse mCacheMode = CacheMode.ReadOnly Then Return

        Using loConn As SQLiteConnection = OpenCacheFile()
            If loConn Is Nothing OrElse loConn.State <> ConnectionState.Open Then Return

            ' Let's do this in a transaction, for integrity and to avoid enormous disk churn as each record is individually flushed, for speed.
            Using loTran As SQLiteTransaction = loConn.BeginTransaction()
                Using loCmd As SQLiteCommand = loConn.CreateCommand()
                    loCmd.Transaction = loTran
                    ' active_market's primary key is exchange, contract and trade date with ON
                    ' CONFLICT REPLACE, so a plain INSERT of an existing day overwrites its market
                    ' ID and record date.
                    loCmd.CommandText = "INSERT INTO active_market VALUES (?, ?, ?, ?, ?);"
                    Try
                        Dim liCount As Integer = 0
                        For Each loMarket As ActiveMarket In poMarkets
                            Dim loParam As SQLiteParameter

                            ' Ensure that we are not caching partial data in the situation where the market is transitioning from preopen to open state.
                            '   This is only possible (as the only time) where the data is prior to the current active period, and the current active period has been opened.
                            Dim ldtCurrentActivePeriod As Date = loMarket.Contract.GetTradeDate

                            ' Records for the current trade date or later are never stored. For
                            ' example, with a current trade date of day 10, a record for day 9 is
                            ' cached and a record for day 10 is skipped.
                            If loMarket.TradeDate >= ldtCurrentActivePeriod Then
                                Tracing.Trace("ChartDataCacheManager.CacheActiveMarketData(), Not caching potential partial data. Trade Date: {0:MM/dd/yyyy}", loMarket.TradeDate)
                            Else
                                ' Parameters are rebuilt for every stored record. The positional
                                ' order must match the column order of active_market in
                                ' CreateCacheFile.
                                loCmd.Parameters.Clear()

                                loParam = loCmd.CreateParameter()
                                loParam.DbType = DbType.[String]
                                loParam.Value = loMarket.Contract.Exchange.ExchangeID
                                loCmd.Parameters.Add(loParam)

                                loParam = loCmd.CreateParameter()
                                loParam.DbType = DbType.[String]
                                loParam.Value = loMarket.Contract.ContractID
                                loCmd.Parameters.Add(loParam)

                                loParam = loCmd.CreateParameter()
                                loParam.DbType = DbType.[String]
                                loParam.Value = loMarket.TradeDate.ToString("yyyy-MM-dd")
                                loCmd.Parameters.Add(loParam)

                                loParam = loCmd.CreateParameter()
                                loParam.DbType = DbType.[String]
                                loParam.Value = loMarket.MarketID
                                loCmd.Parameters.Add(loParam)

                                loParam = loCmd.CreateParameter()
                                loParam.DbType = DbType.[String]
                                ' record_date takes the contract's current trade date as it reads
                                ' at insert time, not the record's own trade date.
                                loParam.Value = loMarket.Contract.GetTradeDate.ToString("yyyy-MM-dd")
                                loCmd.Parameters.Add(loParam)

                                Dim liRows As Integer = loCmd.ExecuteNonQuery()
                                liCount += liRows
                            End If
                        Next

                        ' A single commit after the loop, so either every stored record lands or
                        ' none do.
                        loTran.Commit()

                        Tracing.InfoTrace("ChartDataCacheManager.CacheActiveMarketData(), Inserted {0} records into Active_Market cache as a batch.", liCount)
                    Catch ex As Exception
                        ' Any insert failure rolls back the whole batch and is only logged.
                        ' liCount is not reported in that case.
                        loTran.Rollback()

                        Tracing.WarnTrace("ChartDataCacheManager.CacheActiveMarketData(), Cache Insertion Failed: {0}", ex)

                    End Try
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Delegates with both session times set to midnight, which the query formats as '00:00'. Only
    ''' chart_data rows stored with those exact times give a data type.
    ''' </summary>
    Public Function RetrieveActiveMarketData(poContract As Contract, penDataType As ChartDataType, _
                                       pdtStartDate As Date, pdtEndDate As Date) As ICollection(Of ActiveMarket)
        Return RetrieveActiveMarketData(poContract, penDataType, New Date(2001, 1, 1, 0, 0, 0, 0), New Date(2001, 1, 1, 0, 0, 0, 0), _
            pdtStartDate, pdtEndDate)
    End Function

    ''' <summary>
    ''' Returns every active_market row for the contract's exchange and contract in the inclusive
    ''' date range. Each row carries the highest chart_data data type that matches the requested
    ''' type and session times, or -1 if there is none. Returns Nothing when disabled or unopenable;
    ''' a query failure is logged and returns the list built so far.
    ''' </summary>
    Public Function RetrieveActiveMarketData(poContract As Contract, penDataType As ChartDataType, _
                                             pdtStartTime As Date, pdtEndTime As Date, _
                                             pdtStartDate As Date, pdtEndDate As Date) As ICollection(Of ActiveMarket)
        If mCacheMode = CacheMode.Disabled Then Return Nothing

        Using loConn As SQLiteConnection = OpenCacheFile()
            If loConn Is Nothing OrElse loConn.State <> ConnectionState.Open Then Return Nothing

            Dim loList As New List(Of ActiveMarket)

            Try
                ' The outer left join keeps active_market rows that have no matching chart data;
                ' for those the data_type column is NULL. Because the inner query filters on one
                ' data type, max returns that type for every matched day.
                Dim lsQuery As String = _
                    String.Format("SELECT a.market_id, a.trade_date, b.data_type FROM active_market a LEFT OUTER JOIN ( SELECT a.market_id market_id, a.trade_date trade_date, max(b.data_type) data_type FROM active_market a LEFT OUTER JOIN chart_data b ON a.market_id = b.market_id AND a.trade_date = b.trade_date WHERE b.data_type = {2} AND b.start_time = '{3:HH:mm}' AND b.end_time = '{4:HH:mm}' GROUP BY a.market_id, a.trade_date HAVING a.exchange_id = @exchange_id AND a.contract_id = @contract_id AND a.trade_date >= '{0:yyyy-MM-dd}' AND a.trade_date <= '{1:yyyy-MM-dd}' ) b ON b.market_id = a.market_id AND b.trade_date = a.trade_date WHERE a.exchange_id = @exchange_id AND a.contract_id = @contract_id AND a.trade_date >= '{0:yyyy-MM-dd}' AND a.trade_date <= '{1:yyyy-MM-dd}';", pdtStartDate, pdtEndDate, CInt(penDataType), pdtStartTime, pdtEndTime)

                Using loTable As DataTable = New DataTable()
                    Using loAdapter As New SQLiteDataAdapter(lsQuery, loConn)
                        loAdapter.SelectCommand.Parameters.AddWithValue("@exchange_id", poContract.Exchange.ExchangeID)
                        loAdapter.SelectCommand.Parameters.AddWithValue("@contract_id", poContract.ContractID)
                        loAdapter.Fill(loTable)
                    End Using

                    For Each loRow As DataRow In loTable.Rows
                        Try
                            Dim lsMarketID As String = CType(loRow(0), String)
                            Dim lsTradeDateRaw As String = CType(loRow(1), String)
                            ' The NULL data type from an unmatched join becomes -1 in the
                            ' ActiveMarket record.
                            Dim liDataType As Int32 = CInt(IIf(loRow(2) Is DBNull.Value, -1, loRow(2)))
                            Dim ldtTradeDate As DateTime = Date.ParseExact(lsTradeDateRaw, "yyyy-MM-dd", CultureInfo.CurrentCulture)
                            ldtTradeDate = New DateTime(ldtTradeDate.Year, ldtTradeDate.Month, ldtTradeDate.Day, 0, 0, 0)
                            Dim loMarketRecord As New ActiveMarket(ldtTradeDate, poContract, lsMarketID, liDataType)
                            loList.Add(loMarketRecord)
                        Catch ex As Exception
                            Tracing.WarnTrace("ChartDataCacheManager.RetrieveActiveMarketData(), Error parsing row data from active_market: {0}", ex.ToString)
                        End Try
                    Next
                End Using
            Catch ex As Exception
                Tracing.ErrorTrace("ChartDataCacheManager.RetrieveActiveMarketData() Query Failed. ExchangeID: {0}, ContractID: {1}, StartDate: {2:yyyy-MM-dd}, EndDate: {3:yyyy-MM-dd}, Error: {4}", poContract.Exchange.ExchangeID, poContract.ContractID, pdtStartDate, pdtEndDate, ex.ToString)
            End Try

            ' The list is returned from inside the Using, so the connection is disposed after the
            ' value is taken.
            Return loList
        End Using
    End Function
#End Region
#End Region

#Region "Internal Cache Methods"
    ''' <summary>
    ''' Brings the file at the given path to a usable state. A missing file is created with the
    ''' current schema. A file whose user_version differs is deleted and recreated. A current file
    ''' has old rows purged by data type. Problems are logged, not thrown, because this runs from
    ''' the shared constructor.
    ''' </summary>
    Public Shared Sub CheckCacheFile(psCacheFile As String)
        If Not File.Exists(psCacheFile) Then
            Dim loNewConn As SQLiteConnection = CreateCacheFile(psCacheFile)
            If loNewConn IsNot Nothing Then loNewConn.Dispose()
        Else
            Dim loConn As New SQLiteConnection()
            loConn.ConnectionString = _
                String.Format("Data Source={0};New=False;Compress=False;Synchronous=Off;UTF8Encoding=False;Version=3", psCacheFile)

            Try
                loConn.Open()
                'If opened, check database version
                Dim liDBVersion As Integer = 0
                Using loCmd As SQLiteCommand = loConn.CreateCommand()
                    loCmd.CommandText = "PRAGMA user_version;"
                    Dim loObj As Object = loCmd.ExecuteScalar()
                    If Not loObj Is Nothing AndAlso IsNumeric(loObj) Then liDBVersion = CInt(loObj)
                End Using

                ' On a version match, purging uses 90 days of retention for ticks, levels and
                ' quotes and 365 days for bars, each in its own transaction on this connection.
                If liDBVersion <> DATABASE_VERSION Then
                    'Existing file is wrong version, need to rebuild
                    Tracing.ErrorTrace("ChartDataCacheManager.CheckCacheFile(), Existing cache file is version {0}, version {1} is required. Deleting old cache file.", liDBVersion, DATABASE_VERSION)
                    loConn.Dispose()
                    loConn = Nothing

                    Try
                        File.Delete(psCacheFile)
                        ' The new connection is assigned to loConn so the Finally block disposes
                        ' it.
                        loConn = CreateCacheFile(psCacheFile)
                    Catch ex As Exception
                        Tracing.ErrorTrace("ChartDataCacheManager.CheckCacheFile(), Failed to delete/re-create existing cache file. Please delete the file manually. {0}", ex)
                    End Try
                Else
                    'Perform any needed purging of date (note could move to thread)
                    PurgeOldData(loConn, ChartDataType.Ticks, 90)
                    PurgeOldData(loConn, ChartDataType.Bars, 365)
                    PurgeOldData(loConn, ChartDataType.Levels, 90)
                    PurgeOldData(loConn, ChartDataType.Quotes, 90)
                End If
            Catch ex As Exception
                Tracing.ErrorTrace("ChartDataCacheManager.CheckCacheFile(), Failed to open cache file '{0}' : {1}", psCacheFile, ex)
            Finally
                ' Disposes either the original connection or the one returned by CreateCacheFile,
                ' and does nothing if both were cleared.
                If Not loConn Is Nothing Then loConn.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns an open connection that the caller must dispose, or Nothing. A missing file is
    ''' created and returned open. A version mismatch or open failure gives Nothing and leaves the
    ''' file as it is.
    ''' </summary>
    Private Function OpenCacheFile() As SQLiteConnection
        'If not existing create it
        If Not File.Exists(mCacheFile) Then
            ' The connection from CreateCacheFile is already open, carries the new schema and is
            ' returned without a version check.
            Return CreateCacheFile(mCacheFile)
        End If

        Dim loConn As New SQLiteConnection()
        loConn.ConnectionString = _
            String.Format("Data Source={0};New=False;Compress=False;Synchronous=Off;UTF8Encoding=False;Version=3", mCacheFile)

        Try
            loConn.Open()
            'If opened, check database version
            Dim liDBVersion As Integer = 0
            Using loCmd As SQLiteCommand = loConn.CreateCommand()
                loCmd.CommandText = "PRAGMA user_version;"
                Dim loObj As Object = loCmd.ExecuteScalar()
                If Not loObj Is Nothing AndAlso IsNumeric(loObj) Then liDBVersion = CInt(loObj)
            End Using

            ' On a mismatch the connection is dropped and Nothing is returned. Each caller then
            ' returns its empty or default result, and the file stays in place.
            If liDBVersion <> DATABASE_VERSION Then
                'Existing file is wrong version, need to rebuild
                Tracing.ErrorTrace("ChartDataCacheManager.OpenCacheFile(), Existing cache file is version {0}, version {1} is required. Deleting old cache file.", liDBVersion, DATABASE_VERSION)
                loConn.Dispose()
                loConn = Nothing
            End If
        Catch ex As Exception
            ' An open failure is treated like a version mismatch: the method logs it and returns
            ' Nothing instead of throwing.
            loConn.Dispose()
            loConn = Nothing
            Tracing.ErrorTrace("ChartDataCacheManager.OpenCacheFile(), Failed to open cache file '{0}' : {1}", mCacheFile, ex)
        End Try

        Return loConn
    End Function

    ''' <summary>
    ''' Safely close connection.
    ''' </summary>
    Public Sub CloseConnection(poConn As SQLiteConnection)
        ' Close and Dispose are each wrapped in their own Try, so an error in either is ignored
        ' and the call never throws.
        If poConn IsNot Nothing Then
            Try
                If poConn.State = ConnectionState.Open Then
                    poConn.Close()
                End If
            Catch ex As Exception
            End Try
            Try
                poConn.Dispose()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates a new file with the current schema and returns it as an open connection owned by the
    ''' caller. It returns Nothing if an existing file cannot be deleted, the file cannot be opened,
    ''' or the schema cannot be created. In the last case the partial file is also deleted.
    ''' </summary>
    Private Shared Function CreateCacheFile(psCacheFile As String) As SQLiteConnection
        ' An existing file at the path is always deleted first, so calling this discards any
        ' cached data.
        If File.Exists(psCacheFile) Then
            Try
                File.Delete(psCacheFile)
            Catch ex As Exception
                Tracing.ErrorTrace("ChartDataCacheManager.CreateCacheFile(), Attempt to delete stale cache file failed: {0}", ex)
                Return Nothing
            End Try
        End If

        Dim loConn As New SQLiteConnection()
        ' New=True tells the provider to create a new database file. Unlike the other connection
        ' strings, this one does not turn off synchronous writes.
        loConn.ConnectionString = _
            String.Format("Data Source={0};New=True;UTF8Encoding=False;Version=3", psCacheFile)

        Try
            loConn.Open()
        Catch ex As Exception
            loConn.Dispose()
            Tracing.ErrorTrace("ChartDataCacheManager.CreateCacheFile(), Failed to create cache file '{0}' : {1}", psCacheFile, ex)
            Return Nothing
        End Try

        Try
            Dim loCmd As SQLiteCommand = loConn.CreateCommand()
            ' SQLite only applies auto_vacuum before any table exists, so this must stay ahead of
            ' the CREATE TABLE statements.
            loCmd.CommandText = "PRAGMA auto_vacuum=full;"
            loCmd.ExecuteNonQuery()
            ' Stamps the schema version that CheckCacheFile and OpenCacheFile compare with
            ' DATABASE_VERSION.
            loCmd.CommandText = "PRAGMA user_version=" & DATABASE_VERSION.ToString & ";"
            loCmd.ExecuteNonQuery()

            'Create table for active markets
            loCmd.CommandText = "CREATE TABLE active_market (exchange_id STRING, contract_id STRING, trade_date STRING, market_id STRING, record_date STRING, PRIMARY KEY(exchange_id, contract_id, trade_date) ON CONFLICT REPLACE);"
            loCmd.ExecuteNonQuery()
            'Create table for batch data
            loCmd.CommandText = "CREATE TABLE chart_batch_data (exchange_id STRING, id STRING, data_type INTEGER, session STRING, trade_date STRING, market_id STRING, ttv INTEGER, data_format INTEGER, data_len INTEGER, data_compressed INTEGER, data BLOB, PRIMARY KEY(exchange_id, id, data_type, session, trade_date) ON CONFLICT REPLACE);"
            loCmd.ExecuteNonQuery()
            'Create table for batch dates
            loCmd.CommandText = "CREATE TABLE chart_batch_dates (exchange_id STRING, id STRING, data_type INTEGER, session STRING, start_date STRING, end_date STRING, PRIMARY KEY(exchange_id, id, data_type, session, start_date) ON CONFLICT REPLACE);"
            loCmd.ExecuteNonQuery()
            'Create table for chart generations
            loCmd.CommandText = "CREATE TABLE cache_generation (exchange_id STRING, generation STRING, PRIMARY KEY(exchange_id) ON CONFLICT REPLACE);"
            loCmd.ExecuteNonQuery()
        Catch ex As Exception
            Tracing.ErrorTrace("ChartDataCacheManager.CreateCacheFile(), Error initializing cache file '{0}' : {1}", psCacheFile, ex)
            loConn.Dispose()
            loConn = Nothing
            ' Removes the half-built file so the next open attempt starts again from nothing.
            If File.Exists(psCacheFile) Then
                Try
                    File.Delete(psCacheFile)
                Catch ex2 As Exception
                End Try
            End If
            Return Nothing
        End Try

        Return loConn

    End Function

    ''' <summary>
    ''' Deletes rows older than piDays for one data type, all in one transaction on the given
    ''' connection. Dates stored as yyyy-MM-dd text compare in calendar order, so plain string
    ''' comparison against the cutoff works. Failures are logged and the transaction is disposed
    ''' uncommitted.
    ''' </summary>
    Private Shared Sub PurgeOldData(poConn As SQLiteConnection, penDataType As ChartDataType, piDays As Integer)
        Dim loTran As SQLiteTransaction = poConn.BeginTransaction()

        Try
            ' For example, with piDays 90 the cutoff is the current time minus 90 days. Rows whose
            ' trade_date or end_date text sorts before that day are deleted.
            Dim ldtCutoff As DateTime = HighResolutionDateTime.Now.AddDays(-1 * piDays)

            Using loCmd As SQLiteCommand = poConn.CreateCommand()
                loCmd.Transaction = loTran

                ' Batch rows are removed by trade date. A row exactly on the cutoff day is kept,
                ' because the test is strictly less than.
                loCmd.CommandText = _
                    String.Format("DELETE FROM chart_batch_data WHERE data_type = {0} AND trade_date < '{1:yyyy-MM-dd}';", CInt(penDataType), ldtCutoff)

                Dim liRows As Integer = loCmd.ExecuteNonQuery()
            End Using

            Using loCmd As SQLiteCommand = poConn.CreateCommand()
                loCmd.Transaction = loTran

                ' Spans that end before the cutoff are dropped completely.
                loCmd.CommandText = _
                    String.Format("DELETE FROM chart_batch_dates WHERE data_type = {0} AND end_date < '{1:yyyy-MM-dd}';", CInt(penDataType), ldtCutoff)

                Dim liRows As Integer = loCmd.ExecuteNonQuery()
            End Using

            ' Okay, now update the start date of spans that cross our cutoff date
            Using loCmd As SQLiteCommand = poConn.CreateCommand()
                loCmd.Transaction = loTran

                ' Spans that start before the cutoff but were not deleted above must cross it.
                ' Their start moves up to the cutoff day, so the span no longer claims days whose
                ' data was just deleted.
                loCmd.CommandText =
                    String.Format("UPDATE chart_batch_dates SET start_date = '{1:yyyy-MM-dd}' WHERE data_type = {0} AND start_date < '{1:yyyy-MM-dd}';", CInt(penDataType), ldtCutoff)

                Dim liRows As Integer = loCmd.ExecuteNonQuery()
            End Using
            loTran.Commit()

            If goSwitchTrace.TraceInfo Then
                Tracing.InfoTrace("ChartDataCacheManager.PurgeOldData(), Purged data type {0} older than {1} days.", penDataType, piDays)
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ChartDataCacheManager.PurgeOldData(), Query failed purging data type {0} older than {1} days. Error: {2}", penDataType, piDays, ex)
        Finally
            ' If Commit was not reached, disposing the transaction discards the partial deletes.
            loTran.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' For each exchange in the message, deletes all of its batch data, spans and active-market
    ''' rows, then records the message's generation for it. Everything runs in one transaction, so a
    ''' failure keeps all exchanges' existing data.
    ''' </summary>
    Public Sub PurgeExpiredCacheGenerations(poMsg As MsgChartCacheGeneration)
        'If cache disabled do nothing.
        If mCacheMode = CacheMode.Disabled OrElse mCacheMode = CacheMode.ReadOnly Then Return

        'Attempt to open the cache...
        Dim loConn As SQLiteConnection = OpenCacheFile()

        If loConn Is Nothing OrElse loConn.State <> ConnectionState.Open Then Return

        Dim loTran As SQLiteTransaction = loConn.BeginTransaction()

        'First purge any expired data
        Try
            ' The purge is by exchange only and ignores the generation value, so every cached row
            ' for a listed exchange goes, whatever its age.
            For Each loGen As MsgChartCacheGeneration.ExchangeGeneration In poMsg.ExchangeGenerations
                'Purge any data
                Tracing.InfoTrace("ChartDataCacheManager.PurgeExpiredCacheGenerations(), Purging ExchangeID: {0}, Generation: {1:MM/dd/yyyy HH:mm:ss}",
                              loGen.ExchangeID, loGen.Generation)
                Using loCmd As SQLiteCommand = loConn.CreateCommand()
                    loCmd.Transaction = loTran

                    loCmd.CommandText = "DELETE FROM chart_batch_data WHERE exchange_id = @exchange_id"
                    loCmd.Parameters.AddWithValue("@exchange_id", loGen.ExchangeID)

                    loCmd.ExecuteNonQuery()
                End Using

                Using loCmd As SQLiteCommand = loConn.CreateCommand()
                    loCmd.Transaction = loTran

                    loCmd.CommandText = "DELETE FROM chart_batch_dates WHERE exchange_id = @exchange_id"
                    loCmd.Parameters.AddWithValue("@exchange_id", loGen.ExchangeID)

                    loCmd.ExecuteNonQuery()
                End Using

                Using loCmd As SQLiteCommand = loConn.CreateCommand()
                    loCmd.Transaction = loTran

                    loCmd.CommandText = "DELETE FROM active_market WHERE exchange_id = @exchange_id"
                    loCmd.Parameters.AddWithValue("@exchange_id", loGen.ExchangeID)

                    loCmd.ExecuteNonQuery()
                End Using

                'Upsert latest generation
                Using loCmd As SQLiteCommand = loConn.CreateCommand()
                    loCmd.Transaction = loTran
                    ' Written in the same invariant text format as CacheChartBatchData, so
                    ' RetrieveMaxCacheGeneration can parse it.
                    loCmd.CommandText = "REPLACE INTO cache_generation VALUES (?, ?)"

                    Dim loParam As SQLiteParameter
                    loParam = loCmd.CreateParameter()
                    loParam.DbType = DbType.String
                    loCmd.Parameters.Add(loParam)

                    loParam = loCmd.CreateParameter()
                    loParam.DbType = DbType.String
                    loCmd.Parameters.Add(loParam)

                    loParam = loCmd.Parameters(0)
                    loParam.Value = loGen.ExchangeID
                    loParam = loCmd.Parameters(1)
                    loParam.Value = loGen.Generation.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture)

                    loCmd.ExecuteNonQuery()
                End Using
            Next

            ' Committing once after the loop keeps the deletes and generation updates of all
            ' exchanges together.
            loTran.Commit()

        Catch ex As Exception
            Tracing.ErrorTrace("ChartDataCacheManager.PurgeExpiredCacheGenerations(), " &
                            " Error: {0}", ex)
        Finally
            ' The transaction is disposed before the connection that owns it.
            loTran.Dispose()
            loConn.Dispose()
        End Try
    End Sub
#End Region

#Region "Cache Metrics"
    ''' <summary>
    ''' Size figures in bytes for the cache file, its configured limit, and the free space on the
    ''' file's drive.
    ''' </summary>
    Private Class CacheMetrics
        Public CurrentSize As Long
        Public MaxSize As Long
        Public DiskFreeBytes As Long
        Public ExpectedGrowth As Long

        Public Sub New()
        End Sub

        Public ReadOnly Property CacheAvail As Long
            Get
                ' The room left is the smaller of the limit and the free disk space, minus the
                ' file's size. For example, a 5,120,000 limit, 2,000,000 free and a 1,500,000-byte
                ' file give 500,000. Free space of -1, set when it cannot be read, makes the
                ' result negative.
                Return Math.Min(MaxSize, DiskFreeBytes) - CurrentSize
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Fills the metrics from the configured limit, the current file length and the Win32
    ''' free-space call for the drive root of mCacheFile.
    ''' </summary>
    Private Function GetCacheMetrics() As CacheMetrics
        Dim loMetrics As New CacheMetrics

        loMetrics.MaxSize = GetConfiguredDiskCacheLimit()

        'Get cache file size
        loMetrics.CurrentSize = GetCacheDiskSize(mCacheFile)

        'Get disk free space
        Dim lsRoot As String = Path.GetPathRoot(mCacheFile)

        Dim bytesAvailableToCaller As Long
        Dim totalNumOfBytes As Long

        ' The fourth ByRef argument writes the drive's total free bytes straight into the metrics
        ' field.
        If GetDiskFreeSpaceEx(lsRoot, bytesAvailableToCaller, totalNumOfBytes, loMetrics.DiskFreeBytes) Then
            If goSwitchTrace.TraceVerbose Then
                Trace.WriteLine(
                    String.Format(
                        "ChartDataCacheManager::CheckCacheSize Disk Total Bytes: {0}, Free Bytes Available: {1}",
                        totalNumOfBytes, loMetrics.DiskFreeBytes), "T4API")
            End If
        Else
            Trace.WriteLine("ChartDataCacheManager::CheckCacheSize Error reading available disk space. Placing cache in read-only mode.",
                             "Error")
            ' -1 marks free space as unknown, which makes CacheAvail negative.
            loMetrics.DiskFreeBytes = -1
        End If

        Return loMetrics
    End Function

    ''' <summary>
    ''' Builds the full path of the cache file. It uses the ChartDataCachePath setting first, then
    ''' the folder derived from DataPath, then a Cache folder beside the calling assembly. It
    ''' appends the fixed file name and returns String.Empty if the folder cannot be created.
    ''' </summary>
    Public Shared Function GetConfiguredDiskCache() As String
        Dim lsCacheFile As String = ConfigurationManager.AppSettings("ChartDataCachePath")
        If lsCacheFile Is Nothing OrElse lsCacheFile = String.Empty Then
            lsCacheFile = GetCommonAppDataPath()
        End If
        If lsCacheFile Is Nothing OrElse lsCacheFile = String.Empty Then
            lsCacheFile = GetLegacyPath()
        End If

        ' GetFullPath resolves a relative setting against the current directory, and the separator
        ' is appended so the file name can be added directly.
        lsCacheFile = Path.GetFullPath(lsCacheFile) & Path.DirectorySeparatorChar

        If Not Directory.Exists(lsCacheFile) Then
            Try
                Directory.CreateDirectory(lsCacheFile)
            Catch ex As Exception
                Trace.WriteLine("ChartDataManager::GetConfiguredDiskCache Error: Unable to create folder for cache file: " & ex.ToString,
                                "Error")
                ' The empty result reaches CheckCacheFile from the shared constructor, and nothing
                ' further here handles it.
                Return String.Empty
            End Try
        End If

        ' Only a folder is configured; the file name is always this fixed one.
        lsCacheFile = lsCacheFile & "chart_data.api.dat"

        lsCacheFile = Path.GetFullPath(lsCacheFile)

        Return lsCacheFile
    End Function

    ''' <summary>
    ''' Returns the Cache folder next to the calling assembly's file location, or String.Empty when
    ''' the code base is not a file URI.
    ''' </summary>
    Private Shared Function GetLegacyPath() As String
        Dim lsCacheFolder As String = String.Empty
        ' GetCallingAssembly reports the assembly that called this method; because this is a
        ' private member of the same class, that caller is this class's own assembly.
        Dim pathUri As Uri = New Uri(Reflection.Assembly.GetCallingAssembly().GetName().CodeBase)
        If pathUri.Scheme = Uri.UriSchemeFile Then
            lsCacheFolder = Path.GetDirectoryName(pathUri.LocalPath)
        Else
            Return String.Empty
        End If

        lsCacheFolder = lsCacheFolder & Path.DirectorySeparatorChar & "Cache\"

        Return lsCacheFolder
    End Function

    ''' <summary>
    ''' Expands the DataPath setting into a Cache folder, or returns String.Empty when the setting
    ''' is absent or empty or the expansion throws.
    ''' </summary>
    Private Shared Function GetCommonAppDataPath() As String
        Dim fPath As String = String.Empty

        Try
            Dim lsDataPath As String = ConfigurationManager.AppSettings("DataPath")
            If lsDataPath <> "" Then
                ' Replaces the two folder tokens with the special folders, minus any trailing
                ' backslash. For example, "%CommonApplicationData%\App\%ServerType%" with
                ' ServerType "X" becomes that common folder followed by "\App\X".
                lsDataPath = lsDataPath.Replace("%CommonApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd("\"c))
                lsDataPath = lsDataPath.Replace("%LocalApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).TrimEnd("\"c))

                Dim lsServerType As String = Trim(ConfigurationManager.AppSettings("ServerType"))
                lsDataPath = lsDataPath.Replace("%ServerType%", lsServerType)

                ' Any trailing backslash is trimmed so the result always ends in exactly one
                ' "\Cache\".
                fPath = lsDataPath.TrimEnd("\"c) & "\Cache\"
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ChartDataCacheManager.GetCommonAppDataPath(), Error: {0}", ex)
        End Try

        Return fPath
    End Function

    ''' <summary>
    ''' The ChartDataCacheDiskLimit setting is in kilobytes. For example, "10240" gives 10,485,760
    ''' bytes. A missing, non-numeric or overflowing value falls back to 5,120,000, which is used as
    ''' a byte count as it stands.
    ''' </summary>
    Public Shared Function GetConfiguredDiskCacheLimit() As Long
        Dim lsCacheLimit As String = ConfigurationManager.AppSettings("ChartDataCacheDiskLimit")
        If (lsCacheLimit Is Nothing OrElse Not IsNumeric(lsCacheLimit)) Then
            Return 5120000L
        End If

        Try
            ' IsNumeric can accept text that Int64.Parse rejects, and a large value can overflow
            ' when multiplied, so both cases land in the Catch and use the default.
            Return Int64.Parse(lsCacheLimit) * 1024L
        Catch ex As Exception
            Return 5120000L
        End Try
    End Function

    ''' <summary>
    ''' The cache counts as enabled unless the ChartDataCacheEnabled setting is "false" in any
    ''' letter case. A missing setting or any other value, such as "no", returns True.
    ''' </summary>
    Public Shared Function GetConfiguredDiskCacheEnabled() As Boolean
        Dim lsCacheEnabled As String = ConfigurationManager.AppSettings("ChartDataCacheEnabled")
        If (lsCacheEnabled Is Nothing OrElse lsCacheEnabled.ToLower() <> "false") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the file length in bytes, or 0 when no file exists at the path.
    ''' </summary>
    Public Shared Function GetCacheDiskSize(filename As String) As Long
        Dim loInfo As New IO.FileInfo(filename)
        If loInfo.Exists Then
            Return loInfo.Length
        End If
        Return 0
    End Function
#End Region

#Region "Helper Classes"
    ''' <summary>
    ''' One row from RetrieveChartTradeDates: a trade date at midnight, the market ID that was asked
    ''' for, and the data type, with -1 when the row had none.
    ''' </summary>
    Public Class MarketInfo
        Public ReadOnly TradeDate As Date
        Public ReadOnly MarketID As String
        Public ReadOnly DataType As Int32

        Public Sub New(pdtTradeDate As Date, psMarketID As String, piDataType As Int32)
            Me.TradeDate = pdtTradeDate
            Me.MarketID = psMarketID
            Me.DataType = piDataType
        End Sub
    End Class

    ''' <summary>
    ''' One active-market record. CacheActiveMarketData reads its contract, trade date and market
    ''' ID. RetrieveActiveMarketData fills DataType from the chart_data join, with -1 when nothing
    ''' matched.
    ''' </summary>
    Public Class ActiveMarket
        Public ReadOnly TradeDate As Date
        Public ReadOnly Contract As Contract
        Public ReadOnly MarketID As String
        Public ReadOnly DataType As Int32

        Public Sub New(pdtTradeDate As Date, poContract As Contract, psMarketID As String, piDataType As Int32)
            Me.TradeDate = pdtTradeDate
            Me.Contract = poContract
            Me.MarketID = psMarketID
            Me.DataType = piDataType
        End Sub

        ''' <summary>
        ''' Sets DataType to -1, the same marker the readers use for no matching chart data.
        ''' </summary>
        Public Sub New(pdtTradeDate As Date, poContract As Contract, psMarketID As String)
            Me.TradeDate = pdtTradeDate
            Me.Contract = poContract
            Me.MarketID = psMarketID
            Me.DataType = -1
        End Sub
    End Class
#End Region
End Class
