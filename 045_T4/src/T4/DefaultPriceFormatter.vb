' Written for the build: the formatter ChartDataReader.GetConvertedReader uses when none is given,
' defined in no part. It keeps prices as they are (decimal format).
Namespace T4
    Public NotInheritable Class DefaultPriceFormatter
        Implements IPriceFormatConverter

        Public Shared ReadOnly Instance As New DefaultPriceFormatter()

        Private Sub New()
        End Sub

        Public ReadOnly Property PriceFormat As APIPriceFormat Implements IPriceFormatConverter.PriceFormat
            Get
                Return APIPriceFormat.Decimal
            End Get
        End Property

        Public Function ReformatPrice(price As Price, marketID As String) As Price Implements IPriceFormatConverter.ReformatPrice
            Return price
        End Function

        Public Function ReformatPrice(price As Price?, marketID As String) As Price? Implements IPriceFormatConverter.ReformatPrice
            Return price
        End Function

        Public Function ReformatPriceAsync(price As Price, marketID As String) As Task(Of Price) Implements IPriceFormatConverter.ReformatPriceAsync
            Return Task.FromResult(price)
        End Function

        Public Function ReformatPriceAsync(price As Price?, marketID As String) As Task(Of Price?) Implements IPriceFormatConverter.ReformatPriceAsync
            Return Task.FromResult(price)
        End Function
    End Class
End Namespace
