' MarketChartData walks a list of chart-data batch messages and builds a ChartDataReader for each
' one in turn, moving to the next message when the current reader runs out. Unless
' Host.TradeSummary is set, it also splits a trade record that carries several order volumes into
' one Read per volume. Its property getters forward to the current reader and return fixed
' defaults when there is none. Currency holds the latest account currency message and converts
' amounts to and from USD. CurrencyList creates currencies on demand in a concurrent dictionary
' and relays their rate changes. The remaining classes carry read-only values for requests and
' events.
Option Explicit On
Option Strict On

Imports System.Collections.Concurrent

Public Class MarketChartData
    ''' <summary>
    ''' Assigned only when the constructor receives a non-empty list; otherwise it stays Nothing and
    ''' moReader stays Nothing too, which every guarded getter and Read rely on.
    ''' </summary>
    Private moChartDataMessages As List(Of Messages.MsgChartDataBatch.MarketData)
    Private menRequestedDataType As ChartDataType
    ''' <summary>
    ''' Position in moChartDataMessages of the message that moReader was built from; it only moves
    ''' forward.
    ''' </summary>
    Private miCurrentMessageIndex As Integer = 0
    Private moReader As ChartDataReader = Nothing
    ''' <summary>
    ''' Individual volumes of the current multi-volume trade record, with the index of the one last
    ''' reported; Nothing when the record is not being split.
    ''' </summary>
    Private miOrderVolumes() As Integer = Nothing
    Private miOrderVolumeIndex As Integer = 0

    ''' <summary>
    ''' Values exposed by TradeVolume and TotalTradedVolume; Read computes them, so they can differ
    ''' from the reader's own values when a trade is split.
    ''' </summary>
    Private miTradeVolume As Integer = 0
    Private miTotalTradedVolume As Integer = 0

    ''' <summary>
    ''' Builds the reader for the first message only; no record is current until the caller's first
    ''' Read returns True.
    ''' </summary>
    Friend Sub New(poMessages As List(Of Messages.MsgChartDataBatch.MarketData), _
                    penRequestedDataType As ChartDataType)

        If poMessages IsNot Nothing AndAlso poMessages.Count > 0 Then
            moChartDataMessages = poMessages
            menRequestedDataType = penRequestedDataType
            ' Create the reader and upate the market conversion 
            Dim currentData As Messages.MsgChartDataBatch.MarketData = moChartDataMessages(miCurrentMessageIndex)
            ' Binary messages carry their payload in BinData, others in Data; the same choice is
            ' repeated in Read when advancing.
            If currentData.DataFormat = ChartDataFormat.Binary Then
                moReader = ChartDataReader.GetChartDataReader(currentData.BinData, currentData.TradeDate, currentData.MarketID, currentData.DataFormat, menRequestedDataType)
            Else
                moReader = ChartDataReader.GetChartDataReader(currentData.Data, currentData.TradeDate, currentData.MarketID, currentData.DataFormat, menRequestedDataType)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True once for each record, or for each order volume of a split trade, and returns
    ''' False after the last message is exhausted.
    ''' </summary>
    Public Function Read() As Boolean
        If moReader Is Nothing Then
            Return False
        End If

        ' When the previous record was a split trade, this branch reports its next volume without
        ' advancing the reader, so every other property still describes the same record. Example:
        ' volumes {3, -2, 5}, reader total 100 and trade volume 10 give totals 93, then 95, then
        ' 100 on three calls.
        If moReader.Change = ChartDataChange.Trade AndAlso
                Not Host.TradeSummary AndAlso
                Not miOrderVolumes Is Nothing AndAlso miOrderVolumes.Length > 1 Then
            ' We have a collection of individual traded volumes. One of them will appear in the next bar.

            ' Increment the index here to avoid re-reading the order volumes the next time
            miOrderVolumeIndex += 1
            ' Once every volume has been reported, control falls through and the reader moves to
            ' its next record.
            If miOrderVolumeIndex < miOrderVolumes.Length Then
                ' Use the next traded volume value from the collection.
                miTradeVolume = Math.Abs(miOrderVolumes(miOrderVolumeIndex))
                miTotalTradedVolume += miTradeVolume
                Return True
            End If
        End If

        ' Loops because a newly built reader may itself have no records. When the messages run
        ' out, moReader is left on the last, exhausted reader, so the getters keep returning its
        ' values.
        Do While Not moReader.Read()
            ' Move to the next reader
            miCurrentMessageIndex += 1
            If miCurrentMessageIndex >= moChartDataMessages.Count Then
                Return False
            End If
            Dim currentData = moChartDataMessages(miCurrentMessageIndex)
            If currentData.DataFormat = ChartDataFormat.Binary Then
                moReader = ChartDataReader.GetChartDataReader(currentData.BinData, currentData.TradeDate, currentData.MarketID, currentData.DataFormat, menRequestedDataType)
            Else
                moReader = ChartDataReader.GetChartDataReader(currentData.Data, currentData.TradeDate, currentData.MarketID, currentData.DataFormat, menRequestedDataType)
            End If
        Loop

        ' Default to using the accumulated values supplied in the message
        ' These values are not accurate when there are multiple trades in a single message
        If moReader.Change = ChartDataChange.Trade Then
            ' Summary mode, or a trade with zero or one order volume, takes the reader's
            ' accumulated values as they are and clears any split state left from an earlier
            ' trade.
            If Host.TradeSummary OrElse
                    moReader.OrderVolumes Is Nothing OrElse
                    moReader.OrderVolumes.Length <= 1 Then
                miTradeVolume = moReader.TradeVolume
                miTotalTradedVolume = moReader.TotalTradedVolume
                miOrderVolumes = Nothing
                miOrderVolumeIndex = 0
            Else
                miOrderVolumes = moReader.OrderVolumes
                miOrderVolumeIndex = 0
                ' Set the first trade volume
                miTradeVolume = Math.Abs(miOrderVolumes(miOrderVolumeIndex))
                ' Removes the message's combined trade volume from the running total and adds back
                ' only the first piece, so the total grows piece by piece on the following Reads.
                miTotalTradedVolume = moReader.TotalTradedVolume - moReader.TradeVolume + miTradeVolume
            End If
        End If

        ' Non-trade records also return True, but they leave miTradeVolume and miTotalTradedVolume
        ' at the values from the last trade.
        Return True
    End Function

#Region " Market / Instrument Details "

    ''' <summary>
    ''' This and the following market details come from the current reader's IMarketConversion,
    ''' which changes whenever Read moves to another message.
    ''' </summary>
    Public ReadOnly Property MarketID() As String
        Get
            If moReader Is Nothing Then
                Return ""
            Else
                Return moReader.MarketID
            End If
        End Get
    End Property

    Public ReadOnly Property MinPriceIncrement() As Decimal
        Get
            If moReader Is Nothing Then
                Return 1
            Else
                Return moReader.IMarketConversion.MinPriceIncrement
            End If
        End Get
    End Property

    Public ReadOnly Property Decimals() As Integer
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.IMarketConversion.Decimals
            End If
        End Get
    End Property

    Public ReadOnly Property PriceCode() As String
        Get
            If moReader Is Nothing Then
                Return ""
            Else
                Return moReader.IMarketConversion.PriceCode
            End If
        End Get
    End Property

    Public ReadOnly Property PointValue() As Decimal
        Get
            If moReader Is Nothing Then
                Return 0.0D
            Else
                Return moReader.IMarketConversion.PointValue
            End If
        End Get
    End Property

#End Region

#Region " Header "

    ''' <summary>
    ''' With no reader, this reports the type that was requested instead of a type read from data.
    ''' </summary>
    Public ReadOnly Property DataType() As ChartDataType
        Get
            If moReader Is Nothing Then
                Return menRequestedDataType
            Else
                Return moReader.DataType
            End If
        End Get
    End Property

    Public ReadOnly Property TradeDate() As DateTime
        Get
            If moReader Is Nothing Then
                ' Nothing for a DateTime gives its default value, DateTime.MinValue. Nothing
                ' returned for enums and Integers in the getters below likewise gives their zero
                ' value.
                Return Nothing
            Else
                Return moReader.TradeDate
            End If
        End Get
    End Property

    Public ReadOnly Property Eof() As Boolean
        Get
            If moReader Is Nothing Then
                Return True
            Else
                Return moReader.Eof
            End If
        End Get
    End Property

    Public ReadOnly Property Change() As ChartDataChange
        Get
            If moReader Is Nothing Then
                Return Nothing
            Else
                Return moReader.Change
            End If
        End Get
    End Property

#End Region

#Region " Market Summary "

    Public ReadOnly Property Mode() As MarketMode
        Get
            If moReader Is Nothing Then
                Return Nothing
            Else
                Return moReader.Mode
            End If
        End Get
    End Property

    Public ReadOnly Property DueToSpread() As Boolean
        Get
            If moReader Is Nothing Then
                Return False
            Else
                Return moReader.DueToSpread
            End If
        End Get
    End Property

    Public ReadOnly Property AtBidOrOffer() As BidOffer
        Get
            If moReader Is Nothing Then
                Return Nothing
            Else
                Return moReader.AtBidOrOffer
            End If
        End Get
    End Property

    ''' <summary>
    ''' Swaps Ask and Bid from AtBidOrOffer. Any other value returns Nothing, meaning the enum's
    ''' zero value.
    ''' </summary>
    Public ReadOnly Property Aggressor() As BidOffer
        Get
            If moReader Is Nothing Then
                Return Nothing
            Else
                'Subtle difference between the response from server and the way C# order ticket expect the value
                'So do an adjustment here
                Select Case moReader.AtBidOrOffer
                    Case BidOffer.Ask
                        Return BidOffer.Bid
                    Case BidOffer.Bid
                        Return BidOffer.Ask
                    Case Else
                        Return Nothing
                End Select
            End If
        End Get
    End Property


#End Region

#Region " Trades & Historic Bar "

    Public ReadOnly Property Time() As DateTime
        Get
            If moReader Is Nothing Then
                Return Nothing
            Else
                Return moReader.Time
            End If
        End Get
    End Property

    Public ReadOnly Property TradePrice() As Decimal
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.TradePrice
            End If
        End Get
    End Property

    Public ReadOnly Property BarStartTime() As DateTime
        Get
            If moReader Is Nothing Then
                Return Nothing
            Else
                Return moReader.BarStartTime
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike the guarded getters, BarCloseTime and the Bar* counts below read moReader directly,
    ''' so they require a reader to exist, which means a non-empty message list.
    ''' </summary>
    Public ReadOnly Property BarCloseTime() As DateTime
        Get
            Return moReader.BarCloseTime
        End Get
    End Property

    Public ReadOnly Property BarVolume() As Integer
        Get
            If moReader Is Nothing Then
                Return Nothing
            Else
                Return moReader.BarVolume
            End If
        End Get
    End Property

    Public ReadOnly Property BarBidVolume() As Integer
        Get
            Return moReader.BarBidVolume
        End Get
    End Property

    Public ReadOnly Property BarOfferVolume() As Integer
        Get
            Return moReader.BarOfferVolume
        End Get
    End Property

    Public ReadOnly Property BarTradeCount() As Integer
        Get
            Return moReader.BarTradeCount
        End Get
    End Property

    Public ReadOnly Property BarTradesAtBid() As Integer
        Get
            Return moReader.BarTradesAtBid
        End Get
    End Property

    Public ReadOnly Property BarTradesAtOffer() As Integer
        Get
            Return moReader.BarTradesAtOffer
        End Get
    End Property

    ''' <summary>
    ''' Returns the value computed in Read, which for a split trade is a single order volume rather
    ''' than the reader's combined volume.
    ''' </summary>
    Public ReadOnly Property TradeVolume() As Integer
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return miTradeVolume
            End If
        End Get
    End Property

    Public ReadOnly Property TotalTradedVolume() As Integer
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return miTotalTradedVolume
            End If
        End Get
    End Property

#End Region

#Region " Daily Bar "

    Public ReadOnly Property OpenPrice() As Decimal
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.BarOpenPrice
            End If
        End Get
    End Property

    Public ReadOnly Property HighPrice() As Decimal
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.BarHighPrice
            End If
        End Get
    End Property

    Public ReadOnly Property LowPrice() As Decimal
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.BarLowPrice
            End If
        End Get
    End Property

    Public ReadOnly Property ClosePrice() As Decimal
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.BarClosePrice
            End If
        End Get
    End Property

#End Region

#Region " Settlement / Summary "

    Public ReadOnly Property SettlementPrice() As Decimal
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.SettlementPrice
            End If
        End Get
    End Property

    Public ReadOnly Property SettlementHeldPrice() As Decimal
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.SettlementHeldPrice
            End If
        End Get
    End Property

    Public ReadOnly Property ClearedVolume() As Integer
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.ClearedVolume
            End If
        End Get
    End Property

    Public ReadOnly Property OpenInterest() As Integer
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.OpenInterest
            End If
        End Get
    End Property

    Public ReadOnly Property VWAPrice() As Decimal
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.VWAPrice
            End If
        End Get
    End Property

#End Region

#Region " Reuters Volume "

    Public ReadOnly Property BuySell() As BuySell
        Get
            If moReader Is Nothing Then
                Return Nothing
            Else
                Return moReader.BuySell
            End If
        End Get
    End Property

    Public ReadOnly Property Volume() As Integer
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.Volume
            End If
        End Get
    End Property

#End Region

#Region " TPO "

    Public ReadOnly Property TPOStartTime() As Date
        Get
            If moReader Is Nothing Then
                Return Nothing
            Else
                Return moReader.TPOStartTime
            End If
        End Get
    End Property

    Public ReadOnly Property TPOPrice() As Decimal
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.TPOPrice
            End If
        End Get
    End Property

    Public ReadOnly Property TPOVolume() As Integer
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.TPOVolume
            End If
        End Get
    End Property

    Public ReadOnly Property TPOVolumeAtBid() As Integer
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.TPOVolumeAtBid
            End If
        End Get
    End Property

    Public ReadOnly Property TPOVolumeAtOffer() As Integer
        Get
            If moReader Is Nothing Then
                Return 0
            Else
                Return moReader.TPOVolumeAtOffer
            End If
        End Get
    End Property

    Public ReadOnly Property TPOIsOpening() As Boolean
        Get
            If moReader Is Nothing Then
                Return False
            Else
                Return moReader.TPOIsOpening
            End If
        End Get
    End Property

    Public ReadOnly Property TPOIsClosing() As Boolean
        Get
            If moReader Is Nothing Then
                Return False
            Else
                Return moReader.TPOIsClosing
            End If
        End Get
    End Property

#End Region

#Region "  Conversions from the Market Data Feed "

    ''' <summary>
    ''' Each conversion below uses the current reader's IMarketConversion, so it needs a reader and
    ''' follows the market of the message being read.
    ''' </summary>
    Public Function PriceToDisplay(pdecPrice As Decimal?) As String

        Return Price.ToDisplay(moReader.IMarketConversion, Price.FromDecimalN(pdecPrice))

    End Function

    Public Function DisplayToPrice(psDisplay As String) As Decimal?

        Dim loNewPrice As Price? = Price.FromDisplay(moReader.IMarketConversion, psDisplay)
        ' An input that Price.FromDisplay cannot parse yields Nothing; otherwise the Price value
        ' is returned as a Decimal.
        If loNewPrice Is Nothing Then
            Return Nothing
        Else
            Return loNewPrice.Value
        End If

    End Function

    Public Function PriceToCash(pdecPrice As Decimal) As Decimal

        Return New Price(pdecPrice).ToCash(moReader.IMarketConversion)

    End Function

    Public Function CashToPrice(pdecCash As Decimal) As Decimal

        Return Price.FromCash(moReader.IMarketConversion, pdecCash)

    End Function

    Public Function AddPriceIncrements(pdecIncrements As Decimal, pdecPrice As Decimal) As Decimal

        Return (New Price(pdecPrice)).AddIncrements(moReader.IMarketConversion, pdecIncrements)

    End Function

    Public Function ValidatePrice(pdecPrice As Decimal) As Boolean

        Return (New Price(pdecPrice)).IsValid(moReader.IMarketConversion)

    End Function

    Public Function RoundPriceUp(pdecPrice As Decimal) As Decimal

        Return (New Price(pdecPrice)).RoundUp(moReader.IMarketConversion)

    End Function

    Public Function RoundPriceDown(pdecPrice As Decimal) As Decimal

        Return (New Price(pdecPrice)).RoundDown(moReader.IMarketConversion)

    End Function

    Public Function PriceToReal(pdecPrice As Decimal) As Decimal

        Return (New Price(pdecPrice)).ToRealDecimal(moReader.IMarketConversion)

    End Function

    Public Function RealToPrice(pdecReal As Decimal) As Decimal

        Return Price.FromRealDecimal(moReader.IMarketConversion, pdecReal)

    End Function

    Public Function PriceToClearing(pdecPrice As Decimal) As Decimal

        Return (New Price(pdecPrice)).ToClearingDecimal(moReader.IMarketConversion)

    End Function

    Public Function ClearingToPrice(pdecClearing As Decimal) As Decimal

        Return Price.FromClearingDecimal(moReader.IMarketConversion, pdecClearing)

    End Function

#End Region


End Class

''' <summary>
''' Encapsulates the batch requests made to server
''' </summary>
''' <remarks></remarks>
Friend Class ServerBatchRequest

    ''' <summary>
    ''' Internal Request Id the server has been given
    ''' </summary>
    Public ReadOnly RequestID As String

    ''' <summary>
    ''' The range of dates the request is for
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly RequestDates As DateRange

    ''' <summary>
    ''' Timer containing request time
    ''' </summary>
    Public ReadOnly Timer As PerformanceTimer

    ''' <summary>
    ''' Each request gets its own PerformanceTimer, created together with the request.
    ''' </summary>
    Public Sub New(psReqID As String, poReqDates As DateRange)
        RequestID = psReqID
        RequestDates = poReqDates
        Timer = New PerformanceTimer(True)
    End Sub

End Class

Public Class Currency
    Public Event RateChange(poCurrency As Currency)

    ''' <summary>
    ''' Starts as an empty message so the string constructor can fill in its fields; the message
    ''' constructor and ProcessCurrency replace it.
    ''' </summary>
    Private moDetails As New Messages.MsgAccountCurrency
    ''' <summary>
    ''' Stays False until the first ProcessCurrency call, so the first real message never counts as
    ''' a rate change, even against the placeholder rate of 1.0.
    ''' </summary>
    Private mbHasRate As Boolean = False

    Friend Sub New(poMessage As Messages.MsgAccountCurrency)
        moDetails = poMessage
    End Sub

    ''' <summary>
    ''' Placeholder for a currency requested before any message for it has arrived: the name is
    ''' upper-cased, and both rate and import factor are 1.0.
    ''' </summary>
    Friend Sub New(psCurrency As String)
        moDetails.Currency = psCurrency.ToUpper
        moDetails.Rate = 1.0
        moDetails.ImportFactor = 1.0
    End Sub

    ''' <summary>
    ''' Update the details of the currency
    ''' </summary>
    ''' <param name="poMessage"></param>
    ''' <returns>The underlying rate has changed</returns>
    ''' <remarks></remarks>
    Friend Function ProcessCurrency(poMessage As Messages.MsgAccountCurrency) As Boolean
        ' Example: placeholder rate 1.0 and a first message at 1.25 give False because no rate was
        ' held yet. A later message at 1.30 gives True and raises RateChange.
        Dim lbChanged As Boolean = moDetails.Rate <> poMessage.Rate AndAlso mbHasRate
        moDetails = poMessage
        mbHasRate = True
        If lbChanged Then RaiseEvent RateChange(Me)
        Return lbChanged
    End Function

    Public ReadOnly Property Currency As String
        Get
            Return moDetails.Currency
        End Get
    End Property

    Public ReadOnly Property Rate As Decimal
        Get
            Return CDec(moDetails.Rate)
        End Get
    End Property

    ''' <summary>
    ''' Multiplies by Rate, so 100 at a rate of 1.25 gives 125. The "USD" test is case-sensitive on
    ''' the stored name, which the message constructor does not upper-case.
    ''' </summary>
    Public Function ToUSD(pdecValue As Decimal) As Decimal
        If moDetails.Currency = "USD" Then
            Return pdecValue
        Else
            Try
                Return CDec(pdecValue * Me.Rate)
            Catch ex As Exception
                Trace.WriteLine("Currency::ToUSD Error converting " & moDetails.Currency & " " & CStr(pdecValue) & _
                                " using rate " & CStr(moDetails.Rate), "Error")
                Return pdecValue
            End Try
        End If
    End Function

    ''' <summary>
    ''' Divides by Rate, so 125 at 1.25 gives 100. A zero rate raises a Decimal divide-by-zero
    ''' exception, which is caught, so the input comes back unchanged.
    ''' </summary>
    Public Function FromUSD(pdecValue As Decimal) As Decimal
        If moDetails.Currency = "USD" Then
            Return pdecValue
        Else
            Try
                Return CDec(pdecValue / Me.Rate)
            Catch ex As Exception
                Trace.WriteLine("Currency::FromUSD Error converting " & moDetails.Currency & " " & CStr(pdecValue) & _
                                " using rate " & CStr(moDetails.Rate), "Error")
                Return pdecValue
            End Try
        End If
    End Function


End Class

Public Class CurrencyList
    Public Event RateChange(poCurrency As Currency)

    ''' <summary>
    ''' Keyed by upper-cased currency name, so "usd" and "USD" share one Currency instance.
    ''' </summary>
    Private moDic As New ConcurrentDictionary(Of String, Currency)

    Friend Sub New()

    End Sub

    ''' <summary>
    ''' Every message is logged. When the rate changes, the Currency raises its own RateChange
    ''' first, and then the list raises RateChange, so subscribers to either one are told.
    ''' </summary>
    Friend Sub ProcessAccountCurrency(poMessage As Messages.MsgAccountCurrency)
        Dim loCurrency As Currency = GetCurrency(poMessage.Currency)
        Dim lbChanged As Boolean = loCurrency.ProcessCurrency(poMessage)
        Trace.WriteLine("CurrencyList::ProcessCurrency Updated currency " & poMessage.Currency, "T4API")
        If lbChanged Then RaiseEvent RateChange(loCurrency)
    End Sub

    ''' <summary>
    ''' Get a currency by its name
    ''' </summary>
    ''' <param name="psCurrency">Name of the currency as String</param>
    ''' <returns>The currency object</returns>
    Public Function GetCurrency(psCurrency As String) As Currency
        ' GetOrAdd returns the stored instance and creates a placeholder Currency only when the
        ' name is absent. Under concurrent calls the factory may run more than once, but only one
        ' instance is kept. A Nothing name fails at ToUpper.
        Return moDic.GetOrAdd(psCurrency.ToUpper, Function(key) New Currency(key))
    End Function

End Class

''' <summary>
''' Read-only event payload; Tag hands back whatever object was supplied when the event was raised.
''' </summary>
Public Class AccountCompleteEventArgs
    Public ReadOnly Account As Account
    Public ReadOnly Tag As Object
    Public Sub New(ByVal poAccount As Account, ByVal poTag As Object)
        Account = poAccount
        Tag = poTag
    End Sub
End Class

Public Class AccountDetailsEventArgs
    Public ReadOnly Account As Account
    Public Sub New(ByVal poAccount As Account)
        Account = poAccount
    End Sub
End Class

''' <summary>
''' Carries a notification text for an account, with a flag marking it as important.
''' </summary>
Public Class AccountNotifyEventArgs
    Public ReadOnly Account As Account
    Public ReadOnly Text As String
    Public ReadOnly Important As Boolean
    Public Sub New(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)
        Account = poAccount
        Text = psText
        Important = pbImportant
    End Sub
End Class

Public Class AccountUpdateEventArgs
    Public ReadOnly Account As Account
    Public Sub New(ByVal poAccount As Account)
        Account = poAccount
    End Sub
End Class

''' <summary>
''' Read-only event payload naming the contract whose details the event concerns.
''' </summary>
Public Class ContractDetailsEventArgs
    Public ReadOnly Contract As Contract
    Public Sub New(ByVal poContract As Contract)
        Contract = poContract
    End Sub
End Class
