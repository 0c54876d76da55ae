' Gives read-only access to the indicative opening price, volume and time taken from market depth
' data.
Imports T4.Messages

Public Class MarketIndicativeOpen
    Dim moIndicativeOpen As MsgMarketDepthD.IndicativeOpenData

    Friend Sub New()
        moIndicativeOpen = New MsgMarketDepthD.IndicativeOpenData
    End Sub

    Friend Sub New(ByVal poMessage As MsgMarketDepthD)
        moIndicativeOpen = poMessage.GetIndicativeOpen
    End Sub

    Public ReadOnly Property Price As Decimal
        Get
            ' A missing price reads as zero.
            Return CDec(moIndicativeOpen.Price.GetValueOrDefault)
        End Get
    End Property

    Public ReadOnly Property Volume As Integer
        Get
            Return moIndicativeOpen.Volume
        End Get
    End Property

    Public ReadOnly Property Time As DateTime
        Get
            Return moIndicativeOpen.Time
        End Get
    End Property

End Class
