''' <summary>
''' Event data that carries one market data provider, set in the constructor and exposed read-only.
''' </summary>
Public Class MarketListEventArgs
    Inherits EventArgs

    Private moFeed As MarketDataProvider

    Public ReadOnly Property Feed As MarketDataProvider
        Get
            Return moFeed
        End Get
    End Property

    Public Sub New(ByVal poFeed As MarketDataProvider)
        moFeed = poFeed
    End Sub

End Class
