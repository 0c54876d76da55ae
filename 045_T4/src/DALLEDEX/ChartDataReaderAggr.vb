' Decodes an aggregated chart stream made of length-prefixed blocks and passes each decoded item
' to an IChartDataHandler as soon as it is read. Read walks the stream one block at a time: a
' 7-bit length, then a 7-bit block type, then a body whose layout depends on the type. Version,
' TradeDate and LongMarketID blocks only change reader state. That state (trade date, market ID,
' and the market from the last definition block) is then stamped onto, or used to price, every
' later bar, mode, settlement and open interest callback. After each block the position is reset
' from the declared length, so unknown or partly read bodies are stepped over.
Imports T4.ChartFormatAggr

Namespace T4
	Public Class ChartDataReaderAggr
        Private ReadOnly moReader As IO.BinaryReader
        ''' <summary>
        ''' Overwritten by each Version block; stays 1 when the stream has none.
        ''' </summary>
        Private miBinVersion As Integer = 1
        ''' <summary>
        ''' Market from the most recent MarketDefinition block; LongBar blocks convert their
        ''' increments through it, so a definition has to come before such bars, and Version blocks
        ''' do not clear it.
        ''' </summary>
        Private moMarket As MarketDefintion
        Private mdtTradeDate As Date = Date.MinValue
        Private msMarketID As String = String.Empty
        Private mlStreamLength As Long
        Protected mbEof As Boolean = False
        ''' <summary>
        ''' Kind of the last block handled; Version blocks and unknown block types put it back to
        ''' None.
        ''' </summary>
        Private menChange As ChartDataChange = ChartDataChange.None

        Public Sub New(ByVal poStream As IO.Stream)
            ' The length is taken once, so Read stops where the stream ended when the reader was
            ' built and bytes appended later are not read.
            mlStreamLength = poStream.Length
            ' BinaryReader strings are length-prefixed and are decoded here as UTF-8.
            moReader = New IO.BinaryReader(poStream, Text.Encoding.UTF8)
        End Sub

        Public Sub Read(ByVal poHandler As IChartDataHandler)
            While moReader.BaseStream.Position < mlStreamLength
                ' Start of the block, kept so the amount of it consumed can be measured after
                ' decoding.
                Dim lPosition As Long = moReader.BaseStream.Position
                Dim llBlockLength As Long = EncodingUtil.Decode7BitLong(moReader)

                ' With a zero length no type is read; the length prefix alone has been consumed,
                ' so the skip at the end does not fire and the next block starts at the following
                ' byte.
                If llBlockLength > 0 Then
                    Dim liBlockType As Integer = EncodingUtil.Decode7BitInt(moReader)

                    Select Case liBlockType
                        Case ChartFormatAggr.BlockTypes.Version
                            miBinVersion = moReader.ReadInt32
                            ' A new version section starts fresh: trade date, market ID and change
                            ' kind go back to their defaults until their own blocks arrive.
                            mdtTradeDate = Date.MinValue
                            msMarketID = String.Empty
                            menChange = ChartDataChange.None
                        Case ChartFormatAggr.BlockTypes.MarketDefinition
                            Dim lsMarketID As String = moReader.ReadString
                            Dim liNumerator As Integer = EncodingUtil.Decode7BitInt(moReader)
                            Dim liDenominator As Integer = EncodingUtil.Decode7BitInt(moReader)
                            Dim lsPriceCode As String = moReader.ReadString
                            Dim ldecTickValue As Decimal = EncodingUtil.DecodeDecimal(moReader)
                            Dim lsVPT As String = moReader.ReadString
                            Dim lprcCabPrice As Price? = EncodingUtil.DecodePriceN(moReader)

                            Dim liDecimals As Integer
                            Dim lMinIncrementPrice As Price
                            ' Shorter definitions end after the CAB price, so bytes still left
                            ' inside the declared length mean the extended decimals and increment
                            ' follow.
                            If moReader.BaseStream.Position - lPosition < llBlockLength Then
                                ' New internal definitions: use this method so we can handle denominators not connected to power of 10
                                liDecimals = EncodingUtil.Decode7BitInt(moReader)
                                lMinIncrementPrice = EncodingUtil.DecodePrice(moReader)
                            Else
                                ' Without the extended fields, decimals and minimum increment are
                                ' derived from the numerator and denominator alone.
                                liDecimals = Price.DenominatorToDecimals(liDenominator)
                                lMinIncrementPrice = Price.NumeratorToMinPriceIncrement(liNumerator, liDenominator)
                            End If

                            moMarket = New MarketDefintion(lsMarketID, lMinIncrementPrice, liDecimals, lsPriceCode, ldecTickValue, lsVPT, lprcCabPrice)
                            menChange = ChartDataChange.MarketDefinition
                            poHandler.OnMarketDefinition(lsMarketID, lMinIncrementPrice, liDecimals, lsPriceCode, ldecTickValue, lsVPT, lprcCabPrice)
                        Case ChartFormatAggr.BlockTypes.TradeDate
                            ' Dates are stored as DateTime ticks; this date is stamped on every
                            ' later bar, mode, settlement and open interest callback.
                            mdtTradeDate = New Date(EncodingUtil.Decode7BitLong(moReader))
                            menChange = ChartDataChange.MarketDefinition
                        Case ChartFormatAggr.BlockTypes.LongMarketID
                            ' Bars and the other callbacks report this ID, not the one from the
                            ' market definition block.
                            msMarketID = moReader.ReadString
                            menChange = ChartDataChange.MarketSwitch
                        Case ChartFormatAggr.BlockTypes.LongBar
                            Dim ldtBarStart As New Date(EncodingUtil.Decode7BitLong(moReader))
                            ' Close is stored as a tick offset from the start, so an offset of
                            ' 600000000 puts the close 60 seconds after the start.
                            Dim ldtBarClose As New Date(ldtBarStart.Ticks + EncodingUtil.Decode7BitLong(moReader))
                            Dim ldecOpenPriceIncrements As New Decimal(EncodingUtil.Decode7BitInt(moReader))
                            Dim ldecHighPriceIncrements As New Decimal(EncodingUtil.Decode7BitInt(moReader))
                            Dim ldecLowPriceIncrements As New Decimal(EncodingUtil.Decode7BitInt(moReader))
                            Dim ldecClosePriceIncrements As New Decimal(EncodingUtil.Decode7BitInt(moReader))

                            Dim liBarVol As Integer = EncodingUtil.Decode7BitInt(moReader)
                            Dim liBarBidVol As Integer = EncodingUtil.Decode7BitInt(moReader)
                            Dim liBarOfferVol As Integer = EncodingUtil.Decode7BitInt(moReader)
                            Dim liBarTrades As Integer = EncodingUtil.Decode7BitInt(moReader)
                            Dim liBarTradesAtBid As Integer = EncodingUtil.Decode7BitInt(moReader)
                            Dim liBarTradesAtOffer As Integer = EncodingUtil.Decode7BitInt(moReader)

                            ' LongBar stores open, high and close as increments above the low, so
                            ' each is rebuilt by adding the low back: a low of 100 and an open of
                            ' 3 give an open of 103 increments before conversion through moMarket.
                            Dim lBar As New Bar(mdtTradeDate, ldtBarStart, ldtBarClose, msMarketID, _
                                                Price.FromIncrements(moMarket, ldecOpenPriceIncrements + ldecLowPriceIncrements), _
                                                Price.FromIncrements(moMarket, ldecHighPriceIncrements + ldecLowPriceIncrements), _
                                                Price.FromIncrements(moMarket, ldecLowPriceIncrements), _
                                                Price.FromIncrements(moMarket, ldecClosePriceIncrements + ldecLowPriceIncrements), _
                                                liBarVol, liBarBidVol, liBarOfferVol, liBarTrades, liBarTradesAtBid, liBarTradesAtOffer)
                            menChange = ChartDataChange.TradeBar
                            poHandler.OnBar(lBar)
                        Case ChartFormatAggr.BlockTypes.OptimalLongBar
                            Dim ldtBarStart As New Date(EncodingUtil.Decode7BitLong(moReader))
                            Dim ldtBarClose As New Date(ldtBarStart.Ticks + EncodingUtil.Decode7BitLong(moReader))
                            ' This form carries complete prices, so they go into the bar unchanged
                            ' and no market definition is needed to convert them.
                            Dim lprcOpenPriceIncrements As Price = EncodingUtil.DecodePrice(moReader)
                            Dim lprcHighPriceIncrements As Price = EncodingUtil.DecodePrice(moReader)
                            Dim lprcLowPriceIncrements As Price = EncodingUtil.DecodePrice(moReader)
                            Dim lprcClosePriceIncrements As Price = EncodingUtil.DecodePrice(moReader)

                            Dim liBarVol As Integer = EncodingUtil.Decode7BitInt(moReader)
                            Dim liBarBidVol As Integer = EncodingUtil.Decode7BitInt(moReader)
                            Dim liBarOfferVol As Integer = EncodingUtil.Decode7BitInt(moReader)
                            Dim liBarTrades As Integer = EncodingUtil.Decode7BitInt(moReader)
                            Dim liBarTradesAtBid As Integer = EncodingUtil.Decode7BitInt(moReader)
                            Dim liBarTradesAtOffer As Integer = EncodingUtil.Decode7BitInt(moReader)

                            Dim lBar As New Bar(mdtTradeDate, ldtBarStart, ldtBarClose, msMarketID, _
                                                lprcOpenPriceIncrements, lprcHighPriceIncrements, lprcLowPriceIncrements, lprcClosePriceIncrements, _
                                                liBarVol, liBarBidVol, liBarOfferVol, liBarTrades, liBarTradesAtBid, liBarTradesAtOffer)
                            menChange = ChartDataChange.TradeBar
                            poHandler.OnBar(lBar)
                        Case ChartFormatAggr.BlockTypes.MarketMode
                            Dim ldtMode As Date = New Date(EncodingUtil.Decode7BitLong(moReader))
                            ' The decoded integer is converted to MarketMode implicitly.
                            Dim lenMarketMode As MarketMode = EncodingUtil.Decode7BitInt(moReader)

                            menChange = ChartDataChange.MarketMode
                            poHandler.OnModeChange(msMarketID, mdtTradeDate, ldtMode, lenMarketMode)

                        Case ChartFormatAggr.BlockTypes.Settlement
                            Dim ldtMode As Date = New Date(EncodingUtil.Decode7BitLong(moReader))
                            Dim lprcSettlement As Price = EncodingUtil.DecodePrice(moReader)
                            ' The held flag is a single byte read by BinaryReader.
                            Dim lbHeld As Boolean = moReader.ReadBoolean()

                            menChange = ChartDataChange.Settlement
                            poHandler.OnSettlement(msMarketID, mdtTradeDate, ldtMode, lprcSettlement, lbHeld)
                        Case ChartFormatAggr.BlockTypes.OpenInterest
                            Dim ldtMode As Date = New Date(EncodingUtil.Decode7BitLong(moReader))
                            Dim liOI As Integer = EncodingUtil.Decode7BitInt(moReader)

                            menChange = ChartDataChange.OpenInterest
                            poHandler.OnOpenInterest(msMarketID, mdtTradeDate, ldtMode, liOI)
                        Case Else
                            ' Unknown types read nothing past the type byte, and the skip below
                            ' then moves over the whole body.
                            menChange = ChartDataChange.None
                    End Select
                End If

                ' Read past anything left over at the end
                If moReader.BaseStream.Position - lPosition <= llBlockLength Then
                    ' The block is taken to end at lPosition + 1 + llBlockLength. Example: with a
                    ' length of 10 read at position 100 and the position now at 106, the seek
                    ' moves 5 bytes to 111. The skip runs only while fewer than 1 + llBlockLength
                    ' bytes have been consumed.
                    moReader.BaseStream.Seek(1 + llBlockLength - (moReader.BaseStream.Position - lPosition), IO.SeekOrigin.Current)
                End If
            End While
        End Sub

        ''' <summary>
        ''' Called synchronously from Read in stream order; the market ID and trade date passed are
        ''' whatever the last LongMarketID and TradeDate blocks set, or empty and Date.MinValue if
        ''' none has appeared since the last Version block.
        ''' </summary>
        Public Interface IChartDataHandler
            Sub OnMarketDefinition(ByVal psMarketID As String, ByVal pMinPriceIncrement As Price, _
                ByVal pDecimals As Integer, ByVal psPriceCode As String, ByVal pdecTickValue As Decimal, _
                ByVal psVPT As String, ByVal prcMinCabPrice As Price?)
            Sub OnBar(ByVal poBar As Bar)
            Sub OnModeChange(ByVal psMarketID As String, ByVal pdtTradeDate As Date, ByVal pdtTime As Date, ByVal penMarketMode As MarketMode)
            Sub OnSettlement(ByVal psMarketID As String, ByVal pdtTradeDate As Date, ByVal pdtTime As Date, ByVal prcSettlementPrice As Price, _
                ByVal pbHeld As Boolean)
            Sub OnOpenInterest(ByVal psMarketID As String, ByVal pdtTradeDate As Date, ByVal pdtTime As Date, ByVal piOpenInterest As Integer)
        End Interface
    End Class
End Namespace
