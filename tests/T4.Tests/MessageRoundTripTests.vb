Imports T4
Imports T4.Messages

''' <summary>026's wire messages: written to bytes, read back through the message factory.</summary>
Public Class MessageRoundTripTests

    Private Shared Function RoundTrip(Of T As Message)(poMsg As T) As T
        Dim lbData As Byte() = poMsg.Bytes
        Dim loBack As Message = Message.GetMessageFromMessageType(poMsg.MessageType, poMsg.MessageVersion, lbData)
        Return Assert.IsType(Of T)(loBack)
    End Function

    <Fact>
    Public Sub Login_RoundTrips()
        Dim loMsg As New MsgLogin() With {.Firm = "FirmA", .Username = "user1", .Password = "pw", .AppName = "Tests",
            .AppLicense = Guid.Empty.ToString(), .APISystem = APISystem.API, .NewPassword = "", .Mode = LoginMode.Login}
        Dim loBack = RoundTrip(loMsg)
        Assert.Equal("FirmA", loBack.Firm)
        Assert.Equal("user1", loBack.Username)
        Assert.Equal("pw", loBack.Password)
        Assert.Equal("Tests", loBack.AppName)
        Assert.Equal(APISystem.API, loBack.APISystem)
    End Sub

    <Fact>
    Public Sub MarketDepthUpdate_RoundTrips()
        Dim loMsg As New MsgMarketDepthD() With {.MarketID = "XCME_Eq ES (M26)", .DepthLevels = DepthLevels.Normal,
            .Time = New Date(2026, 6, 1, 14, 30, 5)}
        Dim loDepth = loMsg.GetDepth()
        loDepth.Bids.Add(New MsgMarketDepthD.DepthLine(New Price(4512.25D), 12, 3))
        loDepth.Bids.Add(New MsgMarketDepthD.DepthLine(New Price(4512D), 40, 7))
        loDepth.Offers.Add(New MsgMarketDepthD.DepthLine(New Price(4512.5D), 9, 2))
        Dim loTrade = loMsg.GetTrade()
        loTrade.TotalTradedVolume = 1500
        loTrade.LastTradePrice = New Price(4512.25D)
        loTrade.LastTradeVolume = 2
        loMsg.GetMode().Mode = MarketMode.Open

        Dim loBack = RoundTrip(loMsg)
        Assert.Equal("XCME_Eq ES (M26)", loBack.MarketID)
        Assert.Equal(loMsg.Time, loBack.Time)
        Dim loBackDepth = loBack.GetDepth()
        Assert.Equal(2, loBackDepth.Bids.Count)
        Assert.Equal(New Price(4512.25D), loBackDepth.Bids(0).Price)
        Assert.Equal(12, loBackDepth.Bids(0).Volume)
        Assert.Equal(7, loBackDepth.Bids(1).NumOfOrders)
        Assert.Equal(New Price(4512.5D), loBackDepth.Offers(0).Price)
        Assert.Equal(1500, loBack.GetTrade().TotalTradedVolume)
        Assert.Equal(New Price(4512.25D), loBack.GetTrade().LastTradePrice.Value)
        Assert.Equal(MarketMode.Open, loBack.GetMode().Mode)
    End Sub

    <Fact>
    Public Sub OrderUpdate_RoundTrips()
        Dim loMsg As New MsgOrderUpdateD() With {.UniqueID = "ORD-1", .AccountID = "ACC-9", .MarketID = "XCME_Eq ES (M26)",
            .Time = New Date(2026, 6, 1, 9, 0, 0), .Status = OrderStatus.Working, .Change = OrderChange.SubmissionSuccess,
            .BuySell = BuySell.Buy, .PriceType = PriceType.Limit, .TimeType = TimeType.Normal,
            .CurrentVolume = 5, .CurrentLimitPrice = New Price(4500.75D), .ExchangeOrderID = "EX77", .UserName = "trader"}
        Dim loBack = RoundTrip(loMsg)
        Assert.Equal("ORD-1", loBack.UniqueID)
        Assert.Equal("ACC-9", loBack.AccountID)
        Assert.Equal("XCME_Eq ES (M26)", loBack.MarketID)
        Assert.Equal(OrderStatus.Working, loBack.Status)
        Assert.Equal(BuySell.Buy, loBack.BuySell)
        Assert.Equal(PriceType.Limit, loBack.PriceType)
        Assert.Equal(5, loBack.CurrentVolume)
        Assert.Equal(New Price(4500.75D), loBack.CurrentLimitPrice.Value)
        Assert.Equal("EX77", loBack.ExchangeOrderID)
    End Sub
End Class
