Imports System.Threading
Imports Microsoft.Office.Interop.Excel
Imports T4Server

''' <summary>
''' 017's RTD server run as Excel runs it: this test does Excel's part (stubs/ExcelInterop's
''' interfaces): ServerStart with its callback, ConnectData for a market's best bid and last trade,
''' RefreshData on each UpdateNotify, ServerTerminate. The data comes from the T4 stand-in's feed,
''' served on the loopback port the RTD server reads the T4 application's feed on (11123, or a failover port).
''' </summary>
Public Class RtdServerTests

    Private Const MarketID As String = "XCME_Eq ES (M27)"
    Private Const SecondMarketID As String = "XCME_Eq ES (U27)"

    ''' <summary>Excel's side of the callback: counts the server's update notices.</summary>
    Private Class ExcelCallback
        Implements IRTDUpdateEvent
        Public Updates As Integer
        Public Sub UpdateNotify() Implements IRTDUpdateEvent.UpdateNotify
            Interlocked.Increment(Updates)
        End Sub
        Public Property HeartbeatInterval As Integer Implements IRTDUpdateEvent.HeartbeatInterval
        Public Sub Disconnect() Implements IRTDUpdateEvent.Disconnect
        End Sub
    End Class

    <Fact>
    Public Sub RtdServer_ShowsTheStandInsBidAndLast()
        Using loServer = StandIn()
            loServer.StartRtdFeed(11100 + CInt(APIServerType.rtd))

            Dim loRtd As New RTD()
            Dim loExcel As New ExcelCallback
            Assert.Equal(1, loRtd.ServerStart(loExcel))
            Try
                Dim lbNew As Boolean
                Dim loBid As Array = New String() {"Market", "CME_Eq", "ES", MarketID, "BestBid", "Decimal"}
                Dim loLast As Array = New String() {"Market", "CME_Eq", "ES", MarketID, "LastTrade", "Decimal"}
                loRtd.ConnectData(1, loBid, lbNew)
                loRtd.ConnectData(2, loLast, lbNew)
                loServer.SetDepth(MarketID, {New DepthLevel(4500D, 7)}, {New DepthLevel(4500.25D, 4)})
                loServer.AddTrade(MarketID, Date.Now, 4500.25D, 2, BidOffer.Offer)

                Dim loCells As New Dictionary(Of Integer, Object)
                WaitForCell(loRtd, loExcel, loCells, 1, 4500D)
                WaitForCell(loRtd, loExcel, loCells, 2, 4500.25D)
            Finally
                loRtd.ServerTerminate()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RtdServer_FindsTheFeedOnTheSecondFailoverPort()
        Using loServer = StandIn()
            loServer.StartRtdFeed(11100 + CInt(APIServerType.failover2))

            Dim loRtd As New RTD()
            Dim loExcel As New ExcelCallback
            Assert.Equal(1, loRtd.ServerStart(loExcel))
            Try
                Dim lbNew As Boolean
                Dim loCells As New Dictionary(Of Integer, Object)
                loRtd.ConnectData(1, New String() {"Market", "CME_Eq", "ES", MarketID, "BestBid", "Decimal"}, lbNew)
                loServer.SetDepth(MarketID, {New DepthLevel(4500D, 7)}, {New DepthLevel(4500.25D, 4)})
                WaitForCell(loRtd, loExcel, loCells, 1, 4500D)
            Finally
                loRtd.ServerTerminate()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RtdServer_SubscribesAMarketTypedWhileConnected_AlsoAfterItsLastCellWasRemoved()
        Using loServer = StandIn()
            loServer.AddMarket("CME_Eq", "ES", SecondMarketID, "ES Sep27", 20270917, 0.25D, 12.5)
            loServer.StartRtdFeed(11100 + CInt(APIServerType.rtd))

            Dim loRtd As New RTD()
            Dim loExcel As New ExcelCallback
            Assert.Equal(1, loRtd.ServerStart(loExcel))
            Try
                Dim lbNew As Boolean
                Dim loCells As New Dictionary(Of Integer, Object)
                ' The first market's price shows that the link is up and verified.
                loRtd.ConnectData(1, New String() {"Market", "CME_Eq", "ES", MarketID, "BestBid", "Decimal"}, lbNew)
                loServer.SetDepth(MarketID, {New DepthLevel(4500D, 7)}, {New DepthLevel(4500.25D, 4)})
                WaitForCell(loRtd, loExcel, loCells, 1, 4500D)

                ' A cell for another market is typed now.
                Dim loSecond As Array = New String() {"Market", "CME_Eq", "ES", SecondMarketID, "BestBid", "Decimal"}
                loRtd.ConnectData(2, loSecond, lbNew)
                loServer.SetDepth(SecondMarketID, {New DepthLevel(4600D, 7)}, {New DepthLevel(4600.25D, 4)})
                WaitForCell(loRtd, loExcel, loCells, 2, 4600D)

                ' That market's only cell is deleted, so it is removed at the feed; then the cell is typed again.
                loRtd.DisconnectData(2)
                Dim ldtEnd = Date.UtcNow.AddSeconds(60)
                While loServer.RtdSubscriberCount(SecondMarketID) > 0
                    If Date.UtcNow > ldtEnd Then Assert.Fail("the market was not removed at the feed")
                    Thread.Sleep(20)
                End While
                loRtd.ConnectData(3, loSecond, lbNew)
                loServer.SetDepth(SecondMarketID, {New DepthLevel(4600.5D, 3)}, {New DepthLevel(4600.75D, 4)})
                WaitForCell(loRtd, loExcel, loCells, 3, 4600.5D)
            Finally
                loRtd.ServerTerminate()
            End Try
        End Using
    End Sub

    ''' <summary>The stand-in with the one market the tests read.</summary>
    Private Shared Function StandIn() As Server
        Dim loServer As New Server()
        loServer.AddExchange("CME_Eq", "CME Equity", ContractType.Future)
        loServer.AddContract("CME_Eq", "ES", "E-mini S&P 500", ContractType.Future, "USD")
        loServer.AddMarket("CME_Eq", "ES", MarketID, "ES Jun27", 20270618, 0.25D, 12.5)
        Return loServer
    End Function

    ''' <summary>Excel's part until the topic shows the value: RefreshData after each update notice, keeping each topic's latest value.</summary>
    Private Shared Sub WaitForCell(poRtd As RTD, poExcel As ExcelCallback, poCells As Dictionary(Of Integer, Object), piTopic As Integer, poValue As Object)
        Dim ldtEnd = Date.UtcNow.AddSeconds(60)
        While Not Equals(poValue, If(poCells.ContainsKey(piTopic), poCells(piTopic), Nothing))
            If Date.UtcNow > ldtEnd Then Assert.Fail("topic " & piTopic & " never showed " & Convert.ToString(poValue) & ": " & String.Join(", ", poCells.Select(Function(c) c.Key & "=" & Convert.ToString(c.Value))))
            If Interlocked.Exchange(poExcel.Updates, 0) > 0 Then
                Dim liCount As Integer
                Dim loArray = poRtd.RefreshData(liCount)
                For liIndex = 0 To liCount - 1
                    poCells(CInt(loArray.GetValue(0, liIndex))) = loArray.GetValue(1, liIndex)
                Next
            End If
            Thread.Sleep(20)
        End While
    End Sub
End Class
