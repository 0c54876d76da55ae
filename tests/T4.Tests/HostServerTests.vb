Imports System.Threading
Imports T4
Imports T4.API
Imports T4Server

''' <summary>
''' 072's Host against the T4 server stand-in (stubs/T4Server) on 127.0.0.1, driven as 001 (MilaTro)
''' drives it: 001's own vendor class stops at its integrity guard as soon as its connection is
''' listed (tests/MilaTro.Tests), so these tests begin behind it, at the Host 001 creates. The
''' T4ServerURL setting (here its environment variable: Mono keeps application settings read-only)
''' points the server list and the providers' pings at the stand-in. The setting is process-wide,
''' so the tests of this class run one after another, each with its own server.
''' </summary>
Public Class HostServerTests

    Private Const Firm As String = "FirmA"
    Private Const Username As String = "trader1"
    Private Const Password As String = "secret1"
    Private Shared ReadOnly AppLicense As String = Guid.NewGuid().ToString()
    Private Shared ReadOnly Deadline As TimeSpan = TimeSpan.FromSeconds(60)

    Private Shared Function NewServer() As Server
        Dim loServer As New Server()
        Environment.SetEnvironmentVariable("T4ServerURL", loServer.ServerURL)
        loServer.AddUser(Firm, Username, Password, "|Trading|Charting|")
        loServer.AddAccount(Username, "ACC1", "1001", "Account One", 100000D)
        loServer.AddExchange("CME_Eq", "CME Equity", ContractType.Future)
        loServer.AddContract("CME_Eq", "ES", "E-mini S&P 500", ContractType.Future, "USD")
        loServer.AddMarket("CME_Eq", "ES", "XCME_Eq ES (M27)", "ES Jun27", 20270618, 0.25D, 12.5)
        loServer.AddMarket("CME_Eq", "ES", "XCME_Eq ES (U27)", "ES Sep27", 20270917, 0.25D, 12.5)
        Return loServer
    End Function

    ''' <summary>Creates the Host as 001's Connect does and waits for its login response, or the master user's result
    ''' (the Host logs in from its constructor: on a loaded machine the response can come before the handler is added).</summary>
    Private Shared Function Connect(psPassword As String, ByRef poResult As LoginResult) As Host
        Dim loResponse As LoginResponseEventArgs = Nothing
        Dim loHost As New Host(APIServerType.APIServerTypeDemo, "T4Tests", AppLicense, Firm, Username, psPassword)
        AddHandler loHost.LoginResponse, Sub(e) If loResponse Is Nothing Then loResponse = e
        WaitFor(Function() loResponse IsNot Nothing OrElse loHost.MasterUser.LoginResult <> LoginResult.NotLoggedIn, "no login response")
        loHost.EnterLock() ' the response is handled under the Host's lock: taken, its handling is done
        loHost.ExitLock()
        poResult = If(loResponse IsNot Nothing, loResponse.Result, loHost.MasterUser.LoginResult)
        Return loHost
    End Function

    ''' <summary>Loads the contract's markets (as 001's LoadContracts does) and returns one of them.</summary>
    Private Shared Function LoadMarket(poHost As Host, psMarketID As String) As Market
        Dim loMarkets As MarketListEventArgs = Nothing
        poHost.MarketData.GetMarkets("CME_Eq", "ES", Sub(e) loMarkets = e)
        WaitFor(Function() loMarkets IsNot Nothing, "no market list")
        Return loMarkets.Markets(psMarketID)
    End Function

    Private Shared Sub WaitFor(poCondition As Func(Of Boolean), psWhat As String)
        Dim ldtEnd = Date.UtcNow + Deadline
        While Not poCondition()
            If Date.UtcNow > ldtEnd Then Assert.Fail(psWhat)
            Thread.Sleep(20)
        End While
    End Sub

    <Fact>
    Public Sub WrongPassword_IsRefused()
        Using loServer = NewServer()
            Dim loResult As LoginResult
            Dim loHost = Connect("wrong", loResult)
            Try
                Assert.Equal(LoginResult.Failed, loResult)
                Assert.Equal(0, loHost.Accounts.Count)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Login_ListsFedAccountsExchangesAndMarkets()
        Using loServer = NewServer()
            Dim loResult As LoginResult
            Dim loHost = Connect(Password, loResult)
            Try
                Assert.Equal(LoginResult.Success, loResult)
                Assert.Equal({"ACC1"}, loHost.Accounts.Cast(Of Account)().Select(Function(a) a.AccountID).ToArray())
                Dim loExchange = Assert.Single(loHost.MarketData.Exchanges)
                Assert.Equal("CME Equity", loExchange.Description)
                Assert.Equal("E-mini S&P 500", Assert.Single(loExchange.Contracts).Description)

                Dim loMarkets As MarketListEventArgs = Nothing
                loHost.MarketData.GetMarkets("CME_Eq", "ES", Sub(e) loMarkets = e)
                WaitFor(Function() loMarkets IsNot Nothing, "no market list")
                Assert.Equal(MarketListEventArgs.StatusType.Success, loMarkets.Status)
                Assert.Equal({"XCME_Eq ES (M27)", "XCME_Eq ES (U27)"}, loMarkets.Markets.Select(Function(m) m.MarketID).OrderBy(Function(s) s).ToArray())
                Assert.Equal("ES Sep27", loHost.MarketData.GetMarket("XCME_Eq ES (U27)").Description)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RefusedPasswordChange_IsNotAskedForAgainAtTheNextLogin()
        Using loServer = NewServer()
            Dim loResult As LoginResult
            Dim loHost = Connect(Password, loResult)
            Try
                Assert.Equal(LoginResult.Success, loResult)
                loHost.MasterUser.ChangePassword(Password, "N3w#Secret99", Sub(e) Return)
                ' The stand-in answers no change, so the server's refusal is handed to the user list as the Host hands it on.
                loHost.Users.ProcessChangePasswordResponse(New T4.Messages.MsgChangePasswordResponse With {.UserID = loHost.MasterUser.UserID, .Result = LoginResult.Failed})
                Assert.Equal("", loHost.MasterUser.GetLoginMaster().NewPassword)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AdditionalUser_WithLongPassword_LogsIn_AndItsAccountJoinsTheSortedList()
        Const LongPassword As String = "a-passphrase-of-29-characters"
        Using loServer = NewServer()
            loServer.AddUser(Firm, "trader2", LongPassword, "|Trading|")
            loServer.AddAccount("trader2", "ACC2", "1002", "Account Two", 50000D)
            Dim loResult As LoginResult
            Dim loHost = Connect(Password, loResult)
            Try
                Assert.Equal({"ACC1"}, loHost.Accounts.GetSortedList().Select(Function(a) a.AccountID).ToArray())
                Dim loResponse As LoginResponseEventArgs = Nothing
                loHost.Users.LoginUser("trader2", LongPassword, Sub(e) loResponse = e)
                WaitFor(Function() loResponse IsNot Nothing, "no login response for trader2")
                Assert.Equal(LoginResult.Success, loResponse.Result)
                Assert.Equal({"ACC1", "ACC2"}, loHost.Accounts.GetSortedList().Select(Function(a) a.AccountID).ToArray())
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SubscribedMarket_GetsDepthAndTrades()
        Const MarketID As String = "XCME_Eq ES (M27)"
        Using loServer = NewServer()
            Dim loResult As LoginResult
            Dim loHost = Connect(Password, loResult)
            Try
                Assert.Equal(LoginResult.Success, loResult)
                Dim loMarket = LoadMarket(loHost, MarketID)
                Dim loDepth As MarketDepth = Nothing
                Dim loTrades As New Concurrent.ConcurrentQueue(Of MarketTrade)
                AddHandler loMarket.MarketDepthUpdate, Sub(e) loDepth = e.Depth
                AddHandler loMarket.MarketTrade, Sub(e) loTrades.Enqueue(e.Trade)
                loMarket.DepthSubscribe(DepthBuffer.Aggregated, DepthLevels.All)

                loServer.SetDepth(MarketID, {New DepthLevel(4500D, 7), New DepthLevel(4499.75D, 3)}, {New DepthLevel(4500.25D, 4)})
                WaitFor(Function() loDepth IsNot Nothing AndAlso loDepth.Bids.Count = 2, "no depth")
                Assert.Equal({4500D, 4499.75D}, {loDepth.Bids(0).Price, loDepth.Bids(1).Price})
                Assert.Equal({7, 3}, {loDepth.Bids(0).Volume, loDepth.Bids(1).Volume})
                Assert.Equal(4500.25D, loDepth.Offers(0).Price)

                loServer.AddTrade(MarketID, Date.Now, 4500.25D, 2, BidOffer.Offer)
                loServer.AddTrade(MarketID, Date.Now, 4500D, 1, BidOffer.Bid)
                WaitFor(Function() loTrades.Count >= 2, "no trades")
                Assert.Equal({4500.25D, 4500D}, loTrades.Select(Function(t) t.Price.Value).ToArray())
                Assert.Equal({2, 1}, loTrades.Select(Function(t) t.Volume).ToArray())
                Assert.Equal(3, loTrades.Last().TotalTradedVolume)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub MarketOrder_FillsAgainstDepth_AndGivesAPositionWithPnL()
        Const MarketID As String = "XCME_Eq ES (M27)"
        Using loServer = NewServer()
            Dim loResult As LoginResult
            Dim loHost = Connect(Password, loResult)
            Try
                Assert.Equal(LoginResult.Success, loResult)
                Dim loMarket = LoadMarket(loHost, MarketID)
                Dim loAccount = loHost.Accounts("ACC1")
                Dim lbComplete As Boolean = False
                loAccount.Subscribe(True, Sub(e) lbComplete = True)
                WaitFor(Function() lbComplete, "the account did not complete")
                Dim loFills As New Concurrent.ConcurrentQueue(Of Trade)
                AddHandler loAccount.OrderTrade, Sub(e) Array.ForEach(e.Trades.ToArray(), Sub(t) loFills.Enqueue(t))
                loMarket.DepthSubscribe(DepthBuffer.Aggregated, DepthLevels.All)
                loServer.SetDepth(MarketID, {New DepthLevel(4500D, 5)}, {New DepthLevel(4500.25D, 5)})

                ' Bought 2 at the offer, then 1 sold at the bid: a point is worth 12.5 / 0.25 = 50.
                Dim loBuy = loHost.SubmitOrder(loAccount, loMarket, BuySell.Buy, PriceType.Market, TimeType.Normal, 2, Nothing, Nothing, "buy")
                WaitFor(Function() loBuy.Status = OrderStatus.Finished AndAlso loAccount.Positions(loMarket).Net = 2, "the buy did not fill")
                Assert.Equal({4500.25D}, loFills.Select(Function(t) t.Price).ToArray())
                Assert.Equal(2, loBuy.TotalFillVolume)
                Dim loPosition = loAccount.Positions(loMarket)
                Assert.Equal(4500.25D, loPosition.AverageOpenPrice)

                loHost.SubmitOrder(loAccount, loMarket, BuySell.Sell, PriceType.Market, TimeType.Normal, 1, Nothing, Nothing, "sell")
                WaitFor(Function() loPosition.Net = 1 AndAlso loPosition.PL = -25D, "the sell did not fill: P&L " & loPosition.PL)
                Assert.Equal(-12.5D, loPosition.RPL)
                Assert.Equal(-12.5D, loPosition.UPL)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RestingOrder_IsRevisedThenPulled()
        Using loServer = NewServer()
            Dim loResult As LoginResult
            Dim loHost = Connect(Password, loResult)
            Try
                Dim loMarket = LoadMarket(loHost, "XCME_Eq ES (M27)")
                Dim loAccount = loHost.Accounts("ACC1")
                Dim lbComplete As Boolean = False
                loAccount.Subscribe(True, Sub(e) lbComplete = True)
                WaitFor(Function() lbComplete, "the account did not complete")
                Dim loOrder = loHost.SubmitOrder(loAccount, loMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, 1, 130D, Nothing, "rest")
                WaitFor(Function() loOrder.Change = OrderChange.SubmissionSuccess, "the order did not rest")

                loOrder.Revise(2, 130.25D)
                WaitFor(Function() loOrder.CurrentVolume = 2 AndAlso loOrder.CurrentLimitPrice = 130.25D, "the order was not revised")
                Assert.Equal(OrderStatus.Working, loOrder.Status)

                loOrder.Pull()
                WaitFor(Function() loOrder.Status = OrderStatus.Finished AndAlso loOrder.Change = OrderChange.PullSuccess, "the order was not pulled")
                Assert.Equal(0, loOrder.WorkingVolume)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ChartData_GivesMinuteBars()
        Const MarketID As String = "XCME_Eq ES (M27)"
        Using loServer = NewServer()
            Dim ldtDay As Date = Date.Today
            Dim ldt0 As Date = ldtDay.AddHours(9)
            loServer.AddTrade(MarketID, ldt0.AddSeconds(5), 4500D, 1, BidOffer.Bid)
            loServer.AddTrade(MarketID, ldt0.AddSeconds(30), 4501D, 2, BidOffer.Offer)
            loServer.AddTrade(MarketID, ldt0.AddSeconds(50), 4499.5D, 1, BidOffer.Bid)
            loServer.AddTrade(MarketID, ldt0.AddSeconds(55), 4500.5D, 3, BidOffer.Offer)
            loServer.AddTrade(MarketID, ldt0.AddSeconds(70), 4502D, 2, BidOffer.Offer)
            Dim loResult As LoginResult
            Dim loHost = Connect(Password, loResult)
            Try
                Assert.Equal(LoginResult.Success, loResult)
                Dim loMarket = LoadMarket(loHost, MarketID)
                Dim loRequest As IChartDataRequest = Nothing
                loMarket.BeginRequestChartData(ldtDay, ldtDay, ChartDataType.TimeMinutes, Sub(r) loRequest = r)
                WaitFor(Function() loRequest IsNot Nothing, "no chart data")
                Assert.Equal(ChartDataRequestStatus.Complete, loRequest.Status)
                Dim loBars As New List(Of String)
                Dim loData = loRequest.Data
                While loData.Read()
                    If loData.Change = ChartDataChange.TimeBarClose Then
                        loBars.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "{0:HH:mm} {1:0.##} {2:0.##} {3:0.##} {4:0.##} {5}", loData.BarStartTime, loData.OpenPrice, loData.HighPrice, loData.LowPrice, loData.ClosePrice, loData.BarVolume))
                    End If
                End While
                Assert.Equal({"09:00 4500 4501 4499.5 4500.5 7", "09:01 4502 4502 4502 4502 2"}, loBars.ToArray())
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

End Class
