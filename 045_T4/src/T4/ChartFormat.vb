' Written for the build: ChartFormat is used by the chart-data readers and writers but defined in
' no part. Members are the ones they call; record values follow ChartDataWriterBin's layout.
Imports System.Text

Namespace T4
    Public NotInheritable Class ChartFormat

        ''' <summary>Options of a chart-data writer or converted reader (flags).</summary>
        <Flags>
        Public Enum Options
            None = 0
            Consolidated = 1
            ClearedVolume = 2
            OrderVolumes = 4
            TickPriceEncoding = 8
            NoPadding = 16
            NoDexterity = 32
        End Enum

        ''' <summary>Attributes of a trade or RFQ record (flags).</summary>
        <Flags>
        Public Enum TradeAttributes
            None = 0
            AtBid = 1
            AtOffer = 2
            DueToSpread = 4
        End Enum

        ''' <summary>Volume traded at one price within a TPO period.</summary>
        Public Class TPOValue
            Public Price As Price
            Public Volume As Integer
            Public BidVolume As Integer
            Public OfferVolume As Integer
        End Class

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Start of the bar that holds the given time: the second, minute (also TPO), hour or trade
        ''' date it falls in; tick data keeps the time itself.
        ''' </summary>
        Public Shared Function GetBarStartTime(pdtTime As Date, pdtTradeDate As Date, penDataType As ChartDataType) As Date
            Select Case penDataType
                Case ChartDataType.Second
                    Return New Date(pdtTime.Year, pdtTime.Month, pdtTime.Day, pdtTime.Hour, pdtTime.Minute, pdtTime.Second, 0)
                Case ChartDataType.Minute, ChartDataType.TPO
                    Return New Date(pdtTime.Year, pdtTime.Month, pdtTime.Day, pdtTime.Hour, pdtTime.Minute, 0, 0)
                Case ChartDataType.Hour
                    Return New Date(pdtTime.Year, pdtTime.Month, pdtTime.Day, pdtTime.Hour, 0, 0, 0)
                Case ChartDataType.Day
                    Return pdtTradeDate.Date
                Case Else
                    Return pdtTime
            End Select
        End Function

        ''' <summary>Contract ID from its file-name form (characters a file name can't hold are written %XX).</summary>
        Public Shared Function SafeToContractID(psSafe As String) As String
            Return FromSafe(psSafe)
        End Function

        ''' <summary>Market ID from its file-name form (characters a file name can't hold are written %XX).</summary>
        Public Shared Function SafeToMarketID(psSafe As String) As String
            Return FromSafe(psSafe)
        End Function

        Private Shared Function FromSafe(psSafe As String) As String
            If String.IsNullOrEmpty(psSafe) OrElse psSafe.IndexOf("%"c) < 0 Then Return psSafe
            Dim sb As New StringBuilder(psSafe.Length)
            Dim i As Integer = 0
            While i < psSafe.Length
                Dim code As Integer
                If psSafe(i) = "%"c AndAlso i + 2 < psSafe.Length AndAlso Integer.TryParse(psSafe.Substring(i + 1, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, code) Then
                    sb.Append(ChrW(code))
                    i += 3
                Else
                    sb.Append(psSafe(i))
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function
    End Class
End Namespace
