' Writes aggregated chart data as a sequence of length-prefixed records. Each record is built in
' its own memory buffer, starting with a 7-bit type code: 1 header, 2 market definition, 3 market
' ID, 4 trade date, 10 or 11 bar, 20 mode, 21 open interest and 22 settlement. The buffer's length
' is then written 7-bit encoded to the output, followed by the buffer's bytes. Each public Save
' method first throws if the writer has been disposed, then calls CheckState. CheckState writes
' the header and definition once per session and writes the trade date or market ID again only
' when it changes, so later records apply to the most recent ones. Close resets that session
' state, and Dispose calls Close and then disposes the output writer.
Namespace T4

    Public Class ChartDataWriterAggr
        Implements IDisposable

        ''' <summary>
        ''' The BinaryWriter is created without leaveOpen, so disposing this object also closes
        ''' poStream.
        ''' </summary>
        Public Sub New(ByVal poMarket As ChartFormatAggr.MarketDefintion, ByVal poStream As IO.Stream)
            Me.moMarket = poMarket
            Me.moWriter = New IO.BinaryWriter(poStream, System.Text.Encoding.UTF8)
        End Sub

        Private ReadOnly moMarket As ChartFormatAggr.MarketDefintion
        Private moWriter As IO.BinaryWriter
        ''' <summary>
        ''' Becomes True once the header and market definition records have been written, and is
        ''' reset by Close.
        ''' </summary>
        Protected mbSOF As Boolean = False

        ''' <summary>
        ''' Nothing here is Date.MinValue and acts as "no date written yet", so a trade date equal
        ''' to Date.MinValue is written again on every call.
        ''' </summary>
        Private mdtTradeDate As Date = Nothing
        Private msMarketID As String = String.Empty

        Public Overridable Overloads Sub Dispose() Implements IDisposable.Dispose
            If Me.moWriter IsNot Nothing Then
                Me.Close()
                Me.moWriter.Dispose()
                moWriter = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Only resets session state; it neither flushes nor closes the stream. The next save
        ''' therefore writes the header, definition, trade date and market ID again.
        ''' </summary>
        Public Sub Close()
            Me.mbSOF = False
            Me.mdtTradeDate = Nothing
            Me.msMarketID = String.Empty
        End Sub

        Public Sub SaveMarketMode(
            ByVal psMarketID As String,
            ByVal pdtTradeDate As Date,
            ByVal pdtTime As Date,
            ByVal pMode As MarketMode
        )

            If Me.moWriter Is Nothing Then
                Throw New ObjectDisposedException(
                    "ChartDataWriterAggr",
                    "Attempted to write to a disposed chart data writer."
                )
            End If

            Me.CheckState(pdtTradeDate, psMarketID)

            ' This local moWriter hides the field of the same name: it fills the record buffer,
            ' while Me.moWriter is the real output.
            Dim moStream As New System.IO.MemoryStream(64)
            Dim moWriter As New System.IO.BinaryWriter(moStream, System.Text.Encoding.UTF8)
            EncodingUtil.Encode7BitInt(20, moWriter)
            EncodingUtil.Encode7BitLong(pdtTime.Ticks, moWriter)
            EncodingUtil.Encode7BitInt(CInt(pMode), moWriter)
            ' The length prefix comes before the body, so a 12-byte body is written as the encoded
            ' value 12 followed by those 12 bytes, which lets a reader skip record types it does
            ' not know.
            EncodingUtil.Encode7BitLong(moStream.Length, Me.moWriter)
            Me.moWriter.Write(moStream.ToArray)
            moWriter.Close()
            ' Flushing after each record pushes it through to the underlying stream straight away
            ' rather than leaving it in the writer.
            Me.moWriter.Flush()

        End Sub

        Public Sub SaveSettlement(
            ByVal psMarketID As String,
            ByVal pdtTradeDate As Date,
            ByVal pdtTime As Date,
            ByVal prcSettlementPrice As Price,
            ByVal pbHeld As Boolean
        )

            If Me.moWriter Is Nothing Then
                Throw New ObjectDisposedException(
                    "ChartDataWriterAggr",
                    "Attempted to write to a disposed chart data writer."
                )
            End If

            Me.CheckState(pdtTradeDate, psMarketID)

            Dim moStream As New System.IO.MemoryStream(64)
            Dim moWriter As New System.IO.BinaryWriter(moStream, System.Text.Encoding.UTF8)
            EncodingUtil.Encode7BitInt(22, moWriter)
            EncodingUtil.Encode7BitLong(pdtTime.Ticks, moWriter)
            EncodingUtil.EncodePrice(prcSettlementPrice, moWriter)
            ' BinaryWriter writes a Boolean as a single byte.
            moWriter.Write(pbHeld)
            EncodingUtil.Encode7BitLong(moStream.Length, Me.moWriter)
            Me.moWriter.Write(moStream.ToArray)
            moWriter.Close()
            Me.moWriter.Flush()

        End Sub

        Public Sub SaveOpenInterest(
            ByVal psMarketID As String,
            ByVal pdtTradeDate As Date,
            ByVal pdtTime As Date,
            ByVal piOpenInterest As Integer
        )

            If Me.moWriter Is Nothing Then
                Throw New ObjectDisposedException(
                    "ChartDataWriterAggr",
                    "Attempted to write to a disposed chart data writer."
                )
            End If

            Me.CheckState(pdtTradeDate, psMarketID)

            Dim moStream As New System.IO.MemoryStream(64)
            Dim moWriter As New System.IO.BinaryWriter(moStream, System.Text.Encoding.UTF8)
            EncodingUtil.Encode7BitInt(21, moWriter)
            EncodingUtil.Encode7BitLong(pdtTime.Ticks, moWriter)
            EncodingUtil.Encode7BitInt(piOpenInterest, moWriter)
            EncodingUtil.Encode7BitLong(moStream.Length, Me.moWriter)
            Me.moWriter.Write(moStream.ToArray)
            moWriter.Close()
            Me.moWriter.Flush()

        End Sub

        Public Sub SaveBar(ByVal poBar As ChartFormatAggr.Bar)

            If Me.moWriter Is Nothing Then
                Throw New ObjectDisposedException(
                    "ChartDataWriterAggr",
                    "Attempted to write to a disposed chart data writer."
                )
            End If

            Me.CheckState(poBar.TradeDate, poBar.MarketID)

            ' Prices are converted to multiples of the market's minimum increment, and the choice
            ' between record types 10 and 11 depends on these values.
            Dim lowIncrements As Decimal = poBar.LowPrice.ToIncrements(Me.moMarket)
            Dim openIncrements As Decimal = poBar.OpenPrice.ToIncrements(Me.moMarket)
            Dim hiIncrements As Decimal = poBar.HighPrice.ToIncrements(Me.moMarket)
            Dim closeIncrements As Decimal = poBar.ClosePrice.ToIncrements(Me.moMarket)

            Dim moStream As New System.IO.MemoryStream(256)
            Dim moWriter As New System.IO.BinaryWriter(moStream, System.Text.Encoding.UTF8)
            ' Record 10 is used when all four prices are whole increments. For example, low 100,
            ' open 102, high 105 and close 103 write 2, 5, 100 and 3: open, high and close as
            ' offsets from low, with low itself absolute. CInt raises OverflowException if any
            ' value falls outside Integer range.
            If (lowIncrements Mod Decimal.One = 0) _
                    AndAlso (openIncrements Mod Decimal.One = 0) _
                    AndAlso (hiIncrements Mod Decimal.One = 0) _
                    AndAlso (closeIncrements Mod Decimal.One = 0) Then
                EncodingUtil.Encode7BitInt(10, moWriter)
                EncodingUtil.Encode7BitLong(poBar.Time.Ticks, moWriter)
                ' The close time is stored as a tick duration from the bar's start time, not as an
                ' absolute time.
                EncodingUtil.Encode7BitLong(poBar.CloseTime.Ticks - poBar.Time.Ticks, moWriter)
                EncodingUtil.Encode7BitInt(CInt(openIncrements - lowIncrements), moWriter)
                EncodingUtil.Encode7BitInt(CInt(hiIncrements - lowIncrements), moWriter)
                EncodingUtil.Encode7BitInt(CInt(lowIncrements), moWriter)
                EncodingUtil.Encode7BitInt(CInt(closeIncrements - lowIncrements), moWriter)
                EncodingUtil.Encode7BitInt(poBar.Volume, moWriter)
                EncodingUtil.Encode7BitInt(poBar.VolumeAtBid, moWriter)
                EncodingUtil.Encode7BitInt(poBar.VolumeAtOffer, moWriter)
                EncodingUtil.Encode7BitInt(poBar.Trades, moWriter)
                EncodingUtil.Encode7BitInt(poBar.TradesAtBid, moWriter)
                EncodingUtil.Encode7BitInt(poBar.TradesAtOffer, moWriter)
            Else
                ' Record 11 is the fallback when any price is a fraction of an increment, and it
                ' stores all four prices in full through EncodePrice.
                EncodingUtil.Encode7BitInt(11, moWriter)
                EncodingUtil.Encode7BitLong(poBar.Time.Ticks, moWriter)
                EncodingUtil.Encode7BitLong(poBar.CloseTime.Ticks - poBar.Time.Ticks, moWriter)
                EncodingUtil.EncodePrice(poBar.OpenPrice, moWriter)
                EncodingUtil.EncodePrice(poBar.HighPrice, moWriter)
                EncodingUtil.EncodePrice(poBar.LowPrice, moWriter)
                EncodingUtil.EncodePrice(poBar.ClosePrice, moWriter)
                EncodingUtil.Encode7BitInt(poBar.Volume, moWriter)
                EncodingUtil.Encode7BitInt(poBar.VolumeAtBid, moWriter)
                EncodingUtil.Encode7BitInt(poBar.VolumeAtOffer, moWriter)
                EncodingUtil.Encode7BitInt(poBar.Trades, moWriter)
                EncodingUtil.Encode7BitInt(poBar.TradesAtBid, moWriter)
                EncodingUtil.Encode7BitInt(poBar.TradesAtOffer, moWriter)
            End If
            EncodingUtil.Encode7BitLong(moStream.Length, Me.moWriter)
            Me.moWriter.Write(moStream.ToArray)
            moWriter.Close()
            Me.moWriter.Flush()

        End Sub

#Region " Helper Methods "

#Region " Non-Price Related "

        ''' <summary>
        ''' Checks if the header records have been saved yet, also checks that the trade date and market 
        ''' have been saved.
        ''' </summary>
        Private Sub CheckState(ByVal pdtTradeDate As Date, ByVal psMarketID As String)

            'Check if we have saved the file identifier (version)
            If mbSOF = False Then
                ' The header record is type code 1 followed by Write(1). Because 1 is an Integer
                ' literal, that call writes a 4-byte little-endian Int32, not a 7-bit value.
                Dim moStream As New IO.MemoryStream(128)
                Dim moWriter As New IO.BinaryWriter(moStream, System.Text.Encoding.UTF8)
                EncodingUtil.Encode7BitInt(1, moWriter)
                moWriter.Write(1)
                EncodingUtil.Encode7BitLong(moStream.Length, Me.moWriter)
                Me.moWriter.Write(moStream.ToArray)
                moWriter.Close()
                mbSOF = True

                'Save market definition
                moStream = New IO.MemoryStream(2048)
                moWriter = New IO.BinaryWriter(moStream, System.Text.Encoding.UTF8)
                ' The definition stores a numerator and denominator derived from MinPriceIncrement
                ' and Decimals, and a tick value derived from the point value, then repeats
                ' Decimals and MinPriceIncrement directly. Strings are written length-prefixed in
                ' UTF-8, and MinCabPrice may be null through EncodePriceN.
                EncodingUtil.Encode7BitInt(2, moWriter)
                ' This market ID comes from the definition given to the constructor, whereas
                ' record 3 carries the market ID of each save call.
                moWriter.Write(moMarket.MarketID)
                EncodingUtil.Encode7BitInt(Price.MinPriceIncrementToNumerator(moMarket.MinPriceIncrement, moMarket.Decimals), moWriter)
                EncodingUtil.Encode7BitInt(Price.DecimalsToDenominator(moMarket.Decimals), moWriter)
                moWriter.Write(moMarket.PriceCode)
                EncodingUtil.EncodeDecimal(Price.PointValueToTickValue(moMarket.PointValue, moMarket.MinPriceIncrement), moWriter)
                moWriter.Write(moMarket.VTT)
                EncodingUtil.EncodePriceN(moMarket.MinCabPrice, moWriter)
                EncodingUtil.Encode7BitInt(moMarket.Decimals, moWriter)
                EncodingUtil.EncodePrice(moMarket.MinPriceIncrement, moWriter)
                EncodingUtil.Encode7BitLong(moStream.Length, Me.moWriter)
                Me.moWriter.Write(moStream.ToArray)
                moWriter.Close()
                Me.moWriter.Flush()

            End If

            'Save the trade date if it has changed
            If mdtTradeDate = Nothing OrElse pdtTradeDate <> mdtTradeDate Then
                ' Record 4 holds the trade date's ticks, and the date is stored afterwards so
                ' identical dates in later calls are skipped.
                Dim moStream As New IO.MemoryStream(128)
                Dim moWriter As New IO.BinaryWriter(moStream, System.Text.Encoding.UTF8)
                EncodingUtil.Encode7BitInt(4, moWriter)
                EncodingUtil.Encode7BitLong(pdtTradeDate.Ticks, moWriter)
                EncodingUtil.Encode7BitLong(moStream.Length, Me.moWriter)
                Me.moWriter.Write(moStream.ToArray)
                moWriter.Close()
                Me.moWriter.Flush()
                Me.mdtTradeDate = pdtTradeDate

            End If

            'Save the market id if it has changed
            If msMarketID = "" OrElse psMarketID <> msMarketID Then
                ' Record 3 holds the market ID. An empty psMarketID never matches the stored ""
                ' test, so it is written again on every call.
                Dim moStream As New IO.MemoryStream(2048)
                Dim moWriter As New IO.BinaryWriter(moStream, System.Text.Encoding.UTF8)
                EncodingUtil.Encode7BitInt(3, moWriter)
                moWriter.Write(psMarketID)
                EncodingUtil.Encode7BitLong(moStream.Length, Me.moWriter)
                Me.moWriter.Write(moStream.ToArray)
                moWriter.Close()
                Me.moWriter.Flush()
                Me.msMarketID = psMarketID

            End If

        End Sub

#End Region

#End Region

    End Class

End Namespace
