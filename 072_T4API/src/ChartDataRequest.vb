''' <summary>
''' Defines what callers read from a chart data request: status and message, the requested data type
''' and time span, trade dates requested versus processed, timing totals, and the resulting chart
''' data.
''' </summary>
Public Interface IChartDataRequest

    ''' <summary>
    ''' Handlers receive the request itself and can match it to their call through RequestID.
    ''' </summary>
    Event ChartDataComplete(ByVal poRequest As IChartDataRequest)

    ReadOnly Property Status As ChartDataRequestStatus
    ReadOnly Property RequestedDataType As ChartDataType
    ReadOnly Property RequestID As String
    ReadOnly Property StatusMessage As String
    ReadOnly Property TradeDatesRequested() As DateRange
    ReadOnly Property TradeDatesProcessed() As DateRange
    ReadOnly Property RequestedStartTime() As Date
    ReadOnly Property RequestedEndTime() As Date

    Function GetMarket(psMarketID As String) As T4.API.Market

    ReadOnly Property Data As T4.API.MarketChartData

    ReadOnly Property TradeDaysProcessed() As Integer
    ReadOnly Property TotalProcessTime() As Decimal

End Interface


Friend Enum Per
    Hour
    Day
    Ever
End Enum
