' Reads recorded market data (trades, quotes, bars, TPOs, settlements, mode changes and market
' definitions) from three formats: the compact length-prefixed T4Bin binary format,
' comma-separated CSV text, or tab-separated T4C text, one record per Read call. The shared
' factory functions pick ChartDataReaderBin or ChartDataReaderText from the requested format or
' from a zip entry's extension, and the protected constructors open the matching BinaryReader or
' TextReader. Each Read decodes the next record into a per-market ChartDataState, many fields as
' deltas against that state, and sets Change to the kind of record decoded. The public properties
' then describe the current market's state until the next Read. A time cutoff ends reading at the
' first timed record at or after it, and GetConvertedReader and ConvertToWriters drive Read to the
' end, replaying each change into ChartDataWriter instances to produce another data type or
' format.
Imports System.IO
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports System.Globalization

Namespace T4
	''' <summary>
	''' Base reader for all three formats. Callers get an instance through GetChartDataReader, call
	''' Read until it returns False, and after each successful Read inspect Change and the
	''' properties belonging to that kind of change. Fields of other kinds keep whatever earlier
	''' records left in them. Dispose closes whichever reader was opened and, with it, the
	''' underlying stream.
	''' </summary>
	Public MustInherit Class ChartDataReader
		Implements IDisposable

		''' <summary>
		''' Set only for the CSV and T4C formats; for T4Bin it stays Nothing and BinReader is used
		''' instead.
		''' </summary>
		Protected ReadOnly TextReader As TextReader
		''' <summary>
		''' Set only for T4Bin. ReadT4Bin relies on its BaseStream supporting Position and Seek,
		''' both to bound reading and to skip the unread tail of each length-prefixed record.
		''' </summary>
		Protected ReadOnly BinReader As BinaryReader

		''' <summary>
		''' Byte length of the data behind the reader. ReadT4Bin uses it as the end-of-data bound,
		''' and ReadOrderVolumes uses it to cap a declared count. For text sources it is recorded,
		''' but the text parsers never consult it.
		''' </summary>
		Private mlStreamLength As Long

		''' <summary>
		''' Per-market decoding state, keyed by market ID. Several keys may point at the same
		''' ChartDataState object when GetMarketState reuses the empty-ID state for a newly named
		''' market in a reader that is not yet consolidated.
		''' </summary>
		Private moMarketState As New Dictionary(Of String, ChartDataState)

		Public ReadOnly FormatType As ChartDataFormat
		''' <summary>
		''' Passed to ChartFormat.GetBarStartTime so the binary bar records, which store only a
		''' close time, can derive each bar's start time from the bar period.
		''' </summary>
		Public ReadOnly DataType As ChartDataType
		''' <summary>
		''' Once True it stays True for the life of the reader. ReadT4Bin checks it before anything
		''' else, so no record is decoded after the end of the data or the time cutoff has been
		''' reached.
		''' </summary>
		Protected mbEof As Boolean = False
		''' <summary>
		''' Taken from a binary Start record: the 32-bit version when the record carries one, or 0
		''' for the older Start layout that holds only the trade date.
		''' </summary>
		Private miBinVersion As Integer = 1
		''' <summary>
		''' Kind of the record decoded by the last Read. Its initial None value also lets
		''' GetConvertedReader recognise a binary reader that has not been read yet.
		''' </summary>
		Private menChange As ChartDataChange = ChartDataChange.None
		''' <summary>
		''' Trade date passed to the constructor. It is replaced by the date in a binary Start
		''' record, a CSV 'e' line, or a T4C trade-date line that carries a date.
		''' </summary>
		Private mdtTradeDate As Date = Date.MinValue
		''' <summary>
		''' The current market's state. Every property reads through it, so after a market switch
		''' the properties describe the newly selected market. Constructors set it first, so it is
		''' never Nothing once construction finishes.
		''' </summary>
		Private moMktState As ChartDataState = Nothing

        ''' <summary>
        ''' Fixed cutoff date used by the converters. For trade dates after it every trade is
        ''' converted, while for earlier trade dates only trades recorded in Open or PreClosed mode
        ''' are kept and counted.
        ''' </summary>
        Public ReadOnly mcdNoPreOpenIndicators As DateTime = New DateTime(2009, 8, 8)
		''' <summary>
		''' Cutoff in ticks. A timed record whose resolved time is not strictly below this value
		''' ends the read. Callers that want no cutoff pass Date.MaxValue, whose ticks no real
		''' record time reaches.
		''' </summary>
		Private ReadOnly mlMostRecentAllowedTime As Long

		''' <summary>
		''' Set by a binary End record or a CSV 'x' line. Once set, GetMarketState gives each newly
		''' seen market its own state instead of sharing the empty-ID state.
		''' </summary>
		Private mbConsolidated As Boolean = False
		''' <summary>
		''' CSV only, taken from the fourth field of an 'e' line. When True, prices are parsed as
		''' invariant decimals; otherwise they are integer tick counts converted with
		''' Price.FromTicks.
		''' </summary>
		Private mbDecimal As Boolean = False
		''' <summary>
		''' Tag of the last binary record that had a non-zero length, exposed through LastTag. It
		''' stays -1 until such a record is read, and the text parsers never set it.
		''' </summary>
		Private miLastTag As Integer = -1

		''' <summary>
		''' Maps the integer keys introduced by StringKey records to market IDs, so later
		''' StringKeyIndex records can switch market with a short key instead of repeating the full
		''' ID.
		''' </summary>
		Private moMarketKey As New Dictionary(Of Integer, String)

		'-----------------------------------------------------------------------------
		'	Create a new instance of the correct chartdatareader for reading
		'	Similar to the ChartDataWriter.New Method.
		'-----------------------------------------------------------------------------
		Public Shared Function GetChartDataReader(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType) As ChartDataReader
			' Leaving out the cutoff passes Date.MaxValue, so in practice reading continues to the
			' end of the data.
			Return GetChartDataReader(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
		End Function

		''' <summary>
		''' Without a market ID the reader starts on the empty market ID. Until the data is marked
		''' consolidated, markets named later share that one state (see GetMarketState).
		''' </summary>
		Public Shared Function GetChartDataReader(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType) As ChartDataReader
			Return GetChartDataReader(poStream, pdTradeDate, penFormatType, penDataType, Date.MaxValue)
		End Function

		''' <summary>
		''' Stream input accepts every format: T4Bin gets the binary subclass, and any other format
		''' value gets the text subclass.
		''' </summary>
		Public Shared Function GetChartDataReader(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader
			If penFormatType = ChartDataFormat.T4Bin Then
				Return New ChartDataReaderBin(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
			Else
				Return New ChartDataReaderText(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
			End If
		End Function

        ''' <summary>
        ''' Same dispatch as the overload above, with String.Empty as the starting market ID.
        ''' </summary>
        Public Shared Function GetChartDataReader(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader
            If penFormatType = ChartDataFormat.T4Bin Then
                Return New ChartDataReaderBin(poStream, pdTradeDate, String.Empty, penFormatType, penDataType, pdMostRecentAllowedTime)
            Else
                Return New ChartDataReaderText(poStream, pdTradeDate, String.Empty, penFormatType, penDataType, pdMostRecentAllowedTime)
            End If
        End Function

		Public Shared Function GetChartDataReader(ByVal psData() As Byte, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType) As ChartDataReader
            ' Byte arrays can only carry T4Bin here; see the overload taking a cutoff for the
            ' check.
            Return GetChartDataReader(psData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
		End Function

		Public Shared Function GetChartDataReader(ByVal psData() As Byte, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType) As ChartDataReader
			Return GetChartDataReader(psData, pdTradeDate, penFormatType, penDataType, Date.MaxValue)
		End Function

		''' <summary>
		''' A byte array is only ever decoded as binary. Any other format is rejected with an
		''' ApplicationException rather than being read as text.
		''' </summary>
		Public Shared Function GetChartDataReader(ByVal parrData() As Byte, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader
			If penFormatType = ChartDataFormat.T4Bin Then
				Return New ChartDataReaderBin(parrData, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
			Else
				Throw New ApplicationException("ChartDataReader.GetChartDataReader(), Requested a text reader for binary data.")
			End If
		End Function

		Public Shared Function GetChartDataReader(ByVal parrData() As Byte, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader
			If penFormatType = ChartDataFormat.T4Bin Then
				' Same as the overload above, starting on the empty market ID.
				Return New ChartDataReaderBin(parrData, pdTradeDate, String.Empty, penFormatType, penDataType, pdMostRecentAllowedTime)
			Else
				Throw New ApplicationException("ChartDataReader.GetChartDataReader(), Requested a text reader for binary data.")
			End If
		End Function

		Public Shared Function GetChartDataReader(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType) As ChartDataReader
            ' Strings can only carry the text formats; see the overload taking a cutoff for the
            ' check.
            Return GetChartDataReader(psData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
		End Function

		Public Shared Function GetChartDataReader(ByVal psData As String, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType) As ChartDataReader
			Return GetChartDataReader(psData, pdTradeDate, penFormatType, penDataType, Date.MaxValue)
		End Function

		''' <summary>
		''' Strings are only read as text. Asking for T4Bin throws, because this class reads binary
		''' data only from streams or byte arrays.
		''' </summary>
		Public Shared Function GetChartDataReader(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader
			If penFormatType = ChartDataFormat.T4Bin Then
				Throw New ApplicationException("ChartDataReader.GetChartDataReader(), Requested a binary reader for text data.")
			Else
				Return New ChartDataReaderText(psData, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
			End If
        End Function

		Public Shared Function GetChartDataReader(ByVal psData As String, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader
			If penFormatType = ChartDataFormat.T4Bin Then
				Throw New ApplicationException("ChartDataReader.GetChartDataReader(), Requested a binary reader for text data.")
			Else
				' Same as the overload above, starting on the empty market ID.
				Return New ChartDataReaderText(psData, pdTradeDate, String.Empty, penFormatType, penDataType, pdMostRecentAllowedTime)
			End If
		End Function


		'-----------------------------------------------------------------------------
		'	Create a new instance of the correct chartdatareader for reading
		'	Similar to the ChartDataWriter.New Method.
		'-----------------------------------------------------------------------------
		Public Shared Function GetChartDataReader(ByVal poZipEntry As ZipArchiveEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penDataType As ChartDataType) As ChartDataReader

			' The format comes from the entry name's extension, compared after upper-casing. For
			' example, 'day.t4bin' and 'DAY.T4Bin' both give '.T4BIN' and select the binary
			' reader. The expected extensions are built from the enum member names.
			Select Case IO.Path.GetExtension(poZipEntry.Name).ToUpper
				Case "." & ChartDataFormat.T4Bin.ToString.ToUpper
					Return New ChartDataReaderBin(poZipEntry, pdTradeDate, psMarketID, penDataType)
				Case "." & ChartDataFormat.CSV.ToString.ToUpper
					Return New ChartDataReaderText(poZipEntry, pdTradeDate, psMarketID, penDataType)
				Case "." & ChartDataFormat.T4C.ToString.ToUpper
					' CSV and T4C entries both go to the text subclass; the zip constructor
					' decides again from the extension which encoding to use.
					Return New ChartDataReaderText(poZipEntry, pdTradeDate, psMarketID, penDataType)
				Case Else
					' Any other extension, including a name with none, throws with the entry name
					' and the extension that was found.
					Throw New Exception(String.Format("ChartDataReader.GetChartDataReader(), File extension not supported: [{0}] ({1})", poZipEntry.Name, IO.Path.GetExtension(poZipEntry.Name).ToUpper))
			End Select

		End Function

		Public Shared Function GetChartDataReader(ByVal poZipEntry As ZipArchiveEntry, ByVal pdTradeDate As Date, ByVal penDataType As ChartDataType) As ChartDataReader

			Select Case IO.Path.GetExtension(poZipEntry.Name).ToUpper
				Case "." & ChartDataFormat.T4Bin.ToString.ToUpper
					' Same dispatch as above, starting on the empty market ID.
					Return New ChartDataReaderBin(poZipEntry, pdTradeDate, String.Empty, penDataType)
				Case "." & ChartDataFormat.CSV.ToString.ToUpper
					Return New ChartDataReaderText(poZipEntry, pdTradeDate, String.Empty, penDataType)
				Case "." & ChartDataFormat.T4C.ToString.ToUpper
					Return New ChartDataReaderText(poZipEntry, pdTradeDate, String.Empty, penDataType)
				Case Else
					Throw New Exception(String.Format("ChartDataReader.GetChartDataReader(), File extension not supported: [{0}] ({1})", poZipEntry.Name, IO.Path.GetExtension(poZipEntry.Name).ToUpper))
			End Select

		End Function

		'-----------------------------------------------------------------------------
		'	ChartDataReader class constructor.
		'	Read an individual MarketID.
		'-----------------------------------------------------------------------------
		Protected Sub New(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
			' Chains to the full constructor with Date.MaxValue as the cutoff.
			Me.New(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
		End Sub

		''' <summary>
		''' GetMarketState runs before any data is read, so moMktState is never Nothing when the
		''' Read methods or the properties dereference it.
		''' </summary>
		Protected Sub New(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
			Me.FormatType = penFormatType
			Me.DataType = penDataType

            Me.GetMarketState(psMarketID)

            Me.mdtTradeDate = pdTradeDate
            ' Stored as ticks so each record's time can be compared with it directly as a Long.
            Me.mlMostRecentAllowedTime = pdMostRecentAllowedTime.Ticks

            ' Stream.Length needs a seekable stream, so a stream that cannot report its length
            ' makes construction fail before any reader is created.
            Me.mlStreamLength = poStream.Length

            Select Case Me.FormatType
                Case ChartDataFormat.T4Bin
                    ' UTF-8 governs how BinaryReader.ReadString decodes the market IDs, price
                    ' codes and VTT strings stored in binary records.
                    Me.BinReader = New BinaryReader(poStream, System.Text.Encoding.UTF8)
                Case ChartDataFormat.CSV
                    ' CSV is decoded as ASCII; T4C below is decoded as UTF-8.
                    Me.TextReader = New StreamReader(poStream, System.Text.Encoding.ASCII)
                Case ChartDataFormat.T4C
                    Me.TextReader = New StreamReader(poStream, System.Text.Encoding.UTF8)
                Case Else
                    ' Any other format value is refused before a reader is attached.
                    Throw New Exception(String.Format("ChartDataReader.New(), FormatType [{0}] not supported", Me.FormatType))
            End Select

        End Sub

		Protected Sub New(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
			' Chains to the full constructor with Date.MaxValue as the cutoff.
			Me.New(psData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
		End Sub

		Protected Sub New(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
			Me.FormatType = penFormatType
			Me.DataType = penDataType

            Me.GetMarketState(psMarketID)

            Me.mdtTradeDate = pdTradeDate
            Me.mlMostRecentAllowedTime = pdMostRecentAllowedTime.Ticks

            ' This is a character count, not a byte count; only the binary code reads
            ' mlStreamLength.
            Me.mlStreamLength = psData.Length

            Select Case Me.FormatType
                Case ChartDataFormat.CSV
                    ' Both text formats read the string line by line through a StringReader. T4Bin
                    ' is refused here because a String source is never decoded as binary.
                    Me.TextReader = New StringReader(psData)
                Case ChartDataFormat.T4C
                    Me.TextReader = New StringReader(psData)
                Case Else
                    Throw New Exception(String.Format("ChartDataReader.New(), FormatType [{0}] not supported", Me.FormatType))
            End Select

        End Sub

		Protected Sub New(ByVal parrData() As Byte, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
			' Chains to the full constructor with Date.MaxValue as the cutoff.
			Me.New(parrData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
		End Sub

		Protected Sub New(ByVal parrData() As Byte, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
			Me.FormatType = penFormatType
			Me.DataType = penDataType

            Me.GetMarketState(psMarketID)

            Me.mdtTradeDate = pdTradeDate
            Me.mlMostRecentAllowedTime = pdMostRecentAllowedTime.Ticks

            ' A Nothing array is treated as empty. The length becomes 0, so the first ReadT4Bin
            ' sees Position 0 >= 0 and reports end of data.
            If parrData Is Nothing Then
                parrData = New Byte() {}
            End If

            Me.mlStreamLength = parrData.Length

            Select Case Me.FormatType
                Case ChartDataFormat.T4Bin
                    ' The False argument makes the MemoryStream read-only over the caller's array.
                    Dim oStream As New MemoryStream(parrData, False)
                    Me.BinReader = New BinaryReader(oStream)
                Case Else
                    Throw New Exception(String.Format("ChartDataReader.New(), FormatType [{0}] not supported", Me.FormatType))
            End Select

        End Sub

		''' <summary>
		''' Zip entries carry no format argument. The format is inferred from the entry name, and no
		''' cutoff applies (Date.MaxValue.Ticks).
		''' </summary>
		Protected Sub New(ByVal poZipEntry As ZipArchiveEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penDataType As ChartDataType)
			Me.GetMarketState(psMarketID)
            Me.DataType = penDataType

            Me.mdtTradeDate = pdTradeDate
            Me.mlMostRecentAllowedTime = Date.MaxValue.Ticks

            ' FormatType is ReadOnly but may be assigned here because this is a constructor. The
            ' extension mapping matches the zip factory functions.
            Select Case IO.Path.GetExtension(poZipEntry.Name).ToUpper
                Case "." & ChartDataFormat.T4Bin.ToString.ToUpper
                    Me.FormatType = ChartDataFormat.T4Bin
                Case "." & ChartDataFormat.CSV.ToString.ToUpper
                    Me.FormatType = ChartDataFormat.CSV
                Case "." & ChartDataFormat.T4C.ToString.ToUpper
                    Me.FormatType = ChartDataFormat.T4C
                Case Else
                    Throw New Exception(String.Format("ChartDataReader.New(), File extension not supported: [{0}] ({1})", poZipEntry.Name, IO.Path.GetExtension(poZipEntry.Name).ToUpper))
            End Select

            Select Case Me.FormatType
                Case ChartDataFormat.T4Bin
                    ' Binary data is decompressed fully into memory. ReadT4Bin reads
                    ' BaseStream.Position, seeks, and compares against a length, and the
                    ' decompressing stream returned by ZipArchiveEntry.Open supports none of
                    ' these.
                    Dim oStream As New MemoryStream()
                    Using oDeflator As Stream = poZipEntry.Open()
                        ' An upper bound of 4096 declares a 4097-byte buffer. Each pass copies
                        ' exactly as many bytes as Read returned, and the loop stops when Read
                        ' returns 0.
                        Dim arrBuffer(4096) As Byte
                        While True
                            Dim iByteCount As Integer = oDeflator.Read(arrBuffer, 0, arrBuffer.Length)
                            If iByteCount = 0 Then
                                Exit While
                            End If
                            oStream.Write(arrBuffer, 0, iByteCount)
                        End While
                        ' Rewinds before the BinaryReader is attached, so decoding starts at the
                        ' first record rather than at the end of what was written.
                        oStream.Position = 0
                    End Using
                    ' The decompressed length is the bound ReadT4Bin checks before each record.
                    Me.mlStreamLength = oStream.Length
                    Me.BinReader = New BinaryReader(oStream, System.Text.Encoding.UTF8)

                Case ChartDataFormat.CSV
                    ' ZipArchiveEntry.Length is the uncompressed size. The text readers read
                    ' straight from the decompressing stream, which the StreamReader then owns and
                    ' closes in Dispose.
                    Me.mlStreamLength = poZipEntry.Length
                    Me.TextReader = New StreamReader(poZipEntry.Open(), System.Text.Encoding.ASCII)

                Case ChartDataFormat.T4C
                    Me.mlStreamLength = poZipEntry.Length
                    Me.TextReader = New StreamReader(poZipEntry.Open(), System.Text.Encoding.UTF8)

            End Select

		End Sub

		''' <summary>
		''' Closes whichever reader exists, which also closes the stream beneath it. Exceptions
		''' while closing are swallowed, so Dispose never throws and the second close is still
		''' attempted after the first fails.
		''' </summary>
		Public Sub Dispose() Implements System.IDisposable.Dispose
			Try
				If Not Me.TextReader Is Nothing Then
					Me.TextReader.Close()
				End If
			Catch
			End Try
			Try
				If Not Me.BinReader Is Nothing Then
					Me.BinReader.Close()
				End If
			Catch
			End Try
		End Sub

		' If a market is not explicitly defined then the data is treated as all one market
		Public ReadOnly Property IsConsolidated() As Boolean
			Get
				Return Me.mbConsolidated
			End Get
		End Property

		''' <summary>
		''' True once the data is exhausted or a record at or after the cutoff was met; Read returns
		''' the inverse of this value.
		''' </summary>
		Public ReadOnly Property Eof() As Boolean
			Get
				Return Me.mbEof
			End Get
		End Property

		Public ReadOnly Property MarketID() As String
			Get
				' Reads the ID stored in the current state object. When GetMarketState shares one
				' state between several IDs, this is the ID that shared state was created with,
				' not necessarily the one last requested.
				Return Me.moMktState.MarketID
			End Get
		End Property

		''' <summary>
		''' MinPriceIncrement, Decimals, PriceCode, TickValue, VTT and MinCabPrice come from the
		''' last definition record for the current market. The converters resend them with every
		''' price-bearing record they write.
		''' </summary>
		Public ReadOnly Property MinPriceIncrement() As Price
			Get
				Return Me.moMktState.MinPriceIncrement
			End Get
		End Property

		Public ReadOnly Property Decimals() As Integer
			Get
				Return Me.moMktState.Decimals
			End Get
		End Property

		Public ReadOnly Property PriceCode() As String
			Get
				Return Me.moMktState.PriceCode
			End Get
		End Property

		Public ReadOnly Property TickValue() As Decimal
			Get
				Return Me.moMktState.TickValue
			End Get
		End Property

		Public ReadOnly Property VTT() As String
			Get
				Return Me.moMktState.VTT
			End Get
		End Property

		Public ReadOnly Property MinCabPrice() As Price?
			Get
				' Nothing when the last definition set it so, as T4C definitions and page-based
				' CSV definitions do.
				Return Me.moMktState.MinCabPrice
			End Get
		End Property

		Public ReadOnly Property Time() As Date
			Get
                ' New Date throws when LastTimeTicks lies outside the Date range, for example a
                ' negative sum of deltas. The failure is traced with the reader's market, date,
                ' format and type, and then rethrown unchanged.
                Try
                    Return New Date(Me.moMktState.LastTimeTicks)
                Catch ex As Exception
                    Trace.WriteLine(String.Format("ChartDataReader::Time MarketID: [{0}], TradeDate: {1}, FormatType: {2}, DataType: {3}, mlLastTimeTicks: {4}, Error: {5}", Me.MarketID, Me.TradeDate, Me.FormatType.ToString, Me.DataType.ToString, Me.moMktState.LastTimeTicks, ex.ToString), "Error")
                    Throw
                End Try
			End Get
		End Property

		Public ReadOnly Property TradeTicks() As Integer
			Get
				' Converts the last trade price to whole ticks with the market's conversion,
				' rounding. The other *Ticks properties do the same for their own prices.
				Return Me.moMktState.LastTradePrice.ToTicksRounded(Me.moMktState.IMarketConversion)
			End Get
		End Property

		Public ReadOnly Property TradePrice() As Price
			Get
				Return Me.moMktState.LastTradePrice
			End Get
		End Property

		Public ReadOnly Property TradeVolume() As Integer
			Get
				' Volume of the single last trade, set from every trade record.
				Return Me.moMktState.TradeVolume
			End Get
		End Property

		Public ReadOnly Property TotalTradedVolume() As Integer
			Get
				' In the binary and T4C formats each trade adds a delta to this running total,
				' whereas a CSV 't' line supplies the total directly.
				Return Me.moMktState.LastTTV
			End Get
		End Property

        Public ReadOnly Property Change() As ChartDataChange
            Get
                ' Says which group of properties the last Read refreshed. Fields outside that
                ' group keep values from earlier records.
                Return Me.menChange
            End Get
        End Property

		Public ReadOnly Property Mode() As MarketMode
			Get
				' Holds the value from the last mode record for the current market. The converters
				' test it before keeping trades dated on or before mcdNoPreOpenIndicators.
				Return Me.moMktState.Mode
			End Get
		End Property

		Public ReadOnly Property BidTicks() As Integer
			Get
				Return Me.moMktState.BidPrice.ToTicksRounded(Me.moMktState.IMarketConversion)
			End Get
		End Property

		Public ReadOnly Property BidPrice() As Price
			Get
				Return Me.moMktState.BidPrice
			End Get
		End Property

		Public ReadOnly Property BidRealVolume() As Integer
			Get
				' BidRealVolume, BidImpliedVolume and the offer counterparts are set by quote
				' records. QuoteV refreshes only the two real volumes.
				Return Me.moMktState.BidRealVolume
			End Get
		End Property

		Public ReadOnly Property BidImpliedVolume() As Integer
			Get
				Return Me.moMktState.BidImpliedVolume
			End Get
		End Property

		Public ReadOnly Property OfferTicks() As Integer
			Get
				Return Me.moMktState.OfferPrice.ToTicksRounded(Me.moMktState.IMarketConversion)
			End Get
		End Property

		Public ReadOnly Property OfferPrice() As Price
			Get
				Return Me.moMktState.OfferPrice
			End Get
		End Property

		Public ReadOnly Property OfferRealVolume() As Integer
			Get
				Return Me.moMktState.OfferRealVolume
			End Get
		End Property

		Public ReadOnly Property OfferImpliedVolume() As Integer
			Get
				Return Me.moMktState.OfferImpliedVolume
			End Get
		End Property

		Public ReadOnly Property AtBidOrOffer() As BidOffer
			Get
				' Set by every trade record. It is Undefined when both or neither of the bid and
				' offer bits were set in a binary record.
				Return Me.moMktState.AtBidOrOffer
			End Get
		End Property

		Public ReadOnly Property OrderVolumes() As Integer()
			Get
				' Binary trades without volume lists leave this empty, and the Volumes variants
				' replace it. CSV trades without an eighth field clear a non-empty array.
				Return Me.moMktState.OrderVolumes
			End Get
		End Property

		Public ReadOnly Property DueToSpread() As Boolean
			Get
				' True when the trade was flagged as a result of a spread.
				Return Me.moMktState.DueToSpread
			End Get
		End Property

		Public ReadOnly Property SettlementTicks() As Integer
			Get
				Return Me.moMktState.SettlementPrice.ToTicksRounded(Me.moMktState.IMarketConversion)
			End Get
		End Property

		Public ReadOnly Property SettlementPrice() As Price
			Get
				Return Me.moMktState.SettlementPrice
			End Get
		End Property

		Public ReadOnly Property SettlementHeldTicks() As Integer
			Get
				Return Me.moMktState.SettlementHeldPrice.ToTicksRounded(Me.moMktState.IMarketConversion)
			End Get
		End Property

		Public ReadOnly Property SettlementHeldPrice() As Price
			Get
				Return Me.moMktState.SettlementHeldPrice
			End Get
		End Property

		Public ReadOnly Property ClearedVolume() As Integer
			Get
				Return Me.moMktState.ClearedVolume
			End Get
		End Property

		Public ReadOnly Property OpenInterest() As Integer
			Get
				Return Me.moMktState.OpenInterest
			End Get
		End Property

		Public ReadOnly Property VWATicks() As Integer
			Get
				' VWAP in whole ticks; binary VWA records set this only once the market has been
				' defined.
				Return Me.moMktState.VWAPrice.ToTicksRounded(Me.moMktState.IMarketConversion)
			End Get
		End Property

		Public ReadOnly Property VWAPrice() As Price
			Get
				Return Me.moMktState.VWAPrice
			End Get
		End Property

		Public ReadOnly Property BarStartTime() As Date
			Get
				' Binary bar records derive the start from the close time. CSV 'u' lines and T4C
				' bars set only the start, leaving BarCloseTime from earlier records.
				Return New Date(Me.moMktState.BarStartTime)
			End Get
		End Property

		Public ReadOnly Property BarCloseTime() As Date
			Get
				Return New Date(Me.moMktState.BarCloseTime)
			End Get
		End Property

		Public ReadOnly Property BarOpenTicks() As Integer
			Get
				Return Me.moMktState.BarOpenPrice.ToTicksRounded(Me.moMktState.IMarketConversion)
			End Get
		End Property

		Public ReadOnly Property BarOpenPrice() As Price
			Get
				Return Me.moMktState.BarOpenPrice
			End Get
		End Property

		Public ReadOnly Property BarHighTicks() As Integer
			Get
				Return Me.moMktState.BarHighPrice.ToTicksRounded(Me.moMktState.IMarketConversion)
			End Get
		End Property

		Public ReadOnly Property BarHighPrice() As Price
			Get
				Return Me.moMktState.BarHighPrice
			End Get
		End Property

		Public ReadOnly Property BarLowTicks() As Integer
			Get
				Return Me.moMktState.BarLowPrice.ToTicksRounded(Me.moMktState.IMarketConversion)
			End Get
		End Property

		Public ReadOnly Property BarLowPrice() As Price
			Get
				Return Me.moMktState.BarLowPrice
			End Get
		End Property

		Public ReadOnly Property BarCloseTicks() As Integer
			Get
				Return Me.moMktState.BarClosePrice.ToTicksRounded(Me.moMktState.IMarketConversion)
			End Get
		End Property

		Public ReadOnly Property BarClosePrice() As Price
			Get
				Return Me.moMktState.BarClosePrice
			End Get
		End Property

		Public ReadOnly Property BarVolume() As Integer
			Get
				' BarBidVolume, BarOfferVolume and the three trade counts are set only by binary
				' tick and bar records; CSV and T4C bars leave them as they were.
				Return Me.moMktState.BarVolume
			End Get
		End Property

		Public ReadOnly Property BarBidVolume() As Integer
			Get
				Return Me.moMktState.BarBidVolume
			End Get
		End Property

		Public ReadOnly Property BarOfferVolume() As Integer
			Get
				Return Me.moMktState.BarOfferVolume
			End Get
		End Property

		Public ReadOnly Property BarTradeCount() As Integer
			Get
				Return Me.moMktState.BarTrades
			End Get
		End Property

		Public ReadOnly Property BarTradesAtBid() As Integer
			Get
				Return Me.moMktState.BarTradesAtBid
			End Get
		End Property

		Public ReadOnly Property BarTradesAtOffer() As Integer
			Get
				Return Me.moMktState.BarTradesAtOffer
			End Get
		End Property

		Public ReadOnly Property TradeDate() As Date
			Get
				Return Me.mdtTradeDate
			End Get
		End Property

		Public ReadOnly Property TPOStartTime() As Date
			Get
				' Start time of the current TPO period. Binary TPO base records move it, and T4C
				' TPO lines set it directly.
				Return New Date(Me.moMktState.TPOStartTime)
			End Get
		End Property

		Public ReadOnly Property TPOTicks() As Integer
			Get
				' TPO price in whole ticks, computed from the base price plus the offset of the
				' last TPO record.
				Return Me.moMktState.TPOPricePrice.ToTicksRounded(Me.moMktState.IMarketConversion)
			End Get
		End Property

		Public ReadOnly Property TPOPrice() As Price
			Get
				Return Me.moMktState.TPOPricePrice
			End Get
		End Property

		Public ReadOnly Property TPOVolume() As Integer
			Get
				Return Me.moMktState.TPOVolume
			End Get
		End Property

		Public ReadOnly Property TPOVolumeAtBid() As Integer
			Get
				Return Me.moMktState.TPOVolumeAtBid
			End Get
		End Property

		Public ReadOnly Property TPOVolumeAtOffer() As Integer
			Get
				Return Me.moMktState.TPOVolumeAtOffer
			End Get
		End Property

		Public ReadOnly Property TPOIsOpening() As Boolean
			Get
				' TPOIsOpening and TPOIsClosing come from the record variant: O variants set
				' opening, C variants set closing, and OC variants set both.
				Return Me.moMktState.TPOIsOpening
			End Get
		End Property

		Public ReadOnly Property TPOIsClosing() As Boolean
			Get
				Return Me.moMktState.TPOIsClosing
			End Get
		End Property

        Public ReadOnly Property BuySell() As BuySell
            Get
                ' RFQ side and volume are set only by RFQ records.
                Return Me.moMktState.RFQBuySell
            End Get
        End Property

		Public ReadOnly Property Volume() As Integer
			Get
				Return Me.moMktState.RFQVolume
			End Get
		End Property

		Public ReadOnly Property IMarketConversion() As Price.IMarketConversion
			Get
				' Cleared to Nothing by every definition record. It is passed to Price.FromTicks,
				' Price.FromIncrements and ToTicksRounded for the current market.
				Return Me.moMktState.IMarketConversion
			End Get
		End Property

		Public ReadOnly Property LastTag() As Integer
			Get
				' Tag of the last binary record with a non-zero length, or -1 if no such record
				' has been read.
				Return Me.miLastTag
			End Get
		End Property

		Public Function Read() As Boolean
			' Dispatches on the format fixed at construction. A format with no case falls through
			' and returns the Function's default value, False.
			Select Case FormatType
				Case ChartDataFormat.T4Bin
					Return Me.ReadT4Bin()
				Case ChartDataFormat.CSV
					Return Me.ReadCSV()
				Case ChartDataFormat.T4C
					Return Me.ReadT4C()
			End Select
		End Function

		'	This functionality is used in MovementServerMySQL because I want to keep the TTV as the aggregate of all subsequent TTVs, not just the latest one.
		' 	eg Level2 data with market switches writing TP to database.
		'	It does mean this work-around is not needed for WMQ or T4Bin format files.
		Public Overloads Sub ConvertToWriters(ByVal oWriters As IList(Of ChartDataWriter), ByRef piTTV As Integer, ByRef pdLastTradeTime As Date, Optional isDisposeWriter As Boolean = True)
			' Both outputs are reset first, so a call always reports totals for this pass alone.
			' piTTV sums the volumes of trades that pass the mode check, and pdLastTradeTime is
			' the time of the last trade read.
			piTTV = 0
			pdLastTradeTime = Date.MinValue

			' Consumes the reader to the end, sending each change to every writer in list order.
			' Quote, TickChange, MarketSwitch and TradeDate changes have no case and are not
			' forwarded.
			While Read()
				Select Case Change
					Case ChartDataChange.MarketMode
						For i As Integer = 0 To oWriters.Count - 1
							oWriters(i).SaveMarketMode(MarketID, Time.Ticks, Mode)
						Next
					Case ChartDataChange.Settlement
						For i As Integer = 0 To oWriters.Count - 1
							oWriters(i).SaveSettlement(MarketID, Time.Ticks, SettlementPrice, MinPriceIncrement, Decimals, PriceCode, TickValue, VTT, MinCabPrice)
						Next
					Case ChartDataChange.HeldSettlement
						For i As Integer = 0 To oWriters.Count - 1
							oWriters(i).SaveHeldSettlement(MarketID, Time.Ticks, SettlementHeldPrice, MinPriceIncrement, Decimals, PriceCode, TickValue, VTT, MinCabPrice)
						Next
					Case ChartDataChange.ClearedVolume
						For i As Integer = 0 To oWriters.Count - 1
							oWriters(i).SaveClearedVolume(MarketID, Time.Ticks, ClearedVolume)
						Next
					Case ChartDataChange.OpenInterest
						For i As Integer = 0 To oWriters.Count - 1
							oWriters(i).SaveOpenInterest(MarketID, Time.Ticks, OpenInterest)
						Next
					Case ChartDataChange.VWAP
						For i As Integer = 0 To oWriters.Count - 1
							oWriters(i).SaveVWAP(MarketID, Time.Ticks, VWAPrice, MinPriceIncrement, Decimals, PriceCode, TickValue, VTT, MinCabPrice)
						Next
					Case ChartDataChange.RFQ
						For i As Integer = 0 To oWriters.Count - 1
							oWriters(i).SaveRFQ(MarketID, Time.Ticks, BuySell, Volume)
						Next
				Case ChartDataChange.Trade
                    ' Assigned before the mode check, so it reflects the last trade read even when
                    ' that trade is not written.
                    pdLastTradeTime = Me.Time
                        ' Trades dated after mcdNoPreOpenIndicators are always kept. On earlier
                        ' dates only trades in Open or PreClosed mode are kept, and only kept
                        ' trades add to piTTV.
                        If Me.TradeDate > mcdNoPreOpenIndicators OrElse (Mode = MarketMode.Open OrElse Mode = MarketMode.PreClosed) Then
                            piTTV += Me.TradeVolume
                            For i As Integer = 0 To oWriters.Count - 1
                                oWriters(i).SaveTrade(MarketID, Time.Ticks, TradeVolume, TradePrice, TotalTradedVolume, MinPriceIncrement, Decimals, PriceCode, TickValue, VTT, MinCabPrice, DueToSpread, AtBidOrOffer, OrderVolumes)
                            Next
                        End If
					Case ChartDataChange.TPO
						For i As Integer = 0 To oWriters.Count - 1
							oWriters(i).SaveTPO(MarketID, TPOStartTime.Ticks, TPOPrice, TPOVolume, TPOVolumeAtBid, TPOVolumeAtOffer, TPOIsOpening, TPOIsClosing)
						Next
					Case ChartDataChange.TradeBar
						For i As Integer = 0 To oWriters.Count - 1
							oWriters(i).SaveTradeBar(MarketID, BarStartTime.Ticks, BarCloseTime.Ticks, BarOpenPrice, BarHighPrice, BarLowPrice, BarClosePrice, BarVolume, BarBidVolume, BarOfferVolume,
														BarTradeCount, BarTradesAtBid, BarTradesAtOffer, MinPriceIncrement, Decimals, PriceCode, TickValue, VTT, MinCabPrice)
						Next
					' None also lands here, so records that report no specific change resend the
					' current market definition. Examples are a StringKey record, a TPO base move,
					' an End record, or an unknown binary tag.
					Case ChartDataChange.None, ChartDataChange.MarketDefinition
						For i As Integer = 0 To oWriters.Count - 1
							oWriters(i).SaveMarketDef(MarketID, MinPriceIncrement, Decimals, PriceCode, TickValue, VTT, MinCabPrice)
						Next
				End Select
			End While

            ' Writers are disposed by default; pass False to keep them open for further data.
            If isDisposeWriter Then
                For i As Integer = 0 To oWriters.Count - 1
                    oWriters(i).Dispose()
                Next
            End If

		End Sub

#Region "Converted readers 1 market only"
		' Get a converted reader from a standard reader, only converts one market so only suitable for when all markets are the same (i.e. Level 1 or Bar).
		Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, Optional ByVal penNewDataFormat As ChartDataFormat? = Nothing, Optional ByVal penOptions As ChartFormat.Options = ChartFormat.Options.Consolidated Or ChartFormat.Options.ClearedVolume Or ChartFormat.Options.OrderVolumes,
				Optional ByVal poFilter As TimeRange = Nothing, Optional ByVal poPriceFormatter As IPriceFormatConverter = Nothing) As ChartDataReader

			' The totals are not returned to the caller here, so they are collected into throwaway
			' locals.
			Dim dummyTTV As Integer
			Dim dtDummyDate As DateTime

			' Without a target format, the data keeps the reader's own format.
			If penNewDataFormat Is Nothing Then
				penNewDataFormat = Me.FormatType
			End If

			'	If writing to csv then include cleared volume.
			If penNewDataFormat <> ChartDataFormat.T4Bin Then
				' For text targets the caller's options are replaced, not masked. Consolidated and
				' any other flags are dropped, leaving only ClearedVolume and OrderVolumes.
				penOptions = ChartFormat.Options.ClearedVolume Or ChartFormat.Options.OrderVolumes
			End If
			' The identity function keeps every market ID unchanged in the output.
			Return GetConvertedReader(penNewDataType, penNewDataFormat.Value, dummyTTV, dtDummyDate, penOptions, Function(s As String) s, poFilter, poPriceFormatter)
		End Function

		Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal penNewDataFormat As ChartDataFormat, penOptions As ChartFormat.Options, pMapMarkets As Func(Of String, String), Optional ByVal poFilter As TimeRange = Nothing, Optional ByVal poPriceFormatter As IPriceFormatConverter = Nothing) As ChartDataReader
			Dim dummyTTV As Integer
			Dim dtDummyDate As DateTime
			' Totals are discarded; the caller supplies explicit options and a market-mapping
			' function.
			Return GetConvertedReader(penNewDataType, penNewDataFormat, dummyTTV, dtDummyDate, penOptions, pMapMarkets, poFilter, poPriceFormatter)
		End Function

		' Get a converted reader from a standard reader, only converts one market so only suitable for when all markets are the same (i.e. Level 1 or Bar).
		Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal penNewDataFormat As ChartDataFormat, ByRef piTTV As Integer, ByRef pdtLastTradeTime As Date, ByVal penOptions As ChartFormat.Options,
				Optional ByVal poFilter As TimeRange = Nothing, Optional ByVal poPriceFormatter As IPriceFormatConverter = Nothing) As ChartDataReader

			' Uses the identity mapping, so output market IDs match the source.
			Return GetConvertedReader(penNewDataType, penNewDataFormat, piTTV, pdtLastTradeTime, penOptions, Function(s As String) s, poFilter, poPriceFormatter)

		End Function

		' Get a converted reader from a standard reader, only converts one market so only suitable for when all markets are the same (i.e. Level 1 or Bar).
		Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal penNewDataFormat As ChartDataFormat, ByRef piTTV As Integer, ByRef pdtLastTradeTime As Date, ByVal penOptions As ChartFormat.Options, pMapMarkets As Func(Of String, String),
				Optional ByVal poFilter As TimeRange = Nothing, Optional ByVal poPriceFormatter As IPriceFormatConverter = Nothing) As ChartDataReader

			' An unread binary reader is first advanced past its Start record. This way
			' Me.TradeDate holds the file's own trade date when the writer is created below. A
			' reader that has already been partly read is converted from where it stands.
			If Me.FormatType = ChartDataFormat.T4Bin AndAlso Me.menChange = ChartDataChange.None Then
				'Read through initial update and tradedate.
				While Me.menChange <> ChartDataChange.TradeDate AndAlso Me.Read()
				End While
			End If

			' The writer targets an in-memory stream, whose bytes become the new reader's data.
			Dim oMemStream As New MemoryStream
			Dim oWriter As ChartDataWriter

			If penNewDataFormat = ChartDataFormat.T4Bin Then
				oWriter = New ChartDataWriterBin(oMemStream, Me.TradeDate, penNewDataFormat, penNewDataType, penOptions)
			Else
				oWriter = New ChartDataWriterText(oMemStream, Me.TradeDate, penNewDataFormat, penNewDataType, penOptions)
			End If
			' Nothing falls back to DefaultPriceFormatter.Instance, so every price goes through
			' ReformatPrice together with the source market ID.
			If poPriceFormatter Is Nothing Then
				poPriceFormatter = DefaultPriceFormatter.Instance
			End If
			' Reset so the totals cover only this conversion pass.
			piTTV = 0
			pdtLastTradeTime = Date.MinValue

			' Each change passes the optional filter on Time (Nothing or an empty range keeps
			' everything) and is written under the mapped market ID. Market definitions bypass the
			' filter. Quote, TickChange and MarketSwitch changes are dropped.
			While Me.Read()
				Select Case Me.Change
					Case ChartDataChange.MarketMode
						If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
							oWriter.SaveMarketMode(pMapMarkets(Me.MarketID), Me.Time.Ticks, Me.Mode)
						End If
					Case ChartDataChange.Settlement
						If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                            oWriter.SaveSettlement(pMapMarkets(Me.MarketID), Me.Time.Ticks, poPriceFormatter.ReformatPrice(Me.SettlementPrice, Me.MarketID), poPriceFormatter.ReformatPrice(Me.MinPriceIncrement, Me.MarketID), Me.Decimals, Me.PriceCode, Me.TickValue, Me.VTT, poPriceFormatter.ReformatPrice(Me.MinCabPrice, Me.MarketID))
						End If
					Case ChartDataChange.HeldSettlement
						If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                            oWriter.SaveHeldSettlement(pMapMarkets(Me.MarketID), Me.Time.Ticks, poPriceFormatter.ReformatPrice(Me.SettlementHeldPrice, Me.MarketID), poPriceFormatter.ReformatPrice(Me.MinPriceIncrement, Me.MarketID), Me.Decimals, Me.PriceCode, Me.TickValue, Me.VTT, poPriceFormatter.ReformatPrice(Me.MinCabPrice, Me.MarketID))
						End If
					Case ChartDataChange.ClearedVolume
						If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
							oWriter.SaveClearedVolume(pMapMarkets(Me.MarketID), Me.Time.Ticks, Me.ClearedVolume)
						End If
					Case ChartDataChange.OpenInterest
						If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
							oWriter.SaveOpenInterest(pMapMarkets(Me.MarketID), Me.Time.Ticks, Me.OpenInterest)
						End If
					Case ChartDataChange.VWAP
						If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                            oWriter.SaveVWAP(pMapMarkets(Me.MarketID), Me.Time.Ticks, poPriceFormatter.ReformatPrice(Me.VWAPrice, Me.MarketID), poPriceFormatter.ReformatPrice(Me.MinPriceIncrement, Me.MarketID), Me.Decimals, Me.PriceCode, Me.TickValue, Me.VTT, poPriceFormatter.ReformatPrice(Me.MinCabPrice, Me.MarketID))
						End If
					Case ChartDataChange.RFQ
						If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
							oWriter.SaveRFQ(pMapMarkets(Me.MarketID), Me.Time.Ticks, Me.BuySell, Me.Volume)
						End If
					Case ChartDataChange.Trade
                        ' piTTV and pdtLastTradeTime count only trades that pass the mode check.
                        ' They are updated even when the time filter leaves the trade out of the
                        ' output.
                        If Me.TradeDate > mcdNoPreOpenIndicators OrElse (Mode = MarketMode.Open OrElse Mode = MarketMode.PreClosed) Then
                            If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                                oWriter.SaveTrade(pMapMarkets(Me.MarketID), Me.Time.Ticks, Me.TradeVolume, poPriceFormatter.ReformatPrice(Me.TradePrice, Me.MarketID), Me.TotalTradedVolume, poPriceFormatter.ReformatPrice(Me.MinPriceIncrement, Me.MarketID), Me.Decimals, Me.PriceCode, Me.TickValue, Me.VTT, poPriceFormatter.ReformatPrice(Me.MinCabPrice, Me.MarketID), Me.DueToSpread, Me.AtBidOrOffer, Me.OrderVolumes)
                            End If
                            piTTV += Me.TradeVolume
                            pdtLastTradeTime = New Date(Me.Time.Ticks)
                        End If
					Case ChartDataChange.TPO
						If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                            oWriter.SaveTPO(pMapMarkets(Me.MarketID), Me.TPOStartTime.Ticks, poPriceFormatter.ReformatPrice(Me.TPOPrice, Me.MarketID), Me.TPOVolume, Me.TPOVolumeAtBid, Me.TPOVolumeAtOffer, Me.TPOIsOpening, Me.TPOIsClosing)
						End If
					Case ChartDataChange.TradeBar
						If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                            oWriter.SaveTradeBar(pMapMarkets(Me.MarketID), Me.BarStartTime.Ticks, Me.BarCloseTime.Ticks, poPriceFormatter.ReformatPrice(Me.BarOpenPrice, Me.MarketID), poPriceFormatter.ReformatPrice(Me.BarHighPrice, Me.MarketID), poPriceFormatter.ReformatPrice(Me.BarLowPrice, Me.MarketID), poPriceFormatter.ReformatPrice(Me.BarClosePrice, Me.MarketID), Me.BarVolume, Me.BarBidVolume, Me.BarOfferVolume, Me.BarTradeCount, Me.BarTradesAtBid, Me.BarTradesAtOffer, poPriceFormatter.ReformatPrice(Me.MinPriceIncrement, Me.MarketID), Me.Decimals, Me.PriceCode, Me.TickValue, Me.VTT, poPriceFormatter.ReformatPrice(Me.MinCabPrice, Me.MarketID))
						End If
					Case ChartDataChange.None, ChartDataChange.MarketDefinition
                        ' Definitions are written without the time filter, so every market still
                        ' has its price format in the output.
                        oWriter.SaveMarketDef(pMapMarkets(Me.MarketID), poPriceFormatter.ReformatPrice(Me.MinPriceIncrement, Me.MarketID), Me.Decimals, Me.PriceCode, Me.TickValue, Me.VTT, poPriceFormatter.ReformatPrice(Me.MinCabPrice, Me.MarketID))
                    Case ChartDataChange.TradeDate
                        ' 18/5/2017.  For MarketOnClose. This is one case where we need to know when the trade on a new day for a market is cancelled and completely removed.
                        ' Can't save indicators save 0 trades.
                        ' AlternativeXL isn't expecting a date change during a day's data. Data looks corrupt. 
                        ' This should be consumed by the client layer which only looks at marketmode change.
                        oWriter.CloseTradeDay()
				End Select
			End While

			'	Cleanup writer and convert mem stream to reader.
			oWriter.Dispose()
            ' ToArray returns the written bytes even if disposing the writer closed the stream.
            ' The bytes are wrapped in a fresh MemoryStream positioned at 0.
            Dim arrData() As Byte = oMemStream.ToArray
			' The new reader starts on the mapped market ID and has no cutoff.
			Return GetChartDataReader(New MemoryStream(arrData), Me.TradeDate, pMapMarkets(Me.MarketID), penNewDataFormat, penNewDataType, Date.MaxValue)
		End Function

		'	Get a converted reader from a standard reader, only converts one market so only suitable for when all markets are the same (i.e. Level 1 or Bar).
		'	Only trades and bars within the session are kept. Marketmode will still go to Closed.
		Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal pdtSessionStartTime As Date, ByVal pdtSessionEndTime As Date, Optional ByVal poPriceFormatter As IPriceFormatConverter = Nothing) As ChartDataReader
			' Session variant that keeps the reader's own format.
			Return GetConvertedReader(penNewDataType, Me.FormatType, pdtSessionStartTime, pdtSessionEndTime, poPriceFormatter)
		End Function

		'	Get a converted reader from a standard reader, only converts one market so only suitable for when all markets are the same (i.e. Level 1 or Bar).
		'	Only trades and bars within the session are kept. Marketmode will still go to Closed.
		Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal penNewFormatType As ChartDataFormat, ByVal pdtSessionStartTime As Date, ByVal pdtSessionEndTime As Date, Optional ByVal poPriceFormatter As IPriceFormatConverter = Nothing) As ChartDataReader

			' Same option rule as the filter overload: T4Bin targets get Consolidated,
			' ClearedVolume and OrderVolumes, while text targets get only the last two.
			Dim penOptions As ChartFormat.Options = ChartFormat.Options.Consolidated Or ChartFormat.Options.ClearedVolume Or ChartFormat.Options.OrderVolumes
			If penNewFormatType <> ChartDataFormat.T4Bin Then
				penOptions = ChartFormat.Options.ClearedVolume Or ChartFormat.Options.OrderVolumes
			End If
			' No time filter is passed; only the session window limits trades and bars.
			Return GetConvertedReader(penNewDataType, penNewFormatType, pdtSessionStartTime, pdtSessionEndTime, penOptions, Nothing, poPriceFormatter)

		End Function

		'	Get a converted reader from a standard reader, only converts one market so only suitable for when all markets are the same (i.e. Level 1 or Bar).
		'	Only trades and bars within the session are kept. Marketmode will still go to Closed.
		Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal penNewFormatType As ChartDataFormat, ByVal pdtSessionStartTime As Date, ByVal pdtSessionEndTime As Date,
										   ByVal penOptions As ChartFormat.Options, Optional ByVal poFilter As TimeRange = Nothing, Optional ByVal poPriceFormatter As IPriceFormatConverter = Nothing) As ChartDataReader

			' Nothing falls back to the default formatter so that prices can be reformatted
			' unconditionally below.
			If poPriceFormatter Is Nothing Then
				poPriceFormatter = DefaultPriceFormatter.Instance
			End If

			' An unread binary reader is advanced past its Start record first, so the writer is
			' created with the file's trade date.
			If Me.FormatType = ChartDataFormat.T4Bin AndAlso Me.menChange = ChartDataChange.None Then
				'	Read through initial update and tradedate.
				While Me.menChange <> ChartDataChange.TradeDate AndAlso Me.Read()
				End While
			End If


            Dim oMemStream As New MemoryStream
            Dim oDataWriter As ChartDataWriter

            If penNewFormatType = ChartDataFormat.T4Bin Then
                ' This writer overload also receives the market ID. With no mapping function, the
                ' output keeps the source market IDs.
                oDataWriter = New ChartDataWriterBin(oMemStream, Me.TradeDate, Me.MarketID, penNewFormatType, penNewDataType, penOptions)
            Else
                oDataWriter = New ChartDataWriterText(oMemStream, Me.TradeDate, Me.MarketID, penNewFormatType, penNewDataType, penOptions)
            End If

            ' The ClearedVolume option gates more than cleared volume. Held settlements, open
            ' interest, VWAP and RFQ records are also written only when it is set.
            Dim bSaveClearedVolume As Boolean = (penOptions And ChartFormat.Options.ClearedVolume) = ChartFormat.Options.ClearedVolume

            While Me.Read()
                Select Case Me.Change
                    Case ChartDataChange.MarketMode
                        If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                            oDataWriter.SaveMarketMode(Me.MarketID, Me.Time.Ticks, Me.Mode)
                        End If
                    Case ChartDataChange.Settlement
                        If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                            oDataWriter.SaveSettlement(Me.MarketID, Me.Time.Ticks, poPriceFormatter.ReformatPrice(Me.SettlementPrice, Me.MarketID), poPriceFormatter.ReformatPrice(Me.MinPriceIncrement, Me.MarketID), Me.Decimals, Me.PriceCode, Me.TickValue, Me.VTT, poPriceFormatter.ReformatPrice(Me.MinCabPrice, Me.MarketID))
                        End If
                    Case ChartDataChange.HeldSettlement
                        If bSaveClearedVolume Then
                            If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                                oDataWriter.SaveHeldSettlement(Me.MarketID, Me.Time.Ticks, poPriceFormatter.ReformatPrice(Me.SettlementHeldPrice, Me.MarketID), poPriceFormatter.ReformatPrice(Me.MinPriceIncrement, Me.MarketID), Me.Decimals, Me.PriceCode, Me.TickValue, Me.VTT, poPriceFormatter.ReformatPrice(Me.MinCabPrice, Me.MarketID))
                            End If
                        End If
                    Case ChartDataChange.ClearedVolume
                        If bSaveClearedVolume Then
                            If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                                oDataWriter.SaveClearedVolume(Me.MarketID, Me.Time.Ticks, Me.ClearedVolume)
                            End If
                        End If
                    Case ChartDataChange.OpenInterest
                        If bSaveClearedVolume Then
                            If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                                oDataWriter.SaveOpenInterest(Me.MarketID, Me.Time.Ticks, Me.OpenInterest)
                            End If
                        End If
                    Case ChartDataChange.VWAP
                        If bSaveClearedVolume Then
                            If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                                oDataWriter.SaveVWAP(Me.MarketID, Me.Time.Ticks, poPriceFormatter.ReformatPrice(Me.VWAPrice, Me.MarketID), poPriceFormatter.ReformatPrice(Me.MinPriceIncrement, Me.MarketID), Me.Decimals, Me.PriceCode, Me.TickValue, Me.VTT, poPriceFormatter.ReformatPrice(Me.MinCabPrice, Me.MarketID))
                            End If
                        End If
                    Case ChartDataChange.RFQ
                        If bSaveClearedVolume Then
                            If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                                oDataWriter.SaveRFQ(Me.MarketID, Me.Time.Ticks, Me.BuySell, Me.Volume)
                            End If
                        End If
                    Case ChartDataChange.Trade
                        If Me.TradeDate > mcdNoPreOpenIndicators OrElse (Mode = MarketMode.Open OrElse Mode = MarketMode.PreClosed) Then
                        ' A trade is kept only if it passes the mode check, falls inside the
                        ' session window by the hour and minute of Time, and passes the optional
                        ' filter.
                        If IsTimeInSession(pdtSessionStartTime, pdtSessionEndTime, Me.Time) Then
                                If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                                    oDataWriter.SaveTrade(Me.MarketID, Me.Time.Ticks, Me.TradeVolume, poPriceFormatter.ReformatPrice(Me.TradePrice, Me.MarketID), Me.TotalTradedVolume, poPriceFormatter.ReformatPrice(Me.MinPriceIncrement, Me.MarketID), Me.Decimals, Me.PriceCode, Me.TickValue, Me.VTT, poPriceFormatter.ReformatPrice(Me.MinCabPrice, Me.MarketID), Me.DueToSpread, Me.AtBidOrOffer, Me.OrderVolumes)
                                End If
                            End If
                        End If
                    Case ChartDataChange.TPO
                        If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                            oDataWriter.SaveTPO(Me.MarketID, Me.TPOStartTime.Ticks, poPriceFormatter.ReformatPrice(Me.TPOPrice, Me.MarketID), Me.TPOVolume, Me.TPOVolumeAtBid, Me.TPOVolumeAtOffer, Me.TPOIsOpening, Me.TPOIsClosing)
                        End If
                    Case ChartDataChange.TradeBar
                        ' Bars are tested against the session by their start time, while the
                        ' optional filter still tests Time, the last event time of the market.
                        If IsTimeInSession(pdtSessionStartTime, pdtSessionEndTime, Me.BarStartTime) Then
                            If poFilter Is Nothing OrElse poFilter.IsEmpty OrElse poFilter.Contains(Me.Time) Then
                                oDataWriter.SaveTradeBar(Me.MarketID, Me.BarStartTime.Ticks, Me.BarCloseTime.Ticks, poPriceFormatter.ReformatPrice(Me.BarOpenPrice, Me.MarketID), poPriceFormatter.ReformatPrice(Me.BarHighPrice, Me.MarketID), poPriceFormatter.ReformatPrice(Me.BarLowPrice, Me.MarketID), poPriceFormatter.ReformatPrice(Me.BarClosePrice, Me.MarketID), Me.BarVolume, Me.BarBidVolume, Me.BarOfferVolume, Me.BarTradeCount, Me.BarTradesAtBid, Me.BarTradesAtOffer, poPriceFormatter.ReformatPrice(Me.MinPriceIncrement, Me.MarketID), Me.Decimals, Me.PriceCode, Me.TickValue, Me.VTT, poPriceFormatter.ReformatPrice(Me.MinCabPrice, Me.MarketID))
                            End If
                        End If
                    Case ChartDataChange.None, ChartDataChange.MarketDefinition
                        ' Definitions are written whatever the session or filter, so the output
                        ' always carries the market's price format.
                        oDataWriter.SaveMarketDef(Me.MarketID, poPriceFormatter.ReformatPrice(Me.MinPriceIncrement, Me.MarketID), Me.Decimals, Me.PriceCode, Me.TickValue, Me.VTT, poPriceFormatter.ReformatPrice(Me.MinCabPrice, Me.MarketID))
                    Case ChartDataChange.TradeDate
                        ' 18/5/2017.  For MarketOnClose. This is one case where we need to know when the trade on a new day for a market is cancelled and completely removed.
                        ' Can't save indicators save 0 trades.
                        ' AlternativeXL isn't expecting a date change during a day's data. Data looks corrupt. 
                        ' This should be consumed by the client layer which only looks at marketmode change.
                        oDataWriter.CloseTradeDay()
                End Select
            End While

            '	Cleanup writer and convert mem stream to reader.
            oDataWriter.Dispose()
            Dim arrData() As Byte = oMemStream.ToArray
            ' Returns a reader over the converted bytes, opened on the source market ID and
            ' without a cutoff.
            Return GetChartDataReader(New MemoryStream(arrData), Me.TradeDate, Me.MarketID, penNewFormatType, penNewDataType, Date.MaxValue)
        End Function


        ''' <summary>
        ''' Selects or creates the state for a market, makes it current and returns it. For example,
        ''' a reader created with an empty ID holds one state under the empty key. Before
        ''' consolidation, asking for 'A' stores that same object under 'A' too, so both keys share
        ''' data. After consolidation, 'A' gets a new ChartDataState of its own.
        ''' </summary>
        Private Function GetMarketState(ByVal psMarketID As String) As ChartDataState
            ' Nothing changes when the current state already carries the requested ID.
            If Me.moMktState Is Nothing OrElse Me.moMktState.MarketID <> psMarketID Then
                ' TryGetValue sets moMktState to Nothing when the key is missing, so the branches
                ' below always assign it again.
                If Not Me.moMarketState.TryGetValue(psMarketID, Me.moMktState) Then
                    ' With no empty-ID state, or once consolidated, a separate state is created.
                    ' Otherwise the empty-ID state that TryGetValue just returned is stored under
                    ' the new key as well.
                    If Not Me.moMarketState.TryGetValue(String.Empty, Me.moMktState) OrElse Me.mbConsolidated Then
                        Me.moMktState = New ChartDataState(psMarketID)
                        Me.moMarketState.Add(psMarketID, Me.moMktState)
                    Else
                        Me.moMarketState.Add(psMarketID, Me.moMktState)
                    End If
                End If
            End If

            Return Me.moMktState
        End Function

#End Region

#Region "T4Bin format reading"

        ''' <summary>
        ''' Each record is a 7-bit encoded length followed by that many bytes: a 7-bit encoded tag
        ''' and its payload. The payload is decoded into the current market's state, usually as a
        ''' delta from the previous value, and menChange is set. Whatever part of the record the
        ''' tag's branch did not consume is skipped at the end, so records with extra trailing
        ''' fields or unknown tags are stepped over.
        ''' </summary>
        Private Function ReadT4Bin() As Boolean
            ' The data ends when the position reaches mlStreamLength; mbEof, once set, is never
            ' cleared.
            If Me.mbEof OrElse Me.BinReader.BaseStream.Position >= Me.mlStreamLength Then
                Me.mbEof = True
                Return False
            End If

            ' lLen counts the bytes after the length prefix, tag included. lStartPos marks where
            ' those bytes begin, so the number consumed can be compared with lLen.
            Dim lLen As Long = EncodingUtil.Decode7BitLong(BinReader)
            Dim lStartPos As Long = Me.BinReader.BaseStream.Position
            ' A zero-length record has no tag and leaves menChange as it was.
            If lLen > 0 Then
                Dim liTag As Integer
                liTag = EncodingUtil.Decode7BitInt(BinReader)
                miLastTag = liTag
                Select Case liTag

                    Case InstructionTags.End
                        ' An End record marks the data as consolidated, so markets seen afterwards
                        ' get their own states.
                        mbConsolidated = True
                        Me.menChange = ChartDataChange.None

                    Case InstructionTags.Start
                        ' The record length tells the two Start layouts apart. With a one-byte
                        ' tag, version (4 bytes) plus date (8 bytes) makes 13 bytes, which is over
                        ' 12, while the older date-only layout makes 9.
                        If lLen > 12 Then
                            Me.miBinVersion = Me.BinReader.ReadInt32()
                            Me.mdtTradeDate = New Date(Me.BinReader.ReadInt64())
                        Else
                            Me.miBinVersion = 0
                            Me.mdtTradeDate = New Date(Me.BinReader.ReadInt64())
                        End If
                        ' A new trade date clears every market state and restarts the current
                        ' market from a fresh state, so deltas in the records that follow apply to
                        ' initial values.
                        Me.moMarketState.Clear()
                        ' The fresh state keeps the ID of the market that was current before the
                        ' reset.
                        Me.moMktState = New ChartDataState(Me.moMktState.MarketID)
                        Me.moMarketState.Add(Me.moMktState.MarketID, Me.moMktState)
                        Me.menChange = ChartDataChange.TradeDate

                    Case InstructionTags.StringKey
                        Dim iKey As Integer = EncodingUtil.Decode7BitInt(BinReader)
                        Dim sValue As String = BinReader.ReadString()
                        ' Registers the key for this market ID; a repeated key overwrites its
                        ' earlier entry. The record then switches to that market and reports None.
                        moMarketKey(iKey) = sValue
                        GetMarketState(sValue)
                        Me.menChange = ChartDataChange.None

                    Case InstructionTags.StringKeyIndex
                        Dim iKey As Integer = EncodingUtil.Decode7BitInt(BinReader)
                        ' The key must have been defined by an earlier StringKey record; otherwise
                        ' the dictionary indexer throws.
                        Dim sValue As String = Me.moMarketKey(iKey)
                        GetMarketState(sValue)
                        Me.menChange = ChartDataChange.MarketSwitch

                    Case InstructionTags.DefObsolete
                        Dim sMarketID As String = Me.BinReader.ReadString()
                        Me.GetMarketState(sMarketID)
                        ' Marks the market defined so that later VWA records, which are ignored
                        ' until then, are applied to it.
                        Me.moMktState.MarketDefined = True

                        Dim iNumerator, iDenominator As Integer
                        iNumerator = EncodingUtil.Decode7BitInt(BinReader)
                        iDenominator = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.PriceCode = BinReader.ReadString()
                        Me.moMktState.TickValue = Convert.ToDecimal(BinReader.ReadDouble)
                        ' Optional fields are read only while bytes remain in the record. VTT and
                        ' MinCabPrice follow the tick value when present, then Decimals and
                        ' MinPriceIncrement if anything still follows. Without those last two,
                        ' both are derived from the numerator and denominator.
                        If Me.BinReader.BaseStream.Position - lStartPos < lLen Then
                            Me.moMktState.VTT = BinReader.ReadString()
                            Me.moMktState.MinCabPrice = EncodingUtil.DecodePriceN(BinReader)
                        End If
                        If Me.BinReader.BaseStream.Position - lStartPos < lLen Then
                            Me.moMktState.Decimals = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.MinPriceIncrement = EncodingUtil.DecodePrice(BinReader)
                        Else
                            Me.moMktState.Decimals = Price.DenominatorToDecimals(iDenominator)
                            Me.moMktState.MinPriceIncrement = Price.NumeratorToMinPriceIncrement(iNumerator, iDenominator)
                        End If
                        ' Cleared on every definition so that no conversion built for an earlier
                        ' definition stays attached to the market.
                        Me.moMktState.IMarketConversion = Nothing

                        Me.menChange = ChartDataChange.MarketDefinition

                    Case InstructionTags.TradeDownRaw
                        ' The first field is a time delta or an absolute time (see
                        ' GetIncrementedTime). If the resolved time is at or after the cutoff, the
                        ' rest of the record is skipped and reading ends.
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Me.moMktState.TradeVolume = EncodingUtil.Decode7BitInt(BinReader)
                            ' Raw trade prices are whole-tick deltas scaled by the market
                            ' Numerator and kept in LastTicks. For example, LastTicks 1000, delta
                            ' 3 and Numerator 5 give 1015. TradeDownRaw adds the delta; TradeUpRaw
                            ' below subtracts it.
                            Me.moMktState.LastTicks += EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator
                            Me.moMktState.LastTradePrice = Price.FromTicks(Me.moMktState.IMarketConversion, Me.moMktState.LastTicks)
                            ' Cumulative volume is carried as a delta added to the running total.
                            Me.moMktState.LastTTV += EncodingUtil.Decode7BitInt(BinReader)
                            Dim liAttributes As ChartFormat.TradeAttributes = CType(EncodingUtil.Decode7BitInt(BinReader), ChartFormat.TradeAttributes)
                            Me.moMktState.DueToSpread = (liAttributes And ChartFormat.TradeAttributes.DueToSpread) = ChartFormat.TradeAttributes.DueToSpread
                            ' Only the AtBid and AtOffer bits are examined. Exactly one bit set
                            ' selects Bid or Offer; both or neither give Undefined.
                            Select Case (liAttributes And (ChartFormat.TradeAttributes.AtBid Or ChartFormat.TradeAttributes.AtOffer))
                                Case ChartFormat.TradeAttributes.AtBid
                                    Me.moMktState.AtBidOrOffer = BidOffer.Bid
                                Case ChartFormat.TradeAttributes.AtOffer
                                    Me.moMktState.AtBidOrOffer = BidOffer.Offer
                                Case Else
                                    Me.moMktState.AtBidOrOffer = BidOffer.Undefined
                            End Select
                            ' Trades without volume lists clear any list left by an earlier trade.
                            ' An array that is already empty or Nothing is left as it is.
                            If Me.moMktState.OrderVolumes IsNot Nothing AndAlso Me.moMktState.OrderVolumes.Length > 0 Then
                                Me.moMktState.OrderVolumes = New Integer() {}
                            End If
                            Me.menChange = ChartDataChange.Trade
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TradeUpRaw
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Me.moMktState.TradeVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.LastTicks -= EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator
                            Me.moMktState.LastTradePrice = Price.FromTicks(Me.moMktState.IMarketConversion, Me.moMktState.LastTicks)
                            Me.moMktState.LastTTV += EncodingUtil.Decode7BitInt(BinReader)
                            Dim liAttributes As ChartFormat.TradeAttributes = CType(EncodingUtil.Decode7BitInt(BinReader), ChartFormat.TradeAttributes)
                            Me.moMktState.DueToSpread = (liAttributes And ChartFormat.TradeAttributes.DueToSpread) = ChartFormat.TradeAttributes.DueToSpread
                            Select Case (liAttributes And (ChartFormat.TradeAttributes.AtBid Or ChartFormat.TradeAttributes.AtOffer))
                                Case ChartFormat.TradeAttributes.AtBid
                                    Me.moMktState.AtBidOrOffer = BidOffer.Bid
                                Case ChartFormat.TradeAttributes.AtOffer
                                    Me.moMktState.AtBidOrOffer = BidOffer.Offer
                                Case Else
                                    Me.moMktState.AtBidOrOffer = BidOffer.Undefined
                            End Select
                            If Me.moMktState.OrderVolumes IsNot Nothing AndAlso Me.moMktState.OrderVolumes.Length > 0 Then
                                Me.moMktState.OrderVolumes = New Integer() {}
                            End If
                            Me.menChange = ChartDataChange.Trade
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TradeDown
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Me.moMktState.TradeVolume = EncodingUtil.Decode7BitInt(BinReader)
                            ' TradeDown accumulates a decimal delta in LastPriceIncrements; for
                            ' example, 40.5 plus 0.25 gives 40.75. TradeUp below instead takes its
                            ' decimal as the whole price in increments and leaves
                            ' LastPriceIncrements unchanged.
                            Me.moMktState.LastPriceIncrements += EncodingUtil.DecodeDecimal(BinReader)
                            Me.moMktState.LastTradePrice = Price.FromIncrements(Me.moMktState.IMarketConversion, Me.moMktState.LastPriceIncrements)
                            Me.moMktState.LastTTV += EncodingUtil.Decode7BitInt(BinReader)
                            Dim liAttributes As ChartFormat.TradeAttributes = CType(EncodingUtil.Decode7BitInt(BinReader), ChartFormat.TradeAttributes)
                            Me.moMktState.DueToSpread = (liAttributes And ChartFormat.TradeAttributes.DueToSpread) = ChartFormat.TradeAttributes.DueToSpread
                            Select Case (liAttributes And (ChartFormat.TradeAttributes.AtBid Or ChartFormat.TradeAttributes.AtOffer))
                                Case ChartFormat.TradeAttributes.AtBid
                                    Me.moMktState.AtBidOrOffer = BidOffer.Bid
                                Case ChartFormat.TradeAttributes.AtOffer
                                    Me.moMktState.AtBidOrOffer = BidOffer.Offer
                                Case Else
                                    Me.moMktState.AtBidOrOffer = BidOffer.Undefined
                            End Select
                            If Me.moMktState.OrderVolumes IsNot Nothing AndAlso Me.moMktState.OrderVolumes.Length > 0 Then
                                Me.moMktState.OrderVolumes = New Integer() {}
                            End If
                            Me.menChange = ChartDataChange.Trade
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TradeUp
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Me.moMktState.TradeVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.LastTradePrice = Price.FromIncrements(Me.moMktState.IMarketConversion, EncodingUtil.DecodeDecimal(BinReader))
                            Me.moMktState.LastTTV += EncodingUtil.Decode7BitInt(BinReader)
                            Dim liAttributes As ChartFormat.TradeAttributes = CType(EncodingUtil.Decode7BitInt(BinReader), ChartFormat.TradeAttributes)
                            Me.moMktState.DueToSpread = (liAttributes And ChartFormat.TradeAttributes.DueToSpread) = ChartFormat.TradeAttributes.DueToSpread
                            Select Case (liAttributes And (ChartFormat.TradeAttributes.AtBid Or ChartFormat.TradeAttributes.AtOffer))
                                Case ChartFormat.TradeAttributes.AtBid
                                    Me.moMktState.AtBidOrOffer = BidOffer.Bid
                                Case ChartFormat.TradeAttributes.AtOffer
                                    Me.moMktState.AtBidOrOffer = BidOffer.Offer
                                Case Else
                                    Me.moMktState.AtBidOrOffer = BidOffer.Undefined
                            End Select
                            If Me.moMktState.OrderVolumes IsNot Nothing AndAlso Me.moMktState.OrderVolumes.Length > 0 Then
                                Me.moMktState.OrderVolumes = New Integer() {}
                            End If
                            Me.menChange = ChartDataChange.Trade
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TradeDownRawVolumes
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Me.moMktState.TradeVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.LastTicks += EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator
                            Me.moMktState.LastTradePrice = Price.FromTicks(Me.moMktState.IMarketConversion, Me.moMktState.LastTicks)
                            Me.moMktState.LastTTV += EncodingUtil.Decode7BitInt(BinReader)
                            Dim liAttributes As ChartFormat.TradeAttributes = CType(EncodingUtil.Decode7BitInt(BinReader), ChartFormat.TradeAttributes)
                            Me.moMktState.DueToSpread = (liAttributes And ChartFormat.TradeAttributes.DueToSpread) = ChartFormat.TradeAttributes.DueToSpread
                            Select Case (liAttributes And (ChartFormat.TradeAttributes.AtBid Or ChartFormat.TradeAttributes.AtOffer))
                                Case ChartFormat.TradeAttributes.AtBid
                                    Me.moMktState.AtBidOrOffer = BidOffer.Bid
                                Case ChartFormat.TradeAttributes.AtOffer
                                    Me.moMktState.AtBidOrOffer = BidOffer.Offer
                                Case Else
                                    Me.moMktState.AtBidOrOffer = BidOffer.Undefined
                            End Select
                            ' The Volumes variants end with an order-volume list, read after all
                            ' the fixed fields.
                            Me.moMktState.OrderVolumes = Me.ReadOrderVolumes(lLen, lStartPos)
                            Me.menChange = ChartDataChange.Trade
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TradeUpRawVolumes
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Me.moMktState.TradeVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.LastTicks -= EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator
                            Me.moMktState.LastTradePrice = Price.FromTicks(Me.moMktState.IMarketConversion, Me.moMktState.LastTicks)
                            Me.moMktState.LastTTV += EncodingUtil.Decode7BitInt(BinReader)
                            Dim liAttributes As ChartFormat.TradeAttributes = CType(EncodingUtil.Decode7BitInt(BinReader), ChartFormat.TradeAttributes)
                            Me.moMktState.DueToSpread = (liAttributes And ChartFormat.TradeAttributes.DueToSpread) = ChartFormat.TradeAttributes.DueToSpread
                            Select Case (liAttributes And (ChartFormat.TradeAttributes.AtBid Or ChartFormat.TradeAttributes.AtOffer))
                                Case ChartFormat.TradeAttributes.AtBid
                                    Me.moMktState.AtBidOrOffer = BidOffer.Bid
                                Case ChartFormat.TradeAttributes.AtOffer
                                    Me.moMktState.AtBidOrOffer = BidOffer.Offer
                                Case Else
                                    Me.moMktState.AtBidOrOffer = BidOffer.Undefined
                            End Select
                            Me.moMktState.OrderVolumes = Me.ReadOrderVolumes(lLen, lStartPos)
                            Me.menChange = ChartDataChange.Trade
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TradeDownVolumes
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Me.moMktState.TradeVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.LastPriceIncrements += EncodingUtil.DecodeDecimal(BinReader)
                            Me.moMktState.LastTradePrice = Price.FromIncrements(Me.moMktState.IMarketConversion, Me.moMktState.LastPriceIncrements)
                            Me.moMktState.LastTTV += EncodingUtil.Decode7BitInt(BinReader)
                            Dim liAttributes As ChartFormat.TradeAttributes = CType(EncodingUtil.Decode7BitInt(BinReader), ChartFormat.TradeAttributes)
                            Me.moMktState.DueToSpread = (liAttributes And ChartFormat.TradeAttributes.DueToSpread) = ChartFormat.TradeAttributes.DueToSpread
                            Select Case (liAttributes And (ChartFormat.TradeAttributes.AtBid Or ChartFormat.TradeAttributes.AtOffer))
                                Case ChartFormat.TradeAttributes.AtBid
                                    Me.moMktState.AtBidOrOffer = BidOffer.Bid
                                Case ChartFormat.TradeAttributes.AtOffer
                                    Me.moMktState.AtBidOrOffer = BidOffer.Offer
                                Case Else
                                    Me.moMktState.AtBidOrOffer = BidOffer.Undefined
                            End Select
                            Me.moMktState.OrderVolumes = Me.ReadOrderVolumes(lLen, lStartPos)
                            Me.menChange = ChartDataChange.Trade
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TradeUpVolumes
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Me.moMktState.TradeVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.LastTradePrice = Price.FromIncrements(Me.moMktState.IMarketConversion, EncodingUtil.DecodeDecimal(BinReader))
                            Me.moMktState.LastTTV += EncodingUtil.Decode7BitInt(BinReader)
                            Dim liAttributes As ChartFormat.TradeAttributes = CType(EncodingUtil.Decode7BitInt(BinReader), ChartFormat.TradeAttributes)
                            Me.moMktState.DueToSpread = (liAttributes And ChartFormat.TradeAttributes.DueToSpread) = ChartFormat.TradeAttributes.DueToSpread
                            Select Case (liAttributes And (ChartFormat.TradeAttributes.AtBid Or ChartFormat.TradeAttributes.AtOffer))
                                Case ChartFormat.TradeAttributes.AtBid
                                    Me.moMktState.AtBidOrOffer = BidOffer.Bid
                                Case ChartFormat.TradeAttributes.AtOffer
                                    Me.moMktState.AtBidOrOffer = BidOffer.Offer
                                Case Else
                                    Me.moMktState.AtBidOrOffer = BidOffer.Undefined
                            End Select
                            Me.moMktState.OrderVolumes = Me.ReadOrderVolumes(lLen, lStartPos)
                            Me.menChange = ChartDataChange.Trade
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TickDown
                        ' Tick records resolve the bar start from the previous BarCloseTime plus a
                        ' delta (or an absolute time), then read a duration that sets
                        ' BarCloseTime. The close price moves by a tick delta: added for TickDown,
                        ' subtracted for TickUp.
                        Dim ldtBarEndTime As Long = Me.GetIncrementedTime(Me.moMktState.BarCloseTime, EncodingUtil.Decode7BitLong(BinReader))
                        If ldtBarEndTime < Me.mlMostRecentAllowedTime Then
                            Me.moMktState.BarStartTime = ldtBarEndTime
                            Me.moMktState.BarCloseTime = Me.moMktState.BarStartTime + EncodingUtil.Decode7BitLong(BinReader)
                            Me.moMktState.BarClosePrice += Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.moMktState.BarVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarBidVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarOfferVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTrades = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtBid = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.TickChange
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TickUp
                        Dim ldtBarEndTime As Long = Me.GetIncrementedTime(Me.moMktState.BarCloseTime, EncodingUtil.Decode7BitLong(BinReader))
                        If ldtBarEndTime < Me.mlMostRecentAllowedTime Then
                            Me.moMktState.BarStartTime = ldtBarEndTime
                            Me.moMktState.BarCloseTime = Me.moMktState.BarStartTime + EncodingUtil.Decode7BitLong(BinReader)
                            Me.moMktState.BarClosePrice -= Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.moMktState.BarVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarBidVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarOfferVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTrades = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtBid = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.TickChange
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TickDownV
                        Dim ldtBarEndTime As Long = Me.GetIncrementedTime(Me.moMktState.BarCloseTime, EncodingUtil.Decode7BitLong(BinReader))
                        If ldtBarEndTime < Me.mlMostRecentAllowedTime Then
                            Me.moMktState.BarStartTime = ldtBarEndTime
                            Me.moMktState.BarCloseTime = Me.moMktState.BarStartTime + EncodingUtil.Decode7BitLong(BinReader)
                            ' TickDownV adds a decimal delta to the close price; TickUpV replaces
                            ' the close price with a new Price built from its decimal.
                            Me.moMktState.BarClosePrice += EncodingUtil.DecodeDecimal(BinReader)
                            Me.moMktState.BarVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarBidVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarOfferVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTrades = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtBid = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.TickChange
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TickUpV
                        Dim ldtBarEndTime As Long = Me.GetIncrementedTime(Me.moMktState.BarCloseTime, EncodingUtil.Decode7BitLong(BinReader))
                        If ldtBarEndTime < Me.mlMostRecentAllowedTime Then
                            Me.moMktState.BarStartTime = ldtBarEndTime
                            Me.moMktState.BarCloseTime = Me.moMktState.BarStartTime + EncodingUtil.Decode7BitLong(BinReader)
                            Me.moMktState.BarClosePrice = New Price(EncodingUtil.DecodeDecimal(BinReader))
                            Me.moMktState.BarVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarBidVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarOfferVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTrades = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtBid = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.TickChange
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TradeBar
                        Dim ldtBarEndTime As Long = Me.GetIncrementedTime(Me.moMktState.BarCloseTime, EncodingUtil.Decode7BitLong(BinReader))
                        If ldtBarEndTime < Me.mlMostRecentAllowedTime Then
                            Me.moMktState.BarCloseTime = ldtBarEndTime
                            ' Bar records store only the close time. The start is computed by
                            ' ChartFormat.GetBarStartTime from that close time, the trade date and
                            ' DataType.
                            Me.moMktState.BarStartTime = ChartFormat.GetBarStartTime(Me.BarCloseTime, Me.TradeDate, Me.DataType).Ticks
                            ' Open, high and close are read as tick offsets from the low, and the
                            ' low as a delta from the previous bar's low (added for TradeBar,
                            ' subtracted for TradeBarDown). The offsets are applied after
                            ' BarVolume because fields must be read in file order. For example,
                            ' previous low 100, low delta 2 and open offset 3 give low 102 and
                            ' open 105.
                            Me.moMktState.BarOpenPrice = Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.moMktState.BarHighPrice = Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.moMktState.BarLowPrice += Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.moMktState.BarClosePrice = Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.moMktState.BarVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarOpenPrice += Me.moMktState.BarLowPrice
                            Me.moMktState.BarHighPrice += Me.moMktState.BarLowPrice
                            Me.moMktState.BarClosePrice += Me.moMktState.BarLowPrice
                            Me.moMktState.BarBidVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarOfferVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTrades = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtBid = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.TradeBar
                        Else
                            Me.mbEof = True
                        End If


                    Case InstructionTags.TradeBarDown
                        Dim ldtBarEndTime As Long = Me.GetIncrementedTime(Me.moMktState.BarCloseTime, EncodingUtil.Decode7BitLong(BinReader))
                        If ldtBarEndTime < Me.mlMostRecentAllowedTime Then
                            Me.moMktState.BarCloseTime = ldtBarEndTime
                            Me.moMktState.BarStartTime = ChartFormat.GetBarStartTime(Me.BarCloseTime, Me.TradeDate, Me.DataType).Ticks
                            Me.moMktState.BarOpenPrice = Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.moMktState.BarHighPrice = Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.moMktState.BarLowPrice -= Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.moMktState.BarClosePrice = Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.moMktState.BarVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarOpenPrice += Me.moMktState.BarLowPrice
                            Me.moMktState.BarHighPrice += Me.moMktState.BarLowPrice
                            Me.moMktState.BarClosePrice += Me.moMktState.BarLowPrice
                            Me.moMktState.BarBidVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarOfferVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTrades = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtBid = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.TradeBar
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TradeBarF
                        Dim ldtBarEndTime As Long = Me.GetIncrementedTime(Me.moMktState.BarCloseTime, EncodingUtil.Decode7BitLong(BinReader))
                        If ldtBarEndTime < Me.mlMostRecentAllowedTime Then
                            Me.moMktState.BarCloseTime = ldtBarEndTime
                            Me.moMktState.BarStartTime = ChartFormat.GetBarStartTime(Me.BarCloseTime, Me.TradeDate, Me.DataType).Ticks
                            ' TradeBarF reads offsets in increments. The low accumulates in
                            ' LastBarLowPriceIncrements, and open, high and close are the first,
                            ' second and fourth decimals added to that low.
                            Dim dO2CDiff As Decimal = EncodingUtil.DecodeDecimal(BinReader)
                            Dim dC2HDiff As Decimal = EncodingUtil.DecodeDecimal(BinReader)
                            Me.moMktState.LastBarLowPriceIncrements += EncodingUtil.DecodeDecimal(BinReader)
                            Dim dH2LDiff As Decimal = EncodingUtil.DecodeDecimal(BinReader)
                            Me.moMktState.BarOpenPrice = Price.FromIncrements(Me.moMktState.IMarketConversion, dO2CDiff + Me.moMktState.LastBarLowPriceIncrements)
                            Me.moMktState.BarHighPrice = Price.FromIncrements(Me.moMktState.IMarketConversion, dC2HDiff + Me.moMktState.LastBarLowPriceIncrements)
                            Me.moMktState.BarLowPrice = Price.FromIncrements(Me.moMktState.IMarketConversion, Me.moMktState.LastBarLowPriceIncrements)
                            Me.moMktState.BarClosePrice = Price.FromIncrements(Me.moMktState.IMarketConversion, dH2LDiff + Me.moMktState.LastBarLowPriceIncrements)
                            Me.moMktState.BarVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarBidVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarOfferVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTrades = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtBid = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.TradeBar
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TradeBarFV
                        Dim ldtBarEndTime As Long = Me.GetIncrementedTime(Me.moMktState.BarCloseTime, EncodingUtil.Decode7BitLong(BinReader))

                        If ldtBarEndTime < Me.mlMostRecentAllowedTime Then
                            Me.moMktState.BarCloseTime = ldtBarEndTime
                            Me.moMktState.BarStartTime = ChartFormat.GetBarStartTime(Me.BarCloseTime, Me.TradeDate, Me.DataType).Ticks
                            ' TradeBarFV carries all four prices as absolute increments, with no
                            ' dependence on the previous bar.
                            Me.moMktState.BarOpenPrice = Price.FromIncrements(Me.moMktState.IMarketConversion, EncodingUtil.DecodeDecimal(BinReader))
                            Me.moMktState.BarHighPrice = Price.FromIncrements(Me.moMktState.IMarketConversion, EncodingUtil.DecodeDecimal(BinReader))
                            Me.moMktState.BarLowPrice = Price.FromIncrements(Me.moMktState.IMarketConversion, EncodingUtil.DecodeDecimal(BinReader))
                            Me.moMktState.BarClosePrice = Price.FromIncrements(Me.moMktState.IMarketConversion, EncodingUtil.DecodeDecimal(BinReader))
                            Me.moMktState.BarVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarBidVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarOfferVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTrades = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtBid = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BarTradesAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.TradeBar
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TPOUp
                        ' TPO base records move only the TPO start time and the base price. They
                        ' report None, so they serve as context for the TPO records that follow.
                        Dim ldtBarEndTime As Long = Me.GetIncrementedTime(Me.moMktState.TPOStartTime, EncodingUtil.Decode7BitLong(BinReader))
                        If ldtBarEndTime < Me.mlMostRecentAllowedTime Then
                            Me.moMktState.TPOStartTime = ldtBarEndTime
                            Me.moMktState.TPOBasePrice += Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.menChange = ChartDataChange.None
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TPODown
                        Dim ldtBarEndTime As Long = Me.GetIncrementedTime(Me.moMktState.TPOStartTime, EncodingUtil.Decode7BitLong(BinReader))
                        If ldtBarEndTime < Me.mlMostRecentAllowedTime Then
                            Me.moMktState.TPOStartTime = ldtBarEndTime
                            Me.moMktState.TPOBasePrice -= Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.menChange = ChartDataChange.None
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TPOUpV
                        Dim ldtBarEndTime As Long = Me.GetIncrementedTime(Me.moMktState.TPOStartTime, EncodingUtil.Decode7BitLong(BinReader))
                        If ldtBarEndTime < Me.mlMostRecentAllowedTime Then
                            Me.moMktState.TPOStartTime = ldtBarEndTime
                            ' TPOUpV accumulates its delta in LastTPOBaseIncrements, which the
                            ' V-form TPO records use as their base. TPODownV sets TPOBasePrice
                            ' directly without changing LastTPOBaseIncrements.
                            Me.moMktState.LastTPOBaseIncrements += EncodingUtil.DecodeDecimal(BinReader)
                            Me.moMktState.TPOBasePrice = Price.FromIncrements(Me.moMktState.IMarketConversion, Me.moMktState.LastTPOBaseIncrements)
                            Me.menChange = ChartDataChange.None
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TPODownV
                        Dim ldtBarEndTime As Long = Me.GetIncrementedTime(Me.moMktState.TPOStartTime, EncodingUtil.Decode7BitLong(BinReader))
                        If ldtBarEndTime < Me.mlMostRecentAllowedTime Then
                            Me.moMktState.TPOStartTime = ldtBarEndTime
                            Me.moMktState.TPOBasePrice = Price.FromIncrements(Me.moMktState.IMarketConversion, EncodingUtil.DecodeDecimal(BinReader))
                            Me.menChange = ChartDataChange.None
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.TPO
                        ' The TPO price is the base plus a tick offset. TPO, TPOO, TPOC and TPOOC
                        ' differ only in the opening and closing flags they set, and their V forms
                        ' add a decimal offset to LastTPOBaseIncrements instead.
                        Me.moMktState.TPOPricePrice = Me.moMktState.TPOBasePrice + Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                        Me.moMktState.TPOVolume = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtBid = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOIsOpening = False
                        Me.moMktState.TPOIsClosing = False
                        Me.menChange = ChartDataChange.TPO

                    Case InstructionTags.TPOV
                        Me.moMktState.TPOPricePrice = Price.FromIncrements(Me.moMktState.IMarketConversion, Me.moMktState.LastTPOBaseIncrements + EncodingUtil.DecodeDecimal(BinReader))
                        Me.moMktState.TPOVolume = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtBid = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOIsOpening = False
                        Me.moMktState.TPOIsClosing = False
                        Me.menChange = ChartDataChange.TPO

                    Case InstructionTags.TPOO
                        Me.moMktState.TPOPricePrice = Me.moMktState.TPOBasePrice + Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                        Me.moMktState.TPOVolume = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtBid = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOIsOpening = True
                        Me.moMktState.TPOIsClosing = False
                        Me.menChange = ChartDataChange.TPO
                    Case InstructionTags.TPOVO
                        Me.moMktState.TPOPricePrice = Price.FromIncrements(Me.moMktState.IMarketConversion, Me.moMktState.LastTPOBaseIncrements + EncodingUtil.DecodeDecimal(BinReader))
                        Me.moMktState.TPOVolume = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtBid = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOIsOpening = True
                        Me.moMktState.TPOIsClosing = False
                        Me.menChange = ChartDataChange.TPO

                    Case InstructionTags.TPOC
                        Me.moMktState.TPOPricePrice = Me.moMktState.TPOBasePrice + Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                        Me.moMktState.TPOVolume = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtBid = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOIsOpening = False
                        Me.moMktState.TPOIsClosing = True
                        Me.menChange = ChartDataChange.TPO
                    Case InstructionTags.TPOVC
                        Me.moMktState.TPOPricePrice = Price.FromIncrements(Me.moMktState.IMarketConversion, Me.moMktState.LastTPOBaseIncrements + EncodingUtil.DecodeDecimal(BinReader))
                        Me.moMktState.TPOVolume = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtBid = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOIsOpening = False
                        Me.moMktState.TPOIsClosing = True
                        Me.menChange = ChartDataChange.TPO

                    Case InstructionTags.TPOOC
                        Me.moMktState.TPOPricePrice = Me.moMktState.TPOBasePrice + Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                        Me.moMktState.TPOVolume = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtBid = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOIsOpening = True
                        Me.moMktState.TPOIsClosing = True
                        Me.menChange = ChartDataChange.TPO
                    Case InstructionTags.TPOVOC
                        Me.moMktState.TPOPricePrice = Price.FromIncrements(Me.moMktState.IMarketConversion, Me.moMktState.LastTPOBaseIncrements + EncodingUtil.DecodeDecimal(BinReader))
                        Me.moMktState.TPOVolume = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtBid = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOVolumeAtOffer = EncodingUtil.Decode7BitInt(BinReader)
                        Me.moMktState.TPOIsOpening = True
                        Me.moMktState.TPOIsClosing = True
                        Me.menChange = ChartDataChange.TPO


                    Case InstructionTags.QuoteUp
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            ' Quotes carry the bid as a tick delta from the previous bid and the
                            ' offer as a tick spread above the new bid. For example, bid 200
                            ' ticks, delta 1, spread 2 and Numerator 1 give bid 201 and offer 203.
                            Me.moMktState.BidPrice += Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.moMktState.BidRealVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BidImpliedVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.OfferPrice = Me.moMktState.BidPrice + Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.moMktState.OfferRealVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.OfferImpliedVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.Quote
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.QuoteDown
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Me.moMktState.BidPrice -= Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.moMktState.BidRealVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BidImpliedVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.OfferPrice = Me.moMktState.BidPrice + Price.FromTicks(Me.moMktState.IMarketConversion, EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator)
                            Me.moMktState.OfferRealVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.OfferImpliedVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.Quote
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.QuoteUpV
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            ' QuoteUpV accumulates the bid in LastBidPriceIncrements and reads the
                            ' offer as a spread above it. QuoteDownV reads both prices as absolute
                            ' increments.
                            Me.moMktState.LastBidPriceIncrements += EncodingUtil.DecodeDecimal(BinReader)
                            Me.moMktState.BidPrice = Price.FromIncrements(Me.moMktState.IMarketConversion, Me.moMktState.LastBidPriceIncrements)
                            Me.moMktState.BidRealVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BidImpliedVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.OfferPrice = Price.FromIncrements(Me.moMktState.IMarketConversion, Me.moMktState.LastBidPriceIncrements + EncodingUtil.DecodeDecimal(BinReader))
                            Me.moMktState.OfferRealVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.OfferImpliedVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.Quote
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.QuoteDownV
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Me.moMktState.BidPrice = Price.FromIncrements(Me.moMktState.IMarketConversion, EncodingUtil.DecodeDecimal(BinReader))
                            Me.moMktState.BidRealVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.BidImpliedVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.OfferPrice = Price.FromIncrements(Me.moMktState.IMarketConversion, EncodingUtil.DecodeDecimal(BinReader))
                            Me.moMktState.OfferRealVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.OfferImpliedVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.Quote
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.QuoteV
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            ' QuoteV updates only the two real volumes; prices and implied volumes
                            ' keep their previous values.
                            Me.moMktState.BidRealVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.moMktState.OfferRealVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.Quote
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.ModeChange
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            ' The mode is stored as its integer value and cast back to MarketMode.
                            Me.moMktState.Mode = CType(EncodingUtil.Decode7BitInt(BinReader), MarketMode)
                            Me.menChange = ChartDataChange.MarketMode
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.Settlement
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            ' Settlement prices are absolute tick counts scaled by Numerator, not
                            ' deltas.
                            Me.moMktState.SettlementPrice = Price.FromTicks(Me.moMktState.IMarketConversion, (EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator))
                            Me.menChange = ChartDataChange.Settlement
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.SettlementV
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Dim settlement As Decimal = EncodingUtil.DecodeDecimal(BinReader)
                            ' The decimal is always decoded, which keeps the stream aligned, but
                            ' it is applied only once the market has a non-zero TickValue.
                            ' Otherwise the record reports None.
                            If Me.moMktState.TickValue <> 0 Then
                                Me.moMktState.SettlementPrice = Price.FromIncrements(Me.moMktState.IMarketConversion, settlement)
                                Me.menChange = ChartDataChange.Settlement
                            Else
                                Me.menChange = ChartDataChange.None
                            End If
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.HeldSettlement
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Me.moMktState.SettlementHeldPrice = Price.FromTicks(Me.moMktState.IMarketConversion, (EncodingUtil.Decode7BitInt(BinReader) * Me.moMktState.Numerator))
                            Me.menChange = ChartDataChange.HeldSettlement
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.HeldSettlementV
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Dim settlement As Decimal = EncodingUtil.DecodeDecimal(BinReader)
                            If Me.moMktState.TickValue <> 0 Then
                                Me.moMktState.SettlementHeldPrice = Price.FromIncrements(Me.moMktState.IMarketConversion, settlement)
                                Me.menChange = ChartDataChange.HeldSettlement
                            Else
                                Me.menChange = ChartDataChange.None
                            End If
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.Cleared
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            ' Cleared volume and open interest are absolute values, not deltas.
                            Me.moMktState.ClearedVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.ClearedVolume
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.OpenInterest
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Me.moMktState.OpenInterest = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.OpenInterest
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.VWA
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Dim liTicks As Integer = EncodingUtil.Decode7BitInt(BinReader)
                            ' The VWA value is used only once a binary definition has marked the
                            ' market defined. Unlike the other tick fields, it is not multiplied
                            ' by Numerator.
                            If Me.moMktState.MarketDefined Then
                                Me.moMktState.VWAPrice = Price.FromTicks(Me.moMktState.IMarketConversion, liTicks)
                                Me.menChange = ChartDataChange.VWAP
                            Else
                                Me.menChange = ChartDataChange.None
                            End If
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.VWAV
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            Me.moMktState.VWAPrice = Price.FromIncrements(Me.moMktState.IMarketConversion, EncodingUtil.DecodeDecimal(BinReader))
                            Me.menChange = ChartDataChange.VWAP
                        Else
                            Me.mbEof = True
                        End If

                    Case InstructionTags.RFQ
                        If Me.IncrementTimeTicks(EncodingUtil.Decode7BitLong(BinReader)) Then
                            ' AtBid means a buy request and AtOffer a sell request. Any other
                            ' value, including both bits together, gives Undefined.
                            Select Case CType(EncodingUtil.Decode7BitInt(BinReader), ChartFormat.TradeAttributes)
                                Case ChartFormat.TradeAttributes.AtBid
                                    Me.moMktState.RFQBuySell = BuySell.Buy
                                Case ChartFormat.TradeAttributes.AtOffer
                                    Me.moMktState.RFQBuySell = BuySell.Sell
                                Case Else
                                    Me.moMktState.RFQBuySell = BuySell.Undefined
                            End Select
                            Me.moMktState.RFQVolume = EncodingUtil.Decode7BitInt(BinReader)
                            Me.menChange = ChartDataChange.RFQ
                        Else
                            Me.mbEof = True
                        End If

                    ' Unknown tags decode nothing and report None; the skip below steps over their
                    ' payload.
                    Case Else
                        Me.menChange = ChartDataChange.None

                End Select
            End If

            ' Skips whatever the tag's branch did not consume; for example, lLen 20 with 14 bytes
            ' consumed seeks 6 bytes forward. This also runs when the cutoff stops decoding
            ' mid-record.
            If Me.BinReader.BaseStream.Position - lStartPos < lLen Then
                Me.BinReader.BaseStream.Seek(lLen - (Me.BinReader.BaseStream.Position - lStartPos), SeekOrigin.Current)
            End If

            ' False both at the end of the data and on the record that crossed the cutoff.
            Return Not Me.mbEof
        End Function

#End Region

#Region "T4C Format Reading"

        ''' <summary>
        ''' Each line is split on commas, and the first field selects the record type. Lines with an
        ''' unknown first field, including blank lines, are skipped. The loop ends at the first
        ''' recognised record or at end of input. Parsing errors are not caught here, so a malformed
        ''' field throws out of Read.
        ''' </summary>
        Private Function ReadCSV() As Boolean

            ' Read until we extract a change or we get to the EOF
            While True
                Dim sData As String = Me.TextReader.ReadLine()

                If sData Is Nothing Then
                    ' EOF
                    Me.mbEof = True
                    Exit While
                End If

                Dim saData() As String = sData.Trim().Split(",")
                Select Case saData(0)
                    Case "x"
                        ' New consolidated file
                        Me.mbConsolidated = True

                        ' Reset the market state
                        Me.menChange = ChartDataChange.MarketSwitch
                        ' The market ID is everything after the 'x,' prefix, commas included.
                        Me.GetMarketState(sData.Substring(2))

                        ' New file
                        Exit While

                    Case "e"
                        ' New trade date
                        Me.menChange = ChartDataChange.TradeDate

                        ' Reset the market state
                        Me.mdtTradeDate = New Date(Convert.ToInt64(saData(1)))

                        ' V2 - item3 contains the decimal formating indicator.
                        If saData.Length > 3 Then
                            ' Any fourth-field value other than "1" switches back to tick prices.
                            mbDecimal = (saData(3) = "1")
                        End If
                        Exit While

                    Case "d"
                        ' Market definition
                        Me.menChange = ChartDataChange.MarketDefinition

                        ' Get the market state
                        Dim oMarketID As String = saData(1)
                        ' In tick mode, any definition with more than six fields is read as the
                        ' page-based layout. Fields 1 to Length-5, joined with commas, form the
                        ' market ID, and the last four give numerator, denominator, price code and
                        ' tick value. For example, 'd,A,B,C,1,4,P,12.5' gives ID 'A,B,C',
                        ' numerator 1 and denominator 4.
                        If saData.Length > 6 AndAlso Not mbDecimal Then
                            ' T3 page based format has additional metadata on the def line to describe page.
                            Dim oPageList As New List(Of String)
                            For i As Integer = 1 To saData.Length - 5
                                oPageList.Add(saData(i))
                            Next
                            oMarketID = String.Join(",", oPageList)
                            Me.GetMarketState(oMarketID)
                            Dim iNumerator, iDenominator As Integer
                            iNumerator = Convert.ToInt32(saData(saData.Length - 4))
                            iDenominator = Convert.ToInt32(saData(saData.Length - 3))
                            Me.moMktState.PriceCode = saData(saData.Length - 2)
                            ' Parsed with the invariant culture so a '.' decimal separator is read
                            ' the same on any machine locale.
                            Me.moMktState.TickValue = Decimal.Parse(saData(saData.Length - 1), System.Globalization.CultureInfo.InvariantCulture)
                            Me.moMktState.VTT = ""
                            Me.moMktState.MinCabPrice = Nothing
                            Me.moMktState.Decimals = Price.DenominatorToDecimals(iDenominator)
                            Me.moMktState.MinPriceIncrement = Price.NumeratorToMinPriceIncrement(iNumerator, iDenominator)
                            Me.moMktState.IMarketConversion = Nothing
                        Else
                            Me.GetMarketState(oMarketID)
                            ' Set the market def info
                            Dim iNumerator As Integer = Convert.ToInt32(saData(2)) '	Some files use 10,1 instead of 1,4.
                            Dim iDenominator As Integer = Convert.ToInt32(saData(3))
                            Me.moMktState.PriceCode = saData(4)
                            Me.moMktState.TickValue = Decimal.Parse(saData(5), System.Globalization.CultureInfo.InvariantCulture)
                            ' VTT and MinCabPrice need an eighth field, and explicit Decimals and
                            ' MinPriceIncrement need a tenth. When VTT and MinCabPrice are absent
                            ' they keep their previous values, and Decimals and MinPriceIncrement
                            ' are derived instead.
                            If saData.Length > 7 Then
                                Me.moMktState.VTT = saData(6)
                                Me.moMktState.MinCabPrice = Price.FromInvariant(saData(7))
                            End If
                            If saData.Length > 9 Then
                                Me.moMktState.Decimals = Convert.ToInt32(saData(8))
                                ' GetValueOrDefault turns a Nothing result into the default Price.
                                Me.moMktState.MinPriceIncrement = Price.FromInvariant(saData(9)).GetValueOrDefault
                            Else
                                Me.moMktState.Decimals = Price.DenominatorToDecimals(iDenominator)
                                Me.moMktState.MinPriceIncrement = Price.NumeratorToMinPriceIncrement(iNumerator, iDenominator)
                            End If
                            Me.moMktState.IMarketConversion = Nothing
                        End If
                        Exit While

                    Case "m"
                        ' Mode change
                        If Convert.ToInt64(saData(1)) < Me.mlMostRecentAllowedTime Then
                            ' Set the market state
                            Me.menChange = ChartDataChange.MarketMode
                            ' Text records carry absolute times. The time is compared with the
                            ' cutoff before anything is stored, so the state is not changed when
                            ' reading stops.
                            Me.moMktState.LastTimeTicks = Convert.ToInt64(saData(1))
                            ' Set the mode change info
                            Me.moMktState.Mode = CType(Convert.ToInt32(saData(2)), MarketMode)
                        Else
                            Me.mbEof = True
                        End If
                        Exit While

                    Case "t"
                        ' Trade
                        If Convert.ToInt64(saData(1)) < Me.mlMostRecentAllowedTime Then
                            ' Set the market state
                            Me.menChange = ChartDataChange.Trade
                            Me.moMktState.LastTimeTicks = Convert.ToInt64(saData(1))
                            ' Set the trade info
                            Me.moMktState.TradeVolume = Convert.ToInt32(saData(2))
                            If mbDecimal Then
                                ' Nullable.Value throws when FromInvariant returns Nothing, and
                                ' that exception leaves Read.
                                Me.moMktState.LastTradePrice = Price.FromInvariant(saData(3)).Value
                            Else
                                Me.moMktState.LastTradePrice = Price.FromTicks(Me.moMktState.IMarketConversion, Convert.ToInt32(saData(3)))
                            End If
                            Me.moMktState.LastTTV = Convert.ToInt32(saData(4))
                            ' Flags are stored offset by 2. A spread field of 2 means not due to
                            ' spread and any other value means due to spread; the bid/offer field
                            ' has 2 subtracted before the cast to BidOffer.
                            Me.moMktState.DueToSpread = ((Convert.ToInt32(saData(5)) - 2) <> 0)
                            Me.moMktState.AtBidOrOffer = CType(Convert.ToInt32(saData(6)) - 2, BidOffer)
                            ' V2 - T3 orderback data includes order volumes which were never supported on t4c.  This is resulting in TTV core-dumping when changing period.
                            If saData.Length > 7 Then
                                Dim ordervolumes As New List(Of Integer)
                                ' Order volumes are separated by semicolons; items that do not
                                ' parse as integers are dropped.
                                Dim oItems = saData(7).Split(";")
                                For Each item As String In oItems
                                    Dim vol As Integer = 0
                                    If Integer.TryParse(item, vol) Then
                                        ordervolumes.Add(vol)
                                    End If
                                Next
                                Me.moMktState.OrderVolumes = ordervolumes.ToArray()
                            ElseIf Me.moMktState.OrderVolumes IsNot Nothing AndAlso Me.moMktState.OrderVolumes.Length > 0 Then
                                Me.moMktState.OrderVolumes = New Integer() {}
                            End If
                        Else
                            Me.mbEof = True
                        End If
                        Exit While

                    Case "u"
                        ' TradeBar
                        If Convert.ToInt64(saData(1)) < Me.mlMostRecentAllowedTime Then
                            ' Set the market state
                            Me.menChange = ChartDataChange.TradeBar
                            ' Only the bar start time is set; BarCloseTime keeps whatever an
                            ' earlier record left there.
                            Me.moMktState.BarStartTime = Convert.ToInt64(saData(1))
                            ' Set the trade bar info
                            If mbDecimal Then
                                Me.moMktState.BarOpenPrice = Price.FromInvariant(saData(2)).Value
                                Me.moMktState.BarHighPrice = Price.FromInvariant(saData(3)).Value
                                Me.moMktState.BarLowPrice = Price.FromInvariant(saData(4)).Value
                                Me.moMktState.BarClosePrice = Price.FromInvariant(saData(5)).Value
                            Else
                                Me.moMktState.BarOpenPrice = Price.FromTicks(Me.moMktState.IMarketConversion, Convert.ToInt32(saData(2)))
                                Me.moMktState.BarHighPrice = Price.FromTicks(Me.moMktState.IMarketConversion, Convert.ToInt32(saData(3)))
                                Me.moMktState.BarLowPrice = Price.FromTicks(Me.moMktState.IMarketConversion, Convert.ToInt32(saData(4)))
                                Me.moMktState.BarClosePrice = Price.FromTicks(Me.moMktState.IMarketConversion, Convert.ToInt32(saData(5)))
                            End If
                            Me.moMktState.BarVolume = Convert.ToInt32(saData(6))
                        Else
                            Me.mbEof = True
                        End If
                        Exit While

                    Case "q"
                        ' Quote
                        If Convert.ToInt64(saData(1)) < Me.mlMostRecentAllowedTime Then
                            ' Set the market state
                            Me.menChange = ChartDataChange.Quote
                            ' Quotes in CSV are absolute prices, not deltas from the previous
                            ' quote.
                            Me.moMktState.LastTimeTicks = Convert.ToInt64(saData(1))

                            ' Set the quote info
                            If mbDecimal Then
                                Me.moMktState.BidPrice = Price.FromInvariant(saData(2)).Value
                            Else
                                Me.moMktState.BidPrice = Price.FromTicks(Me.moMktState.IMarketConversion, Convert.ToInt32(saData(2)))
                            End If
                            Me.moMktState.BidRealVolume = Convert.ToInt32(saData(3))
                            Me.moMktState.BidImpliedVolume = Convert.ToInt32(saData(4))
                            If mbDecimal Then
                                Me.moMktState.OfferPrice = Price.FromInvariant(saData(5)).Value
                            Else
                                Me.moMktState.OfferPrice = Price.FromTicks(Me.moMktState.IMarketConversion, Convert.ToInt32(saData(5)))
                            End If
                            Me.moMktState.OfferRealVolume = Convert.ToInt32(saData(6))
                            Me.moMktState.OfferImpliedVolume = Convert.ToInt32(saData(7))
                        Else
                            Me.mbEof = True
                        End If
                        Exit While

                    Case "s"
                        ' Settlement
                        If Convert.ToInt64(saData(1)) < Me.mlMostRecentAllowedTime Then
                            ' Set the market state
                            Me.menChange = ChartDataChange.Settlement
                            Me.moMktState.LastTimeTicks = Convert.ToInt64(saData(1))

                            ' Set the settlement info
                            If mbDecimal Then
                                Me.moMktState.SettlementPrice = Price.FromInvariant(saData(2)).Value
                            Else
                                Me.moMktState.SettlementPrice = Price.FromTicks(Me.moMktState.IMarketConversion, Convert.ToInt32(saData(2)))
                            End If
                        Else
                            Me.mbEof = True
                        End If
                        Exit While

                    Case "h"
                        ' Held Settlement
                        If Convert.ToInt64(saData(1)) < Me.mlMostRecentAllowedTime Then
                            ' Set the market state
                            Me.menChange = ChartDataChange.HeldSettlement
                            Me.moMktState.LastTimeTicks = Convert.ToInt64(saData(1))

                            ' Set the held settlement info
                            If mbDecimal Then
                                Me.moMktState.SettlementHeldPrice = Price.FromInvariant(saData(2)).Value
                            Else
                                Me.moMktState.SettlementHeldPrice = Price.FromTicks(Me.moMktState.IMarketConversion, Convert.ToInt32(saData(2)))
                            End If
                        Else
                            Me.mbEof = True
                        End If
                        Exit While

                    Case "c"
                        ' Cleared volume
                        If Convert.ToInt64(saData(1)) < Me.mlMostRecentAllowedTime Then
                            ' Set the market state
                            Me.menChange = ChartDataChange.ClearedVolume
                            Me.moMktState.LastTimeTicks = Convert.ToInt64(saData(1))

                            ' Set the cleared volume info
                            Me.moMktState.ClearedVolume = Convert.ToInt32(saData(2))
                        Else
                            Me.mbEof = True
                        End If
                        Exit While

                    Case "i"
                        ' Open interest
                        If Convert.ToInt64(saData(1)) < Me.mlMostRecentAllowedTime Then
                            ' Set the market state
                            Me.menChange = ChartDataChange.OpenInterest
                            Me.moMktState.LastTimeTicks = Convert.ToInt64(saData(1))

                            ' Set the open interest info
                            Me.moMktState.OpenInterest = Convert.ToInt32(saData(2))
                        Else
                            Me.mbEof = True
                        End If
                        Exit While

                    Case "v"
                        ' VWAP
                        If Convert.ToInt64(saData(1)) < Me.mlMostRecentAllowedTime Then
                            ' Set the market state
                            Me.menChange = ChartDataChange.VWAP
                            Me.moMktState.LastTimeTicks = Convert.ToInt64(saData(1))

                            ' Set the VWAP info
                            If mbDecimal Then
                                Me.moMktState.VWAPrice = Price.FromInvariant(saData(2)).Value
                            Else
                                Me.moMktState.VWAPrice = Price.FromTicks(Me.moMktState.IMarketConversion, Convert.ToInt32(saData(2)))
                            End If
                        Else
                            Me.mbEof = True
                        End If
                        Exit While

                    Case "r"
                        ' RFQ
                        If Convert.ToInt64(saData(1)) < Me.mlMostRecentAllowedTime Then
                            ' Set the market state
                            Me.menChange = ChartDataChange.RFQ
                            Me.moMktState.LastTimeTicks = Convert.ToInt64(saData(1))

                            ' Set the RFQ info
                            Me.moMktState.RFQBuySell = CType(Convert.ToInt32(saData(2)) - 2, BuySell)
                            Me.moMktState.RFQVolume = Convert.ToInt32(saData(3))
                        Else
                            Me.mbEof = True
                        End If
                        Exit While

                End Select
            End While

            ' Read reports False once mbEof is set, whether by end of input or by the cutoff.
            Return Not Me.mbEof

        End Function

		''' <summary>
		''' Reads tab-separated lines whose numeric fields are decoded with ByteUtil.FromBase224.
		''' The first field is a control character naming the record type; any other first field is
		''' the time step of a trade. Each line is parsed inside a Try, so a line that fails to
		''' parse is traced and skipped instead of ending the read.
		''' </summary>
		<Obsolete("T4C files supported for reading old historical data only.", False)>
		Private Function ReadT4C() As Boolean

			'	Data in this format is not consolidated and doesn't support market switching.
            ' Read until we extract a change or we get to the EOF
            While True
                Dim sData As String = Me.TextReader.ReadLine()
                Try
                    If sData Is Nothing Then
                        ' EOF
                        Me.mbEof = True
                        Exit While
                    End If


                    ' Occasionally we pick up rubbish from before the header e.g. from a corrupt file.
                    If sData.Trim <> String.Empty Then
                        ' Leading line-break characters are stripped before splitting, so a line
                        ' starting with them is still recognised by its first field.
                        If sData.StartsWith(ControlChars.CrLf) Then
                            sData = sData.Remove(0, 2)
                        End If
                        If sData.StartsWith(ControlChars.Cr) Then
                            sData = sData.Remove(0, 1)
                        End If
                        If sData.StartsWith(ControlChars.Lf) Then
                            sData = sData.Remove(0, 1)
                        End If
                        Dim saData() As String = sData.Split(ControlChars.Tab)

                        Select Case saData(0)
                            ' ChrW(1) to ChrW(4) are TPO records. Values 2 and 4 set the opening
                            ' flag, values 3 and 4 set the closing flag, and the times in these
                            ' records are absolute.
                            Case ChrW(1), ChrW(2), ChrW(3), ChrW(4)
                                If Convert.ToInt64(ByteUtil.FromBase224(saData(1))) < Me.mlMostRecentAllowedTime Then
                                    Me.menChange = ChartDataChange.TPO
                                    Me.moMktState.TPOStartTime = Convert.ToInt64(ByteUtil.FromBase224(saData(1)))
                                    Me.moMktState.TPOPricePrice = Price.FromTicks(Me.moMktState.IMarketConversion, Convert.ToInt32(ByteUtil.FromBase224(saData(2))) * Me.moMktState.Numerator)
                                    Me.moMktState.TPOVolume = Convert.ToInt32(ByteUtil.FromBase224(saData(3)))
                                    Me.moMktState.TPOVolumeAtBid = Convert.ToInt32(ByteUtil.FromBase224(saData(4)))
                                    Me.moMktState.TPOVolumeAtOffer = Convert.ToInt32(ByteUtil.FromBase224(saData(5)))
                                    Me.moMktState.TPOIsOpening = ((saData(0) = ChrW(2)) OrElse (saData(0) = ChrW(4)))
                                    Me.moMktState.TPOIsClosing = ((saData(0) = ChrW(3)) OrElse (saData(0) = ChrW(4)))
                                Else
                                    Me.mbEof = True
                                End If
                                Exit While

                            Case ChrW(19)
                                ' Mode, quote and settlement records resolve their time through
                                ' IncrementTimeTicks, like the binary time fields.
                                If Me.IncrementTimeTicks(Convert.ToInt64(ByteUtil.FromBase224(saData(1)))) Then
                                    Me.menChange = ChartDataChange.MarketMode
                                    Me.moMktState.Mode = CType(Convert.ToInt32(ByteUtil.FromBase224(saData(2))), MarketMode)
                                Else
                                    Me.mbEof = True
                                End If
                                Exit While

                            Case ChrW(17)
                                If Me.IncrementTimeTicks(Convert.ToInt64(ByteUtil.FromBase224(saData(1)))) Then
                                    Me.menChange = ChartDataChange.Quote
                                    ' Quote prices are tick offsets from the last trade price, not
                                    ' from the previous quote.
                                    Me.moMktState.BidPrice = Me.moMktState.LastTradePrice + Price.FromTicks(Me.moMktState.IMarketConversion, ByteUtil.FromBase224(saData(2)) * Me.moMktState.Numerator)
                                    Me.moMktState.BidRealVolume = Convert.ToInt32(ByteUtil.FromBase224(saData(3)))
                                    Me.moMktState.BidImpliedVolume = Convert.ToInt32(ByteUtil.FromBase224(saData(4)))
                                    Me.moMktState.OfferPrice = Me.moMktState.LastTradePrice + Price.FromTicks(Me.moMktState.IMarketConversion, ByteUtil.FromBase224(saData(5)) * Me.moMktState.Numerator)
                                    Me.moMktState.OfferRealVolume = Convert.ToInt32(ByteUtil.FromBase224(saData(6)))
                                    Me.moMktState.OfferImpliedVolume = Convert.ToInt32(ByteUtil.FromBase224(saData(7)))
                                Else
                                    Me.mbEof = True
                                End If
                                Exit While

                            Case ChrW(20)
                                ' Market definition
                                Dim oMarketID As String = saData(1)
                                ' A definition updates the state but does not end the loop, so
                                ' Read goes straight on to the next line and never reports a
                                ' MarketDefinition change in this format.
                                Me.GetMarketState(oMarketID)
                                Dim iNumerator As Integer = Convert.ToInt32(ByteUtil.FromBase224(saData(2)))
                                Dim iDenominator As Integer = Convert.ToInt32(ByteUtil.FromBase224(saData(3)))
                                Me.moMktState.PriceCode = saData(4)
                                Me.moMktState.TickValue = Decimal.Parse(saData(5), System.Globalization.CultureInfo.InvariantCulture)
                                Me.moMktState.VTT = ""
                                Me.moMktState.MinCabPrice = Nothing
                                Me.moMktState.Decimals = Price.DenominatorToDecimals(iDenominator)
                                Me.moMktState.MinPriceIncrement = Price.NumeratorToMinPriceIncrement(iNumerator, iDenominator)
                                Me.moMktState.IMarketConversion = Nothing

                            Case ChrW(14)
                                ' New trade date, reset the market state
                                Me.moMarketState.Clear()
                                Me.moMktState = New ChartDataState(Me.moMktState.MarketID)
                                Me.moMarketState.Add(Me.moMktState.MarketID, Me.moMktState)

                                If saData.Length > 1 Then
                                    Me.menChange = ChartDataChange.TradeDate
                                    Me.mdtTradeDate = New Date(Convert.ToInt64(ByteUtil.FromBase224(saData(1))))
                                    Exit While
                                End If

                            Case ChrW(16)
                                If Me.IncrementTimeTicks(Convert.ToInt64(ByteUtil.FromBase224(saData(1)))) Then
                                    Me.menChange = ChartDataChange.Settlement
                                    Me.moMktState.SettlementPrice = Price.FromTicks(Me.moMktState.IMarketConversion, ByteUtil.FromBase224(saData(2)) * Me.moMktState.Numerator)
                                Else
                                    Me.mbEof = True
                                End If
                                Exit While

                            Case ChrW(15)
                                If Convert.ToInt64(ByteUtil.FromBase224(saData(1))) < Me.mlMostRecentAllowedTime Then
                                    Me.menChange = ChartDataChange.TradeBar
                                    Me.moMktState.BarStartTime = Convert.ToInt64(ByteUtil.FromBase224(saData(1)))
                                    ' Bar high, low and close are tick offsets from the open.
                                    Me.moMktState.BarOpenPrice = Price.FromTicks(Me.moMktState.IMarketConversion, ByteUtil.FromBase224(saData(2)) * Me.moMktState.Numerator)
                                    Me.moMktState.BarHighPrice = Me.moMktState.BarOpenPrice + Price.FromTicks(Me.moMktState.IMarketConversion, ByteUtil.FromBase224(saData(3)) * Me.moMktState.Numerator)
                                    Me.moMktState.BarLowPrice = Me.moMktState.BarOpenPrice + Price.FromTicks(Me.moMktState.IMarketConversion, ByteUtil.FromBase224(saData(4)) * Me.moMktState.Numerator)
                                    Me.moMktState.BarClosePrice = Me.moMktState.BarOpenPrice + Price.FromTicks(Me.moMktState.IMarketConversion, ByteUtil.FromBase224(saData(5)) * Me.moMktState.Numerator)
                                    Me.moMktState.BarVolume = Convert.ToInt32(ByteUtil.FromBase224(saData(6)))
                                Else
                                    Me.mbEof = True
                                End If
                                Exit While

                            Case Else
                                ' Parse the tag
                                ' Get the time step
                                Dim ldtCurrent As Long = Convert.ToInt64(ByteUtil.FromBase224(saData(0)))
                                If Me.IncrementTimeTicks(ldtCurrent) Then
                                    ' Must be a trade - there is no other way to tell with T4C format
                                    Me.menChange = ChartDataChange.Trade
                                    Me.moMktState.TradeVolume = Convert.ToInt32(ByteUtil.FromBase224(saData(1)))
                                    ' The trade price is a tick delta from the previous trade
                                    ' price, and the volume total is a delta from the previous
                                    ' total.
                                    Me.moMktState.LastTradePrice += Price.FromTicks(Me.moMktState.IMarketConversion, ByteUtil.FromBase224(saData(2)) * Me.moMktState.Numerator)
                                    Me.moMktState.LastTTV += Convert.ToInt32(ByteUtil.FromBase224(saData(3)))
                                    Dim ls As String = ByteUtil.FromBase224(saData(4))
                                    ' The fifth field decodes to at least two digit characters.
                                    ' The first minus 2 gives the spread flag, and the second
                                    ' minus 2 gives the BidOffer value.
                                    Me.moMktState.DueToSpread = ((Convert.ToInt32(ls.Substring(0, 1)) - 2) <> 0)
                                    Me.moMktState.AtBidOrOffer = CType(Convert.ToInt32(ls.Substring(1, 1)) - 2, BidOffer)
                                Else
                                    Me.mbEof = True
                                End If

                                Exit While

                        End Select
                    End If

                Catch ex As Exception
                    ' Failed to parse record, e.g. corrupt files
                    Trace.WriteLine(String.Format("ChartDataReader::ReadT4C() MarketID: [{0}], TradeDate: {1}, FormatType: {2}, DataType: {3}, Error: {4}", Me.MarketID, Me.TradeDate, Me.FormatType, Me.DataType, ex), "Error")
                End Try
            End While

            ' Lines skipped after a caught exception do not count as records, so this reflects
            ' only end of input or the cutoff.
            Return Not Me.mbEof

		End Function

#End Region

		''' <summary>
		''' Reads a 7-bit count followed by that many 7-bit values and returns their absolute
		''' values. For example, lLen 30 with 25 bytes of the record consumed, and enough bytes left
		''' in the stream, allows at most 5 values. A count of 6, or a negative count, throws
		''' InvalidDataException before any allocation.
		''' </summary>
		Private Function ReadOrderVolumes(ByVal plLen As Long, ByVal plStartPos As Long) As Integer()
			Dim iCount As Integer = EncodingUtil.Decode7BitInt(BinReader)
			Dim lPosition As Long = Me.BinReader.BaseStream.Position
			' Each volume takes at least one byte, within the record and within the stream.
			Dim lRemaining As Long = Math.Min(plLen - (lPosition - plStartPos), Me.mlStreamLength - lPosition)
			If iCount < 0 OrElse iCount > lRemaining Then
				Throw New InvalidDataException(String.Format("ChartDataReader.ReadOrderVolumes(), Invalid order volume count: {0}", iCount))
			End If
			' A count of 0 declares iNewVols(-1), which is an empty array.
			Dim iNewVols(iCount - 1) As Integer
			For i As Integer = 0 To iCount - 1
				iNewVols(i) = Math.Abs(EncodingUtil.Decode7BitInt(BinReader))
			Next
			Return iNewVols
		End Function

		''' <summary>
		''' Resolves a record's time against the current market's last time and stores it, even when
		''' that time is at or past the cutoff. Returns True only when the time is strictly earlier
		''' than mlMostRecentAllowedTime. Callers read the rest of the record only on True.
		''' </summary>
		Private Function IncrementTimeTicks(ByVal plTicks As Long) As Boolean
			Dim ldtTime As Long = Me.GetIncrementedTime(Me.moMktState.LastTimeTicks, plTicks)

            Me.moMktState.LastTimeTicks = ldtTime

            If ldtTime < Me.mlMostRecentAllowedTime Then
                Return True
            Else
                Return False
            End If
        End Function

		''' <summary>
		''' Small values are deltas added to the base; values above the fixed threshold are taken as
		''' absolute tick counts. For example, base 1000 and value 50 give 1050, while a full
		''' timestamp above the threshold replaces the base.
		''' </summary>
		Private Function GetIncrementedTime(ByVal plBaseTicks As Long, ByVal plTicks As Long) As Long
			If plTicks > 599266080000000000 Then ' >= 1900-01-01
				' Is absolute date/time
				Return plTicks

			Else
				' Is pls increment
				Return plBaseTicks + plTicks

			End If
		End Function

		''' <summary>
		''' Compares hour and minute only, ignoring date and seconds, with the start inclusive and
		''' the end exclusive. For example, 08:30 to 15:15 includes 08:30 and 15:14 but not 15:15. A
		''' start later than the end wraps past midnight: 17:00 to 16:00 includes 17:00 and 03:00
		''' but not 16:30.
		''' </summary>
		Private Function IsTimeInSession(ByVal pdtSessionStartTime As Date, ByVal pdtSessionEndTime As Date, ByVal pdtTime As Date) As Boolean
			Dim iStartHour As Integer = pdtSessionStartTime.Hour
			Dim iStartMinute As Integer = pdtSessionStartTime.Minute
			Dim iEndHour As Integer = pdtSessionEndTime.Hour
			Dim iEndMinute As Integer = pdtSessionEndTime.Minute
			Dim iTimeHour As Integer = pdtTime.Hour
			Dim iTimeMinute As Integer = pdtTime.Minute

			' A start of Date.MinValue, or equal start and end hour and minute, means no session
			' restriction.
			If pdtSessionStartTime = Date.MinValue OrElse (iStartHour = iEndHour AndAlso iStartMinute = iEndMinute) Then
				' If the Session Start and End times are the same then always return true (24 hour session)
				Return True

			Else
				' Same hour with a smaller start minute counts as not wrapping, while a larger
				' start minute falls to the midnight-wrapping branch.
				If (iStartHour < iEndHour) OrElse (iStartHour = iEndHour AndAlso iStartMinute <= iEndMinute) Then
					' Session period doesn't cover midnight
					Return Not ((iTimeHour < iStartHour OrElse (iTimeHour = iStartHour AndAlso iTimeMinute < iStartMinute)) OrElse
								(iTimeHour > iEndHour OrElse (iTimeHour = iEndHour AndAlso iTimeMinute >= iEndMinute)))
				Else
					' Session period covers midnight
					Return (iTimeHour <= iEndHour AndAlso (iTimeHour <> iEndHour OrElse iTimeMinute < iEndMinute)) OrElse
							(iTimeHour >= iStartHour AndAlso (iTimeHour <> iStartHour OrElse Not iTimeMinute < iStartMinute))
				End If
			End If
		End Function

	End Class

	Public Enum JsonTags
		time
		lastprice
		direction
		volume
	End Enum
End Namespace
