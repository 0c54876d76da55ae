Imports T4
Imports T4.Messages

''' <summary>026's messages whose fields must come back after a round trip.</summary>
Public Class MessageFindsTests

    Private Shared Function RoundTrip(Of T As Message)(poMsg As T) As T
        Return Assert.IsType(Of T)(Message.GetMessageFromMessageType(poMsg.MessageType, poMsg.MessageVersion, poMsg.Bytes))
    End Function

    <Fact>
    Public Sub MiaxSecurityDefinition_KeepsBothCollarFields()
        Dim loBack = RoundTrip(New MsgFIXSecurityDefinition() With {.MessageVersion = FIXUtil.FixMessageVersion.MIAX,
            .TradingCollarVariationType = "1", .TradingCollarVariation = "2.5"})
        Assert.Equal("1", loBack.TradingCollarVariationType)
        Assert.Equal("2.5", loBack.TradingCollarVariation)
    End Sub

    <Fact>
    Public Sub IceCrossOrder_KeepsItsLegsOnceWithTwoSides()
        Dim loMsg As New MsgFIXNewOrderCross() With {.MessageVersion = FIXUtil.FixMessageVersion.ICE, .CrossID = "X1"}
        loMsg.Sides.Add(New MsgFIXNewOrder() With {.ClOrdID = "B1", .Side = "1"})
        loMsg.Sides.Add(New MsgFIXNewOrder() With {.ClOrdID = "S1", .Side = "2"})
        loMsg.Legs.Add(New FIXLeg() With {.LegSymbol = "L1", .LegRatioQty = "1"})
        Dim loBack = RoundTrip(loMsg)
        Assert.Equal({"B1", "S1"}, loBack.Sides.Select(Function(s) s.ClOrdID))
        Assert.Equal({"L1"}, loBack.Legs.Select(Function(l) l.LegSymbol))
    End Sub

    <Fact>
    Public Sub ChartConsolidatedData_KeepsItsFlags()
        Dim loBack = RoundTrip(New MsgChartConsolidatedData() With {.RequestID = "R1", .Flags = ChartDataResponseFlags.NoCache})
        Assert.Equal(ChartDataResponseFlags.NoCache, loBack.Flags)
    End Sub

End Class
