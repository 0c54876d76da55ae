' Declares how a price is reformatted into the format PriceFormat reports for a given market ID,
' with synchronous and task-based overloads for plain and nullable prices.
Namespace T4

    ''' <summary>
    ''' Converts prices into the configured price format.
    ''' </summary>
    Public Interface IPriceFormatConverter

        ReadOnly Property PriceFormat As APIPriceFormat

        Function ReformatPrice(price As Price, marketID As String) As Price

        ''' <summary>
        ''' Each implementation decides what a Nothing price yields.
        ''' </summary>
        Function ReformatPrice(price As Price?, marketID As String) As Price?

        Function ReformatPriceAsync(price As Price, marketID As String) As Task(Of Price)

        Function ReformatPriceAsync(price As Price?, marketID As String) As Task(Of Price?)

    End Interface

End Namespace
