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

    ''' <summary>Creates the Host as 001's Connect does and waits for its login response.</summary>
    Private Shared Function Connect(psPassword As String, ByRef poResult As LoginResponseEventArgs) As Host
        Dim loResponse As LoginResponseEventArgs = Nothing
        Dim loHost As New Host(APIServerType.APIServerTypeDemo, "T4Tests", AppLicense, Firm, Username, psPassword)
        AddHandler loHost.LoginResponse, Sub(e) If loResponse Is Nothing Then loResponse = e
        WaitFor(Function() loResponse IsNot Nothing, "no login response")
        poResult = loResponse
        Return loHost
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
            Dim loResult As LoginResponseEventArgs = Nothing
            Dim loHost = Connect("wrong", loResult)
            Try
                Assert.Equal(LoginResult.Failed, loResult.Result)
                Assert.Equal(0, loHost.Accounts.Count)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Login_ListsFedAccountsExchangesAndMarkets()
        Using loServer = NewServer()
            Dim loResult As LoginResponseEventArgs = Nothing
            Dim loHost = Connect(Password, loResult)
            Try
                Assert.Equal(LoginResult.Success, loResult.Result)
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

End Class
