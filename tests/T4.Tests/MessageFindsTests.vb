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

End Class
