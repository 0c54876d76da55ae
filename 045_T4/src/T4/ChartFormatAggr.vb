' Written for the build: the aggregated chart-data format used by ChartDataReaderAggr and
' ChartDataWriterAggr (and 009), defined in no part. Block codes are the ones the writer writes.
Namespace T4
    Public NotInheritable Class ChartFormatAggr

        Public Enum BlockTypes
            Version = 1
            MarketDefinition = 2
            LongMarketID = 3
            TradeDate = 4
            LongBar = 10
            OptimalLongBar = 11
            MarketMode = 20
            OpenInterest = 21
            Settlement = 22
        End Enum

        ''' <summary>A market definition read from an aggregated stream; converts its prices.</summary>
        Public Class MarketDefintion
            Inherits Price.Market

            Public Sub New(psMarketID As String, pMinPriceIncrement As Price, piDecimals As Integer, psPriceCode As String,
                           pdecTickValue As Decimal, psVPT As String, pMinCabPrice As Price?)
                MyBase.New(psMarketID, psPriceCode, pMinPriceIncrement, piDecimals, CDbl(pdecTickValue), psVPT, pMinCabPrice)
            End Sub
        End Class

        ''' <summary>One aggregated price bar.</summary>
        Public Class Bar
            Public ReadOnly Property TradeDate As Date
            Public ReadOnly Property Time As Date
            Public ReadOnly Property CloseTime As Date
            Public ReadOnly Property MarketID As String
            Public ReadOnly Property OpenPrice As Price
            Public ReadOnly Property HighPrice As Price
            Public ReadOnly Property LowPrice As Price
            Public ReadOnly Property ClosePrice As Price
            Public ReadOnly Property Volume As Integer
            Public ReadOnly Property VolumeAtBid As Integer
            Public ReadOnly Property VolumeAtOffer As Integer
            Public ReadOnly Property Trades As Integer
            Public ReadOnly Property TradesAtBid As Integer
            Public ReadOnly Property TradesAtOffer As Integer

            Public Sub New(pdtTradeDate As Date, pdtTime As Date, pdtCloseTime As Date, psMarketID As String,
                           pOpen As Price, pHigh As Price, pLow As Price, pClose As Price,
                           piVolume As Integer, piVolumeAtBid As Integer, piVolumeAtOffer As Integer,
                           piTrades As Integer, piTradesAtBid As Integer, piTradesAtOffer As Integer)
                TradeDate = pdtTradeDate : Time = pdtTime : CloseTime = pdtCloseTime : MarketID = psMarketID
                OpenPrice = pOpen : HighPrice = pHigh : LowPrice = pLow : ClosePrice = pClose
                Volume = piVolume : VolumeAtBid = piVolumeAtBid : VolumeAtOffer = piVolumeAtOffer
                Trades = piTrades : TradesAtBid = piTradesAtBid : TradesAtOffer = piTradesAtOffer
            End Sub
        End Class

        Private Sub New()
        End Sub
    End Class
End Namespace
