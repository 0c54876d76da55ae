' Writes one trading day of chart data as ASCII CSV text, one record per line, and each line
' starts with a letter that names its kind. The constructor writes the "e" file record first. Each
' Save method then looks up the per-market state from the base class and skips values that have
' not changed. If price parameters differ, it writes a "d" record through CheckForDataChange. It
' then writes its own record, stores the new values in that state and flushes. Before the first
' record of each kind, an "h=" line names that kind's columns, and any format other than CSV
' throws at construction.
Imports System.IO
Imports System.Text
Imports System.Globalization

Namespace T4
    Public Class ChartDataWriterText
        Inherits ChartDataWriter

        ''' <summary>
        ''' Created only in the CSV branch of each constructor, since any other format throws. Every
        ''' Save method writes through it, and Dispose closes it, which with a StreamWriter also
        ''' closes the stream passed to the constructor.
        ''' </summary>
        Private ReadOnly Writer As TextWriter

        ''' <summary>
        ''' One flag per record letter, set after that kind's "h=" column line is written, so each
        ''' header line appears at most once per writer, just before the first record of its kind.
        ''' Header lines start with "h=" and held-settlement rows start with "h,", which keeps the
        ''' two apart.
        ''' </summary>
        Private mbHeader_d As Boolean = False
        Private mbHeader_m As Boolean = False
        Private mbHeader_t As Boolean = False
        Private mbHeader_u As Boolean = False
        Private mbHeader_q As Boolean = False
        Private mbHeader_s As Boolean = False
        Private mbHeader_r As Boolean = False
        Private mbHeader_h As Boolean = False
        Private mbHeader_c As Boolean = False
        Private mbHeader_i As Boolean = False
        Private mbHeader_v As Boolean = False
        Private mbHeader_x As Boolean = False

        ''' <summary>
        ''' Opens the ASCII writer and writes the header line and the "e" record. That record holds
        ''' the trade date as Date.Ticks, then "c" in the Consolidated column only when that option
        ''' flag is set, then 1 in the Decimal column.
        ''' </summary>
        Friend Sub New(ByVal poStream As System.IO.Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal penOptions As ChartFormat.Options)
            MyBase.New(pdTradeDate, psMarketID, penFormatType, penDataType, penOptions)

            ' Bit test on the option flags: when Consolidated is set among other flags, the And
            ' keeps just that bit, which then equals the flag.
            Dim lbConsolidated As Boolean = ((penOptions And ChartFormat.Options.Consolidated) = ChartFormat.Options.Consolidated)

            Select Case Me.FormatType
                Case ChartDataFormat.CSV
                    Me.Writer = New StreamWriter(poStream, ASCIIEncoding.ASCII)

                    'Write the file type 
                    Me.Writer.WriteLine("h=e,TradeDate,Consolidated,Decimal")

                    If lbConsolidated Then
                        Me.Writer.WriteLine(String.Format("e,{0},c,1", pdTradeDate.Ticks))
                    Else
                        Me.Writer.WriteLine(String.Format("e,{0},,1", pdTradeDate.Ticks))
                    End If

                Case Else
                    Throw New System.Exception(String.Format("ChartDataWriter::New FormatType [{0}] not supported", Me.FormatType))
            End Select
        End Sub

        ''' <summary>
        ''' Same as the other constructor but without a market ID, and its "e" record always leaves
        ''' the Consolidated column empty, whatever the options hold.
        ''' </summary>
        Friend Sub New(ByVal poStream As System.IO.Stream, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal penOptions As ChartFormat.Options)
            MyBase.New(pdTradeDate, penFormatType, penDataType, penOptions)

            Select Case Me.FormatType
                Case ChartDataFormat.CSV
                    Me.Writer = New StreamWriter(poStream, ASCIIEncoding.ASCII)

                    'Write the file type 
                    Me.Writer.WriteLine("h=e,TradeDate,Consolidated,Decimal")

                    Me.Writer.WriteLine(String.Format("e,{0},,1", pdTradeDate.Ticks))

                Case Else
                    Throw New System.Exception(String.Format("ChartDataWriter::New FormatType [{0}] not supported", Me.FormatType))
            End Select
        End Sub
        ''' <summary>
        ''' Base disposal runs first, then the writer is flushed and closed. Any exception from
        ''' flushing or closing is swallowed, so Dispose does not throw for it.
        ''' </summary>
        Public Overrides Sub Dispose()
            MyBase.Dispose()

            Try
                Me.Writer.Flush()
                Me.Writer.Close()
            Catch
            End Try

        End Sub

        ''' <summary>
        ''' Records a trade only when it has volume and the total traded volume is positive and
        ''' differs from the last one stored for the market, so a repeated update with the same
        ''' total is ignored. The data type picks the output: Trade writes a "t" line and TickChange
        ''' writes nothing here. TPO feeds AggregateTPO, and every other type feeds AggregateTrade
        ''' as a one-trade bar whose open, high, low and close are all the trade price.
        ''' </summary>
        Public Overrides Sub SaveTrade(ByVal psMarketID As String, ByVal plTimeTicks As Int64, ByVal piLastTradeVolume As Integer, ByVal poLastTradePrice As Price, ByVal piTotalTradedVolume As Integer, ByVal pMinPriceIncrement As Price, ByVal pDecimals As Integer, ByVal psPriceCode As String, ByVal pdecTickValue As Decimal, ByVal pVTT As String, ByVal pMinCabPrice As Price?, ByVal pbDueToSpread As Boolean, ByVal penAtBidOrOffer As BidOffer, ByVal parrOrderVolumes() As Integer)
            Dim lMktState As ChartDataState = GetMarketState(psMarketID)

            If piLastTradeVolume > 0 AndAlso lMktState.LastTTV <> piTotalTradedVolume AndAlso piTotalTradedVolume > 0 Then
                CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, psPriceCode, pdecTickValue, pVTT, pMinCabPrice)

                If (Me.DataType = ChartDataType.Trade) Then
                    Select Case Me.FormatType
                        Case ChartDataFormat.CSV
                            If Not mbHeader_t Then
                                Me.Writer.WriteLine("h=t,TimeTicks,LastTradeVolume,LastTradePrice,TotalTradedVolume,DueToSpread,AtBidOrOffer,OrderVolumes")
                                mbHeader_t = True
                            End If
                            Dim lsOrderVolumes As String = ""
                            ' Order volumes are joined with semicolons so they stay in the single
                            ' last CSV column, and a null or empty array leaves that column empty.
                            If Not (parrOrderVolumes Is Nothing) AndAlso (parrOrderVolumes.Length > 0) Then
                                lsOrderVolumes = String.Join(";", parrOrderVolumes)
                            End If
                            ' CInt on a VB Boolean gives -1 for True and 0 for False, so adding 2
                            ' writes 1 for due-to-spread and 2 otherwise. The BidOffer value is
                            ' shifted by 2 the same way.
                            Me.Writer.WriteLine(String.Format("t,{0},{1},{2},{3},{4},{5},{6}", plTimeTicks, piLastTradeVolume, poLastTradePrice, piTotalTradedVolume, CInt(pbDueToSpread) + 2, Convert.ToInt32(penAtBidOrOffer) + 2, lsOrderVolumes))
                    End Select
                    Me.Writer.Flush()
                ElseIf (Me.DataType = ChartDataType.TickChange) Then
                ElseIf (Me.DataType = ChartDataType.TPO) Then
                    AggregateTPO(psMarketID, plTimeTicks, poLastTradePrice, piLastTradeVolume, pbDueToSpread, penAtBidOrOffer)
                Else
                    ' Bid and offer volumes get the trade volume only on the matching side, and
                    ' the side counts get 1 there. A 5-lot at the bid passes 5 and 0 as volumes
                    ' and 1 and 0 as counts, with a total count of 1, and a trade at neither side
                    ' passes zeros for both sides.
                    AggregateTrade(psMarketID, plTimeTicks, plTimeTicks, poLastTradePrice, poLastTradePrice, poLastTradePrice, poLastTradePrice, piLastTradeVolume, If((penAtBidOrOffer = BidOffer.Bid), piLastTradeVolume, 0), If((penAtBidOrOffer = BidOffer.Offer), piLastTradeVolume, 0), 1, If((penAtBidOrOffer = BidOffer.Bid), 1, 0), If((penAtBidOrOffer = BidOffer.Offer), 1, 0), pbDueToSpread)
                End If

                ' Stored only after a trade is accepted, so the next call compares against the
                ' last total that was recorded.
                lMktState.LastTTV = piTotalTradedVolume
            End If

        End Sub

        ''' <summary>
        ''' Writes an "m" record only when the mode differs from the one stored for the market, then
        ''' stores it. This record does not go through CheckForDataChange.
        ''' </summary>
        Public Overrides Sub SaveMarketMode(ByVal psMarketID As String, ByVal plTimeTicks As Int64, ByVal penMode As MarketMode)
            Dim lMktState As ChartDataState = GetMarketState(psMarketID)

            If lMktState.Mode <> penMode Then

                Select Case Me.FormatType
                    Case ChartDataFormat.CSV
                        If Not mbHeader_m Then
                            Me.Writer.WriteLine("h=m,TimeTicks,MarketMode")
                            mbHeader_m = True
                        End If
                        Me.Writer.WriteLine(String.Format("m,{0},{1}", plTimeTicks, Convert.ToInt32(penMode)))
                End Select

                lMktState.Mode = penMode

                Me.Writer.Flush()
            End If

        End Sub

        ''' <summary>
        ''' Quotes are written only when the writer's data type is Trade, and only when at least one
        ''' of the six bid and offer values differs from the stored quote. For other data types the
        ''' call does nothing and the stored quote stays as it was.
        ''' </summary>
        Public Overrides Sub SaveQuote(ByVal psMarketID As String, ByVal plTimeTicks As Int64, ByVal poBidPrice As Price, ByVal piBidRealVolume As Integer, ByVal piBidImpliedVolume As Integer, ByVal poOfferPrice As Price, ByVal piOfferRealVolume As Integer, ByVal piOfferImpliedVolume As Integer, ByVal pMinPriceIncrement As Price, ByVal pDecimals As Integer, ByVal psPriceCode As String, ByVal pdecTickValue As Decimal, ByVal pVTT As String, ByVal pMinCabPrice As Price?)

            If (Me.DataType = ChartDataType.Trade) Then
                Dim lMktState As ChartDataState = GetMarketState(psMarketID)

                If lMktState.BidPrice <> poBidPrice OrElse _
                   lMktState.BidRealVolume <> piBidRealVolume OrElse _
                   lMktState.BidImpliedVolume <> piBidImpliedVolume OrElse _
                   lMktState.OfferPrice <> poOfferPrice OrElse _
                   lMktState.OfferRealVolume <> piOfferRealVolume OrElse _
                   lMktState.OfferImpliedVolume <> piOfferImpliedVolume Then

                    CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, psPriceCode, pdecTickValue, pVTT, pMinCabPrice)

                    Select Case Me.FormatType
                        Case ChartDataFormat.CSV
                            If Not mbHeader_q Then
                                Me.Writer.WriteLine("h=q,TimeTicks,BidPrice,BidRealVolume,BidImpliedVolume,OfferPrice,OfferRealVolume,OfferImpliedVolume")
                                mbHeader_q = True
                            End If
                            Me.Writer.WriteLine(String.Format("q,{0},{1},{2},{3},{4},{5},{6}", plTimeTicks, poBidPrice, piBidRealVolume, piBidImpliedVolume, poOfferPrice, piOfferRealVolume, piOfferImpliedVolume))
                    End Select

                    ' The stored quote is replaced after the line is written, so the next call
                    ' compares against what was last output.
                    lMktState.BidPrice = poBidPrice
                    lMktState.BidRealVolume = piBidRealVolume
                    lMktState.BidImpliedVolume = piBidImpliedVolume

                    lMktState.OfferPrice = poOfferPrice
                    lMktState.OfferRealVolume = piOfferRealVolume
                    lMktState.OfferImpliedVolume = piOfferImpliedVolume

                    Me.Writer.Flush()
                End If

            End If

        End Sub

        ''' <summary>
        ''' A settlement is written on every call, even when the price repeats, unlike a held
        ''' settlement; only the price parameters are compared first.
        ''' </summary>
        Public Overrides Sub SaveSettlement(ByVal psMarketID As String, ByVal plTimeTicks As Int64, ByVal poSettlementPrice As Price, ByVal pMinPriceIncrement As Price, ByVal pDecimals As Integer, ByVal psPriceCode As String, ByVal pdecTickValue As Decimal, ByVal pVTT As String, ByVal pMinCabPrice As Price?)
            Dim lMktState As ChartDataState = GetMarketState(psMarketID)

            CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, psPriceCode, pdecTickValue, pVTT, pMinCabPrice)

            Select Case Me.FormatType
                Case ChartDataFormat.CSV
                    If Not mbHeader_s Then
                        Me.Writer.WriteLine("h=s,TimeTicks,SettlementPrice")
                        mbHeader_s = True
                    End If
                    Me.Writer.WriteLine(String.Format("s,{0},{1}", plTimeTicks, poSettlementPrice))
            End Select

            lMktState.SettlementPrice = poSettlementPrice

            Me.Writer.Flush()

        End Sub

        ''' <summary>
        ''' Written only when the held price differs from the one stored for the market.
        ''' </summary>
        Public Overrides Sub SaveHeldSettlement(ByVal psMarketID As String, ByVal plTimeTicks As Int64, ByVal poSettlementHeldPrice As Price, ByVal pMinPriceIncrement As Price, ByVal pDecimals As Integer, ByVal psPriceCode As String, ByVal pdecTickValue As Decimal, ByVal pVTT As String, ByVal pMinCabPrice As Price?)
            Dim lMktState As ChartDataState = GetMarketState(psMarketID)

            If lMktState.SettlementHeldPrice <> poSettlementHeldPrice Then

                CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, psPriceCode, pdecTickValue, pVTT, pMinCabPrice)

                Select Case Me.FormatType
                    Case ChartDataFormat.CSV
                        If Not mbHeader_h Then
                            Me.Writer.WriteLine("h=h,TimeTicks,SettlementHeldPrice")
                            mbHeader_h = True
                        End If
                        Me.Writer.WriteLine(String.Format("h,{0},{1}", plTimeTicks, poSettlementHeldPrice))
                End Select

                lMktState.SettlementHeldPrice = poSettlementHeldPrice

                Me.Writer.Flush()
            End If

        End Sub

        ''' <summary>
        ''' Cleared volume and open interest are written on every call with no change check and no
        ''' "d" record, then stored in the market state.
        ''' </summary>
        Public Overrides Sub SaveClearedVolume(ByVal psMarketID As String, ByVal plTimeTicks As Int64, ByVal piClearedVolume As Integer)
            Dim lMktState As ChartDataState = GetMarketState(psMarketID)

            Select Case Me.FormatType
                Case ChartDataFormat.CSV
                    If Not mbHeader_c Then
                        Me.Writer.WriteLine("h=c,TimeTicks,ClearedVolume")
                        mbHeader_c = True
                    End If
                    Me.Writer.WriteLine(String.Format("c,{0},{1}", plTimeTicks, piClearedVolume))
            End Select

            lMktState.ClearedVolume = piClearedVolume

            Me.Writer.Flush()

        End Sub

        Public Overrides Sub SaveOpenInterest(ByVal psMarketID As String, ByVal plTimeTicks As Int64, ByVal piOpenInterest As Integer)
            Dim lMktState As ChartDataState = GetMarketState(psMarketID)

            Select Case Me.FormatType
                Case ChartDataFormat.CSV
                    If Not mbHeader_i Then
                        Me.Writer.WriteLine("h=i,TimeTicks,OpenInterest")
                        mbHeader_i = True
                    End If
                    Me.Writer.WriteLine(String.Format("i,{0},{1}", plTimeTicks, piOpenInterest))
            End Select

            lMktState.OpenInterest = piOpenInterest

            Me.Writer.Flush()

        End Sub

        Public Overrides Sub SaveVWAP(ByVal psMarketID As String, ByVal plTimeTicks As Int64, ByVal poVWAPrice As Price, ByVal pMinPriceIncrement As Price, ByVal pDecimals As Integer, ByVal psPriceCode As String, ByVal pdecTickValue As Decimal, ByVal pVTT As String, ByVal pMinCabPrice As Price?)
            Dim lMktState As ChartDataState = GetMarketState(psMarketID)

            CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, psPriceCode, pdecTickValue, pVTT, pMinCabPrice)

            Select Case Me.FormatType
                Case ChartDataFormat.CSV
                    If Not mbHeader_v Then
                        Me.Writer.WriteLine("h=v,TimeTicks,VWAPrice")
                        mbHeader_v = True
                    End If
                    Me.Writer.WriteLine(String.Format("v,{0},{1}", plTimeTicks, poVWAPrice))
            End Select

            lMktState.VWAPrice = poVWAPrice

            Me.Writer.Flush()

        End Sub

        ''' <summary>
        ''' Writes an "r" line on every call, with the BuySell value shifted by 2 as BidOffer is in
        ''' trade lines.
        ''' </summary>
        Public Overrides Sub SaveRFQ(ByVal psMarketID As String, ByVal plTimeTicks As Int64, ByVal penBuySell As BuySell, ByVal piVolume As Integer)
            Dim lMktState As ChartDataState = GetMarketState(psMarketID)

            Select Case Me.FormatType
                Case ChartDataFormat.CSV
                    If Not mbHeader_r Then
                        Me.Writer.WriteLine("h=r,TimeTicks,BuySell,Volume")
                        mbHeader_r = True
                    End If
                    Me.Writer.WriteLine(String.Format("r,{0},{1},{2}", plTimeTicks, Convert.ToInt32(penBuySell) + 2, piVolume))
            End Select

            Me.Writer.Flush()

        End Sub

        ''' <summary>
        ''' Writes the bar held in the market state as a "u" line, and skips it when the bar has no
        ''' start time or no volume, so an empty bar leaves no record.
        ''' </summary>
        Protected Friend Overrides Sub SaveCurrentBar(ByVal poMktState As ChartDataState)

            If (poMktState.BarStartTime > 0) AndAlso (poMktState.BarVolume > 0) Then

                Select Case Me.FormatType
                    Case ChartDataFormat.CSV
                        If Not mbHeader_u Then
                            Me.Writer.WriteLine("h=u,TimeTicks,OpenPrice,HighPrice,LowPrice,ClosePrice,Volume")
                            mbHeader_u = True
                        End If
                        Me.Writer.WriteLine(String.Format("u,{0},{1},{2},{3},{4},{5}", poMktState.BarStartTime, poMktState.BarOpenPrice, poMktState.BarHighPrice, poMktState.BarLowPrice, poMktState.BarClosePrice, poMktState.BarVolume))
                End Select

                Me.Writer.Flush()

            End If

        End Sub

        Protected Friend Overrides Sub SaveCurrentTickChange(ByVal poMktState As ChartDataState)
        End Sub

        Protected Friend Overrides Sub SaveCurrentTPOSet(ByVal poMktState As ChartDataState)

            If (poMktState.TPOStartTime > 0) AndAlso (Not poMktState.PendingTPOs Is Nothing) AndAlso (poMktState.PendingTPOs.Count > 0) Then

                Select Case Me.FormatType
                    Case ChartDataFormat.CSV

                End Select

                Me.Writer.Flush()
            End If

            ' Pending TPOs and the start time are reset on every call, whether or not anything was
            ' pending, so the next TPO set starts empty.
            poMktState.PendingTPOs = New Dictionary(Of Price, ChartFormat.TPOValue)
            poMktState.TPOStartTime = 0

        End Sub

        ''' <summary>
        ''' Writes a "d" record when any price parameter differs from the ones stored for the
        ''' market, then stores the new ones. Callers run it before writing their own record, so the
        ''' parameters come before the prices that use them.
        ''' </summary>
        Protected Overrides Sub CheckForDataChange(ByVal poMktState As ChartDataState, ByVal pMinPriceIncrement As Price, ByVal pDecimals As Integer, ByVal psPriceCode As String, ByVal pdecTickValue As Decimal, ByVal psVTT As String, ByVal poMinCabPrice As Price?)

            ' The HasValue test is needed because VB's <> on two Nullable values yields Nothing
            ' when either one is Nothing, and If treats that as False. Without it, a change
            ' between no MinCabPrice and some MinCabPrice would go unnoticed.
            If poMktState.MinPriceIncrement <> pMinPriceIncrement OrElse _
               poMktState.Decimals <> pDecimals OrElse _
               poMktState.PriceCode <> psPriceCode OrElse _
               poMktState.TickValue <> pdecTickValue OrElse _
               poMktState.VTT <> psVTT OrElse _
               poMktState.MinCabPrice.HasValue <> poMinCabPrice.HasValue OrElse _
               poMktState.MinCabPrice <> poMinCabPrice Then

                Select Case Me.FormatType
                    Case ChartDataFormat.CSV
                        If Not mbHeader_d Then
                            Me.Writer.WriteLine("h=d,MarketID,Numerator,Denominator,PriceCode,TickValue,VTT,MinCabPrice,Decimals,MinPriceIncrement")
                            mbHeader_d = True
                        End If
                        ' Numerator and denominator come from the Price helpers for the increment
                        ' and decimals. The tick value is formatted with the invariant culture, so
                        ' its decimal separator cannot be a comma that would split the column.
                        Dim liMarketNumerator As Integer = Price.MinPriceIncrementToNumerator(pMinPriceIncrement, pDecimals)
                        Dim liMarketDenominator As Integer = Price.DecimalsToDenominator(pDecimals)
                        Me.Writer.WriteLine(String.Format("d,{0},{1},{2},{3},{4},{5},{6},{7},{8}", poMktState.MarketID, liMarketNumerator, liMarketDenominator, psPriceCode, pdecTickValue.ToString(CultureInfo.InvariantCulture), psVTT, Price.ToInvariant(poMinCabPrice), pDecimals, Price.ToInvariant(pMinPriceIncrement)))
                End Select

                poMktState.MinPriceIncrement = pMinPriceIncrement
                poMktState.Decimals = pDecimals
                poMktState.PriceCode = psPriceCode
                poMktState.TickValue = pdecTickValue
                poMktState.VTT = psVTT
                poMktState.MinCabPrice = poMinCabPrice
                poMktState.IMarketConversion = Nothing

            End If

        End Sub

        ''' <summary>
        ''' Writes an "x" line naming the market of the records that follow. Unlike the Save methods
        ''' it does not flush, so the line reaches the stream with the next flush or on Dispose.
        ''' </summary>
        Protected Overrides Sub SwitchMarket(ByVal psMarketID As String)

            Select Case Me.FormatType
                Case ChartDataFormat.CSV
                    If Not mbHeader_x Then
                        Me.Writer.WriteLine("h=x,MarketID")
                        mbHeader_x = True
                    End If
                    Me.Writer.WriteLine(String.Format("x,{0}", psMarketID))
            End Select

        End Sub

    End Class

End Namespace
