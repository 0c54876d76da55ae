' Stand-in for the T4 API servers (not here): the server-list page 072's Host reads
' (Servers/GetServers.aspx over HTTP) and the T4 message server its connections log in to, both on
' 127.0.0.1. The message server frames with 068's SocketConnection and speaks 026's messages as 072
' reads them: login (users fed by the caller; a wrong password gets a failed login result), the
' user's accounts and exchanges in the login response, contracts, markets on a filter request, depth
' and trades of a subscribed market, account snapshots, orders (accepted and worked; filled against
' the fed depth, each fill a trade of the market; positions, realised P&L and balances booked from
' the fills) and chart data written from the market's trades with 045's chart writers. On request it
' also stands in for the T4 application's RTD feed that 017's RTD server reads (StartRtdFeed): the
' connection verified, market details, and the depth and last trade of subscribed markets.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports T4
Imports T4.Connections
Imports T4.Messages

Namespace T4Server

    ''' <summary>One price level of fed depth.</summary>
    Public Class DepthLevel
        Public Price As Decimal
        Public Volume As Integer
        Public Sub New(pdecPrice As Decimal, piVolume As Integer)
            Price = pdecPrice
            Volume = piVolume
        End Sub
    End Class

    Public Class Server
        Implements IDisposable

        Private Class UserInfo
            Public Firm As String
            Public Username As String
            Public Password As String
            Public UserID As String
            Public Roles As String
            Public Settings As String = ""
            Public ReadOnly Accounts As New List(Of String)
        End Class

        Private Class PositionInfo
            Public MarketID As String
            Public Buys As Integer
            Public Sells As Integer
            Public AverageOpen As Decimal
            Public TotalBuyFill As Decimal
            Public TotalSellFill As Decimal
            Public RPL As Decimal
            Public ReadOnly Property Net As Integer
                Get
                    Return Buys - Sells
                End Get
            End Property
        End Class

        Private Class OrderInfo
            Public Update As MsgOrderUpdateD
            Public Filled As Integer
        End Class

        Private Class AccountInfo
            Public AccountID As String
            Public Number As String
            Public Name As String
            Public StartBalance As Decimal
            Public ReadOnly Positions As New Dictionary(Of String, PositionInfo)
            Public ReadOnly Orders As New Dictionary(Of String, OrderInfo)
            Public ReadOnly Subscribers As New List(Of Session)
        End Class

        Private Class TradeInfo
            Public Time As Date
            Public Price As Decimal
            Public Volume As Integer
            Public TotalVolume As Integer
            Public AtBidOrOffer As BidOffer
        End Class

        Private Class MarketInfo
            Public Details As MsgMarketDetails
            Public Bids As New List(Of DepthLevel)
            Public Offers As New List(Of DepthLevel)
            Public ReadOnly Trades As New List(Of TradeInfo)
            Public ReadOnly Subscribers As New List(Of Session)
            Public ReadOnly RtdSubscribers As New List(Of Session)
            Public ReadOnly Property TotalVolume As Integer
                Get
                    If Trades.Count = 0 Then Return 0
                    Return Trades(Trades.Count - 1).TotalVolume
                End Get
            End Property
        End Class

        Private Class Session
            Public Connection As Connection
            Public User As UserInfo
        End Class

        Private ReadOnly SyncRoot As New Object
        Private ReadOnly moListener As ConnectionSvr
        Private moRtdListener As ConnectionSvr
        Private ReadOnly moWebListener As TcpListener
        Private mbStopped As Boolean
        Private ReadOnly moSessions As New List(Of Session)
        Private ReadOnly moUsers As New List(Of UserInfo)
        Private ReadOnly moAccounts As New Dictionary(Of String, AccountInfo)
        Private ReadOnly moExchanges As New List(Of MsgLoginResponse2.Exchange)
        Private ReadOnly moContracts As New List(Of MsgContractDetails2)
        Private ReadOnly moMarkets As New Dictionary(Of String, MarketInfo)
        Private miNextTradeID As Integer

        ''' <summary>The port of the T4 message server on 127.0.0.1.</summary>
        Public ReadOnly Port As Integer
        ''' <summary>The server-list page's base address (what the T4ServerURL setting takes).</summary>
        Public ReadOnly ServerURL As String

        Public Sub New()
            ' 068's socket server on a free port (found by a loopback bind); clients reach it at 127.0.0.1.
            Dim loProbe As New TcpListener(IPAddress.Loopback, 0)
            loProbe.Start()
            Port = CType(loProbe.LocalEndpoint, IPEndPoint).Port
            loProbe.Stop()
            moListener = Listen(Port)
            moWebListener = New TcpListener(IPAddress.Loopback, 0)
            moWebListener.Start()
            ServerURL = "http://127.0.0.1:" & CType(moWebListener.LocalEndpoint, IPEndPoint).Port
            moWebListener.BeginAcceptTcpClient(AddressOf OnWebAccept, Nothing)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dim loSessions As List(Of Session)
            SyncLock SyncRoot
                mbStopped = True
                loSessions = New List(Of Session)(moSessions)
                moSessions.Clear()
            End SyncLock
            moListener.StopListening()
            If moRtdListener IsNot Nothing Then moRtdListener.StopListening()
            moWebListener.Stop()
            For Each loSession In loSessions
                Try
                    loSession.Connection.Dispose()
                Catch
                End Try
            Next
        End Sub

#Region "Feeding"
        ''' <summary>A user of a firm; roles as the client reads them, e.g. "|Trading|Charting|".</summary>
        Public Sub AddUser(psFirm As String, psUsername As String, psPassword As String, psRoles As String)
            SyncLock SyncRoot
                moUsers.Add(New UserInfo With {.Firm = psFirm, .Username = psUsername, .Password = psPassword, .Roles = psRoles,
                                               .UserID = "U" & (moUsers.Count + 1).ToString})
            End SyncLock
        End Sub

        Public Sub AddAccount(psUsername As String, psAccountID As String, psNumber As String, psName As String, pdecBalance As Decimal)
            SyncLock SyncRoot
                moAccounts(psAccountID) = New AccountInfo With {.AccountID = psAccountID, .Number = psNumber, .Name = psName, .StartBalance = pdecBalance}
                For Each loUser In moUsers.Where(Function(u) String.Equals(u.Username, psUsername, StringComparison.OrdinalIgnoreCase))
                    loUser.Accounts.Add(psAccountID)
                Next
            End SyncLock
        End Sub

        Public Sub AddExchange(psExchangeID As String, psDescription As String, penContractType As ContractType)
            SyncLock SyncRoot
                moExchanges.Add(New MsgLoginResponse2.Exchange With {.ExchangeID = psExchangeID, .Description = psDescription,
                                                                     .ContractType = penContractType, .ClearingExchange = ""})
            End SyncLock
        End Sub

        Public Sub AddContract(psExchangeID As String, psContractID As String, psDescription As String, penContractType As ContractType, psCurrency As String)
            Dim loContract As New MsgContractDetails2
            loContract.ExchangeID = psExchangeID
            loContract.ContractID = psContractID
            loContract.Description = psDescription
            loContract.ContractType = penContractType
            loContract.Currency = psCurrency
            SyncLock SyncRoot
                moContracts.Add(loContract)
            End SyncLock
        End Sub

        ''' <summary>A market of a contract: its price increment and the cash value of one increment.</summary>
        Public Sub AddMarket(psExchangeID As String, psContractID As String, psMarketID As String, psDescription As String,
                             piExpiryDate As Integer, pdecMinPriceIncrement As Decimal, pdblTickValue As Double)
            Dim loDetails As New MsgMarketDetails
            loDetails.MarketID = psMarketID
            loDetails.ExchangeID = psExchangeID
            loDetails.ContractID = psContractID
            loDetails.Description = psDescription
            loDetails.MarketRef = psMarketID
            loDetails.ExpiryDate = piExpiryDate
            loDetails.LastTradingDate = MarketUtil.GetExpiryDate(piExpiryDate)
            loDetails.VolumeIncrement = 1
            SyncLock SyncRoot
                Dim loContract = moContracts.FirstOrDefault(Function(c) c.ExchangeID = psExchangeID AndAlso c.ContractID = psContractID)
                If loContract IsNot Nothing Then loDetails.ContractType = loContract.ContractType
                loDetails.StrategyType = StrategyType.None
                loDetails.InitPriceDetails()
                loDetails.SetMinPriceIncrement(New Price(pdecMinPriceIncrement))
                loDetails.SetDecimals(Math.Max(0, -CInt(Math.Floor(Math.Log10(CDbl(pdecMinPriceIncrement) + 0.0000000001)))))
                loDetails.SetTickValue(pdblTickValue, 0)
                loDetails.SetPriceCode("", "")
                moMarkets(psMarketID) = New MarketInfo With {.Details = loDetails}
            End SyncLock
        End Sub

        ''' <summary>Replaces a market's book; working orders then fill against it.</summary>
        Public Sub SetDepth(psMarketID As String, paBids As IEnumerable(Of DepthLevel), paOffers As IEnumerable(Of DepthLevel))
            SyncLock SyncRoot
                Dim loMarket = moMarkets(psMarketID)
                loMarket.Bids = paBids.OrderByDescending(Function(l) l.Price).Select(Function(l) New DepthLevel(l.Price, l.Volume)).ToList()
                loMarket.Offers = paOffers.OrderBy(Function(l) l.Price).Select(Function(l) New DepthLevel(l.Price, l.Volume)).ToList()
                MatchWorkingOrders(loMarket)
                SendDepth(loMarket)
            End SyncLock
        End Sub

        ''' <summary>How many RTD feed sessions the market's depth goes to.</summary>
        Public Function RtdSubscriberCount(psMarketID As String) As Integer
            SyncLock SyncRoot
                Return moMarkets(psMarketID).RtdSubscribers.Count
            End SyncLock
        End Function

        ''' <summary>A trade of the market between other traders: kept for chart data and sent to its subscribers.</summary>
        Public Sub AddTrade(psMarketID As String, pdtTime As Date, pdecPrice As Decimal, piVolume As Integer, penAtBidOrOffer As BidOffer)
            SyncLock SyncRoot
                Dim loMarket = moMarkets(psMarketID)
                RecordTrade(loMarket, pdtTime, pdecPrice, piVolume, penAtBidOrOffer)
                SendDepth(loMarket)
            End SyncLock
        End Sub
#End Region

#Region "RTD feed"
        ''' <summary>
        ''' Serves the RTD feed on a port of this machine (017's RTD server reads it on the fixed
        ''' loopback ports of the T4 application, e.g. 11123).
        ''' </summary>
        Public Sub StartRtdFeed(piPort As Integer)
            moRtdListener = Listen(piPort)
        End Sub

        ''' <summary>068's socket server on 127.0.0.1 at the port; each connection is a session of this server.</summary>
        Private Function Listen(piPort As Integer) As ConnectionSvr
            Dim loConfig As New Hashtable From {{"Type", "SocketConnectionSvr"}, {"HostAddress", "127.0.0.1:" & piPort}, {"Timer", "30000"}}
            Dim loListener = ConnectionSvr.CreateConnectionSvr(New ConnectionSvrConfiguration.ConnectionServer(loConfig))
            AddHandler loListener.Connection, AddressOf OnConnection
            If Not loListener.StartListening() Then Throw New InvalidOperationException("T4Server: cannot listen on port " & piPort)
            Return loListener
        End Function

        ''' <summary>The RTD server's fingerprint is taken as it comes: the connection is verified.</summary>
        Private Sub ProcessRtdConnection(poSession As Session, poMessage As MsgRTDConnection)
            Send(poSession, New MsgRTDConnection("ToT4", True, "RTD Connected to T4Server", ""))
        End Sub

        Private Sub ProcessRtdDetailsRequest(poSession As Session, poRequest As MsgRTDMarketDetailsRequest)
            Dim loMarket As MarketInfo = Nothing
            If Not moMarkets.TryGetValue(poRequest.MarketID, loMarket) Then Return
            Dim loD = loMarket.Details
            Dim loExchange = moExchanges.FirstOrDefault(Function(e) e.ExchangeID = loD.ExchangeID)
            Dim loContract = moContracts.FirstOrDefault(Function(c) c.ExchangeID = loD.ExchangeID AndAlso c.ContractID = loD.ContractID)
            Send(poSession, New MsgRTDMarketDetails(loD.MarketID, loD.MarketIdent, If(loExchange?.Description, ""), If(loContract?.Description, ""),
                                                    loD.Description, loD.Description, If(loContract?.Currency, ""), Not loD.Disabled, loD.ExchangeID,
                                                    loD.ContractID, loD.ExpiryDate, loD.LastTradingDate, loD.PointValue, loD.PriceCode, loD.OrderTypes,
                                                    loD.ContractType, loD.StrategyType, loD.RealDecimals, loD.VTT, loD.DisplayDecimals, loD.ClearingDecimals,
                                                    loD.MinCabPrice, loD.StrikePrice, loD.Decimals, loD.MinPriceIncrement, 0, 0, 0, 0, 0, 0, 0))
        End Sub

        Private Sub ProcessRtdDepthSubscribe(poSession As Session, poRequest As MsgRTDMarketDepthSubscribe)
            Dim loMarket As MarketInfo = Nothing
            If Not moMarkets.TryGetValue(poRequest.MarketID, loMarket) Then Return
            loMarket.RtdSubscribers.Remove(poSession)
            If poRequest.DepthBuffer <> DepthBuffer.NoSubscription Then
                loMarket.RtdSubscribers.Add(poSession)
                Send(poSession, BuildRtdDepth(loMarket))
            End If
        End Sub

        ''' <summary>The spreadsheet's last cell of the market is gone: its depth is no longer sent.</summary>
        Private Sub ProcessRtdMarketRemove(poSession As Session, poRequest As MsgRTDMarketRemove)
            Dim loMarket As MarketInfo = Nothing
            If moMarkets.TryGetValue(poRequest.MarketID, loMarket) Then loMarket.RtdSubscribers.Remove(poSession)
        End Sub

        Private Function BuildRtdDepth(poMarket As MarketInfo) As MsgRTDMarketDepth
            Dim loMsg As New MsgRTDMarketDepth
            loMsg.MarketID = poMarket.Details.MarketID
            loMsg.Time = Date.Now
            For Each loLevel In poMarket.Bids
                loMsg.GetDepth().Bids.Add(New MsgRTDMarketDepth.DepthLine(New Price(loLevel.Price), loLevel.Volume, 1, ImpliedPriceType.None))
            Next
            For Each loLevel In poMarket.Offers
                loMsg.GetDepth().Offers.Add(New MsgRTDMarketDepth.DepthLine(New Price(loLevel.Price), loLevel.Volume, 1, ImpliedPriceType.None))
            Next
            If poMarket.Trades.Count > 0 Then
                Dim loLast = poMarket.Trades(poMarket.Trades.Count - 1)
                loMsg.GetTrade().LastTradePrice = New Price(loLast.Price)
                loMsg.GetTrade().LastTradeVolume = loLast.Volume
                loMsg.GetTrade().TotalTradedVolume = loLast.TotalVolume
                loMsg.GetTrade().Time = loLast.Time
            End If
            loMsg.GetMode().Mode = MarketMode.Open
            Return loMsg
        End Function
#End Region

#Region "Server list"
        Private Sub OnWebAccept(ar As IAsyncResult)
            Dim loClient As TcpClient = Nothing
            Try
                loClient = moWebListener.EndAcceptTcpClient(ar)
            Catch
                Return
            End Try
            Try
                moWebListener.BeginAcceptTcpClient(AddressOf OnWebAccept, Nothing)
            Catch
            End Try
            Using loClient
                Dim loStream = loClient.GetStream()
                Dim loReader As New IO.StreamReader(loStream, Encoding.ASCII)
                Dim lsRequest As String = loReader.ReadLine()
                Dim lsLine As String = lsRequest
                While Not String.IsNullOrEmpty(lsLine)
                    lsLine = loReader.ReadLine()
                End While
                Dim lsBody As String = ServerList(lsRequest)
                Dim lbBody = Encoding.UTF8.GetBytes(lsBody)
                Dim lbHead = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf &
                                                     "Content-Length: " & lbBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                loStream.Write(lbHead, 0, lbHead.Length)
                loStream.Write(lbBody, 0, lbBody.Length)
                loStream.Flush()
            End Using
        End Sub

        ''' <summary>
        ''' GET /Servers/GetServers.aspx?firm=..&amp;user=..: the T4API element listing this server's
        ''' connection (main and chart data), or a FailReason for a firm it does not serve.
        ''' </summary>
        Private Function ServerList(psRequest As String) As String
            Dim lsPath As String = If(psRequest, "").Split(" "c).Skip(1).FirstOrDefault()
            If lsPath Is Nothing OrElse Not lsPath.StartsWith("/Servers/GetServers.aspx", StringComparison.OrdinalIgnoreCase) Then
                Return "<html><head><title>Not found</title></head><body/></html>"
            End If
            Dim loQuery = Web.HttpUtility.ParseQueryString(New Uri("http://127.0.0.1" & lsPath).Query)
            Dim lbFirm As Boolean
            SyncLock SyncRoot
                lbFirm = moUsers.Any(Function(u) String.Equals(u.Firm, loQuery("firm"), StringComparison.OrdinalIgnoreCase))
            End SyncLock
            If Not lbFirm Then
                Return "<T4API FailReason=""Firm not found"" />"
            End If
            Dim lsServer As String = String.Format("Type=""SocketConnection"" HostAddress=""127.0.0.1:{0}"" Timer=""30000""", Port)
            Return String.Format("<T4API URL=""{0}"" UTCDate=""{1:yyyy M d}""><Connections><Main {2} /></Connections>" &
                                 "<ChartDataConnections><Chart {2} /></ChartDataConnections></T4API>", ServerURL, Date.UtcNow, lsServer)
        End Function
#End Region

#Region "Sessions"
        Private Sub OnConnection(poServer As ConnectionSvr, poConnection As Connection)
            Dim loSession As New Session
            loSession.Connection = poConnection
            AddHandler loSession.Connection.Message, Sub(c, m) OnMessage(loSession, m)
            AddHandler loSession.Connection.Disconnected, Sub(c As Connection, r As String, ByRef retry As Boolean) RemoveSession(loSession)
            SyncLock SyncRoot
                If mbStopped Then
                    loSession.Connection.Dispose()
                    Return
                End If
                moSessions.Add(loSession)
            End SyncLock
            ' 017's RTD server (Timer 500) drops a link that brings nothing for two of its one-second beats, so the feed
            ' answers its heartbeats at once.
            If poServer Is moRtdListener Then loSession.Connection.RespondToHeartbeats = True
            loSession.Connection.ReadyForMessages = True
        End Sub

        Private Sub RemoveSession(poSession As Session)
            SyncLock SyncRoot
                moSessions.Remove(poSession)
                For Each loMarket In moMarkets.Values
                    loMarket.Subscribers.Remove(poSession)
                    loMarket.RtdSubscribers.Remove(poSession)
                Next
                For Each loAccount In moAccounts.Values
                    loAccount.Subscribers.Remove(poSession)
                Next
            End SyncLock
        End Sub

        Private Sub Send(poSession As Session, poMessage As Message)
            Try
                poSession.Connection.SendMessage(poMessage)
            Catch ex As Exception
                Trace.WriteLine("T4Server::Send Error: " & ex.ToString, "Error")
            End Try
        End Sub

        Private Sub OnMessage(poSession As Session, poMessage As Message)
            SyncLock SyncRoot
                Try
                    If TypeOf poMessage Is MsgLogin Then
                        ProcessLogin(poSession, CType(poMessage, MsgLogin))
                    ElseIf TypeOf poMessage Is MsgRTDConnection Then
                        ProcessRtdConnection(poSession, CType(poMessage, MsgRTDConnection))
                    ElseIf TypeOf poMessage Is MsgRTDMarketDetailsRequest Then
                        ProcessRtdDetailsRequest(poSession, CType(poMessage, MsgRTDMarketDetailsRequest))
                    ElseIf TypeOf poMessage Is MsgRTDMarketDepthSubscribe Then
                        ProcessRtdDepthSubscribe(poSession, CType(poMessage, MsgRTDMarketDepthSubscribe))
                    ElseIf TypeOf poMessage Is MsgRTDMarketRemove Then
                        ProcessRtdMarketRemove(poSession, CType(poMessage, MsgRTDMarketRemove))
                    ElseIf poSession.User Is Nothing Then
                        ' Nothing but a login is answered before one succeeded.
                    ElseIf TypeOf poMessage Is MsgUserSettings Then
                        ProcessUserSettings(poSession, CType(poMessage, MsgUserSettings))
                    ElseIf TypeOf poMessage Is MsgMarketFilterRequest Then
                        ProcessMarketFilter(poSession, CType(poMessage, MsgMarketFilterRequest))
                    ElseIf TypeOf poMessage Is MsgMarketDepthSubscribe Then
                        ProcessDepthSubscribe(poSession, CType(poMessage, MsgMarketDepthSubscribe))
                    ElseIf TypeOf poMessage Is MsgAccountSubscribe Then
                        ProcessAccountSubscribe(poSession, CType(poMessage, MsgAccountSubscribe))
                    ElseIf TypeOf poMessage Is MsgOrderSubmission2 Then
                        ProcessSubmission(poSession, CType(poMessage, MsgOrderSubmission2))
                    ElseIf TypeOf poMessage Is MsgOrderRevision2 Then
                        ProcessRevision(poSession, CType(poMessage, MsgOrderRevision2))
                    ElseIf TypeOf poMessage Is MsgOrderPull2 Then
                        ProcessPull(poSession, CType(poMessage, MsgOrderPull2))
                    ElseIf TypeOf poMessage Is MsgChartDataBatchRequest Then
                        ProcessChartData(poSession, CType(poMessage, MsgChartDataBatchRequest))
                    End If
                Catch ex As Exception
                    Trace.WriteLine("T4Server::OnMessage " & poMessage.MessageType.ToString & " Error: " & ex.ToString, "Error")
                End Try
            End SyncLock
        End Sub
#End Region

#Region "Login"
        Private Sub ProcessLogin(poSession As Session, poLogin As MsgLogin)
            Dim loResponse As New MsgLoginResponse2
            loResponse.UserName = poLogin.Username
            loResponse.ServerName = "T4Server"
            loResponse.ServerVersion = "1.0.0"
            Dim loUser = moUsers.FirstOrDefault(Function(u) String.Equals(u.Firm, poLogin.Firm, StringComparison.OrdinalIgnoreCase) AndAlso
                                                            String.Equals(u.Username, poLogin.Username, StringComparison.OrdinalIgnoreCase))
            If loUser Is Nothing Then
                loResponse.Result = LoginResult.UserNotAllowed
            ElseIf loUser.Password <> poLogin.Password Then
                loResponse.Result = LoginResult.Failed
            Else
                loResponse.Result = LoginResult.Success
                loResponse.UserID = loUser.UserID
                loResponse.Roles = loUser.Roles
                loResponse.Firm = loUser.Firm
                loResponse.Exchanges.AddRange(moExchanges)
                For Each lsAccountID In loUser.Accounts
                    Dim loAccount = moAccounts(lsAccountID)
                    loResponse.Accounts.Add(New MsgLoginResponse2.Account With {.AccountID = loAccount.AccountID, .AccountNumber = loAccount.Number,
                                                                                .AccountName = loAccount.Name, .DisplayName = ""})
                Next
                ' The contracts of the user's exchanges come with the login.
                For Each loExchange In moExchanges
                    Dim loMulti As New MsgContractDetailsMulti
                    loMulti.ExchangeID = loExchange.ExchangeID
                    For Each loContract In moContracts.Where(Function(c) c.ExchangeID = loExchange.ExchangeID)
                        loMulti.Add(loContract)
                    Next
                    loResponse.Messages.Add(loMulti)
                Next
                poSession.User = loUser
            End If
            Send(poSession, loResponse)
        End Sub

        ''' <summary>An empty Settings asks for the stored settings; any other text stores them.</summary>
        Private Sub ProcessUserSettings(poSession As Session, poMessage As MsgUserSettings)
            If String.IsNullOrEmpty(poMessage.Settings) Then
                Dim loReply As New MsgUserSettings
                loReply.UserID = poSession.User.UserID
                loReply.Settings = poSession.User.Settings
                Send(poSession, loReply)
            Else
                poSession.User.Settings = poMessage.Settings
            End If
        End Sub
#End Region

#Region "Markets"
        Private Sub ProcessMarketFilter(poSession As Session, poRequest As MsgMarketFilterRequest)
            Dim loReply As New MsgMarketDetailsMulti
            loReply.FilterID = poRequest.FilterID
            loReply.ExchangeID = poRequest.ExchangeID
            loReply.ContractID = poRequest.ContractID
            For Each loMarket In moMarkets.Values
                Dim loD = loMarket.Details
                If Not String.IsNullOrWhiteSpace(poRequest.MarketID) Then
                    If loD.MarketID <> poRequest.MarketID Then Continue For
                ElseIf loD.ExchangeID <> poRequest.ExchangeID OrElse loD.ContractID <> poRequest.ContractID Then
                    Continue For
                End If
                If poRequest.ExpiryDate <> 0 AndAlso loD.ExpiryDate <> poRequest.ExpiryDate Then Continue For
                If poRequest.StrategyType <> StrategyType.Any AndAlso loD.StrategyType <> poRequest.StrategyType Then Continue For
                loReply.Add(loD)
            Next
            Send(poSession, loReply)
        End Sub

        Private Sub ProcessDepthSubscribe(poSession As Session, poRequest As MsgMarketDepthSubscribe)
            Dim loMarket As MarketInfo = Nothing
            If Not moMarkets.TryGetValue(poRequest.MarketID, loMarket) Then Return
            loMarket.Subscribers.Remove(poSession)
            If poRequest.DepthBuffer <> DepthBuffer.NoSubscription Then
                loMarket.Subscribers.Add(poSession)
                Send(poSession, BuildDepth(loMarket))
            End If
        End Sub

        Private Function BuildDepth(poMarket As MarketInfo) As MsgMarketDepthD
            Dim loMsg As New MsgMarketDepthD
            loMsg.MarketID = poMarket.Details.MarketID
            loMsg.Time = Date.Now
            loMsg.DepthLevels = DepthLevels.All
            Dim loDepth = loMsg.GetDepth()
            For Each loLevel In poMarket.Bids
                loDepth.Bids.Add(New MsgMarketDepthD.DepthLine(New Price(loLevel.Price), loLevel.Volume, 1))
            Next
            For Each loLevel In poMarket.Offers
                loDepth.Offers.Add(New MsgMarketDepthD.DepthLine(New Price(loLevel.Price), loLevel.Volume, 1))
            Next
            Dim loTrade = loMsg.GetTrade()
            If poMarket.Trades.Count > 0 Then
                Dim loLast = poMarket.Trades(poMarket.Trades.Count - 1)
                loTrade.LastTradePrice = New Price(loLast.Price)
                loTrade.LastTradeVolume = loLast.Volume
                loTrade.LastTradeTotalVolume = loLast.Volume
                loTrade.TotalTradedVolume = loLast.TotalVolume
                loTrade.TotalTradeCount = poMarket.Trades.Count
                loTrade.AtBidOrOffer = loLast.AtBidOrOffer
                loTrade.Time = loLast.Time
            End If
            loMsg.GetMode().Mode = MarketMode.Open
            Return loMsg
        End Function

        Private Sub SendDepth(poMarket As MarketInfo)
            Dim loMsg = BuildDepth(poMarket)
            For Each loSession In poMarket.Subscribers.ToList()
                Send(loSession, loMsg)
            Next
            If poMarket.RtdSubscribers.Count > 0 Then
                Dim loRtd = BuildRtdDepth(poMarket)
                For Each loSession In poMarket.RtdSubscribers.ToList()
                    Send(loSession, loRtd)
                Next
            End If
        End Sub

        Private Sub RecordTrade(poMarket As MarketInfo, pdtTime As Date, pdecPrice As Decimal, piVolume As Integer, penAtBidOrOffer As BidOffer)
            Dim loTrade As New TradeInfo With {.Time = pdtTime, .Price = pdecPrice, .Volume = piVolume,
                                               .TotalVolume = poMarket.TotalVolume + piVolume, .AtBidOrOffer = penAtBidOrOffer}
            poMarket.Trades.Add(loTrade)
            Dim loMsg As New MsgMarketDepthTradeD
            loMsg.MarketID = poMarket.Details.MarketID
            loMsg.Time = pdtTime
            loMsg.LastTradePrice = New Price(pdecPrice)
            loMsg.LastTradeVolume = piVolume
            loMsg.TotalTradedVolume = loTrade.TotalVolume
            loMsg.TotalTradeCount = poMarket.Trades.Count
            loMsg.AtBidOrOffer = penAtBidOrOffer
            loMsg.Mode = MarketMode.Open
            For Each loSession In poMarket.Subscribers.ToList()
                Send(loSession, loMsg)
            Next
        End Sub
#End Region

#Region "Accounts"
        Private Sub ProcessAccountSubscribe(poSession As Session, poRequest As MsgAccountSubscribe)
            For Each loItem As MsgAccountSubscribe.Account In poRequest
                Dim loAccount As AccountInfo = Nothing
                If Not poSession.User.Accounts.Contains(loItem.AccountID) OrElse Not moAccounts.TryGetValue(loItem.AccountID, loAccount) Then Continue For
                loAccount.Subscribers.Remove(poSession)
                If poRequest.Subscribe = AccountBuffer.NoSubscription Then Continue For
                loAccount.Subscribers.Add(poSession)

                Dim loSnapshot As New MsgAccountSnapshot
                loSnapshot.AccountID = loAccount.AccountID
                loSnapshot.Status = AccountStatus.OK
                Dim loDetails As New MsgAccountDetails
                loDetails.AccountID = loAccount.AccountID
                loDetails.Account = loAccount.Number
                loDetails.AccountName = loAccount.Name
                loDetails.Enabled = AccountEnabled.Enabled
                loSnapshot.Add(loDetails)
                loSnapshot.Add(BuildAccountUpdate(loAccount))
                For Each loPosition In loAccount.Positions.Values
                    loSnapshot.Add(BuildPosition(loAccount, loPosition))
                Next
                For Each loGroup In loAccount.Orders.Values.GroupBy(Function(o) o.Update.MarketID)
                    Dim loMulti As New MsgOrderUpdateMultiD
                    loMulti.AccountID = loAccount.AccountID
                    loMulti.MarketID = loGroup.Key
                    For Each loOrder In loGroup
                        loMulti.List.Add(loOrder.Update)
                    Next
                    loSnapshot.Add(loMulti)
                Next
                Send(poSession, loSnapshot)
            Next
        End Sub

        Private Function BuildAccountUpdate(poAccount As AccountInfo) As MsgAccountUpdate2
            Dim loUpdate As New MsgAccountUpdate2
            loUpdate.AccountID = poAccount.AccountID
            loUpdate.Status = AccountStatus.OK
            Dim ldecRPL As Decimal = poAccount.Positions.Values.Sum(Function(p) p.RPL)
            loUpdate.RPL = CDbl(ldecRPL)
            loUpdate.Balance = CDbl(poAccount.StartBalance + ldecRPL)
            Return loUpdate
        End Function

        Private Function BuildPosition(poAccount As AccountInfo, poPosition As PositionInfo) As MsgAccountPosition2
            Dim loMarket = moMarkets(poPosition.MarketID)
            Dim loMsg As New MsgAccountPosition2
            loMsg.AccountID = poAccount.AccountID
            loMsg.ExchangeID = loMarket.Details.ExchangeID
            loMsg.ContractID = loMarket.Details.ContractID
            loMsg.MarketID = poPosition.MarketID
            loMsg.Buys = poPosition.Buys
            loMsg.Sells = poPosition.Sells
            loMsg.RPL = CDbl(poPosition.RPL)
            loMsg.AverageOpenPrice(Nothing) = New Price(poPosition.AverageOpen)
            loMsg.TotalBuyFillPrice(Nothing) = New Price(poPosition.TotalBuyFill)
            loMsg.TotalSellFillPrice(Nothing) = New Price(poPosition.TotalSellFill)
            loMsg.TradeDate = Date.Today
            For Each loOrder In poAccount.Orders.Values.Where(Function(o) o.Update.MarketID = poPosition.MarketID AndAlso o.Update.Status = OrderStatus.Working)
                If loOrder.Update.BuySell = BuySell.Buy Then
                    loMsg.WorkingBuys += loOrder.Update.WorkingVolume
                Else
                    loMsg.WorkingSells += loOrder.Update.WorkingVolume
                End If
            Next
            Return loMsg
        End Function

        Private Sub SendToAccount(poAccount As AccountInfo, poSession As Session, poMessage As Message)
            Dim loTargets As New List(Of Session)(poAccount.Subscribers)
            If poSession IsNot Nothing AndAlso Not loTargets.Contains(poSession) Then loTargets.Add(poSession)
            For Each loSession In loTargets
                Send(loSession, poMessage)
            Next
        End Sub
#End Region

#Region "Orders"
        Private Sub ProcessSubmission(poSession As Session, poMessage As MsgOrderSubmission2)
            Dim loAccount As AccountInfo = Nothing
            Dim loMarket As MarketInfo = Nothing
            Dim loMulti As New MsgOrderUpdateMultiD
            loMulti.AccountID = poMessage.AccountID
            loMulti.MarketID = poMessage.MarketID
            Dim lbKnown = poSession.User.Accounts.Contains(poMessage.AccountID) AndAlso moAccounts.TryGetValue(poMessage.AccountID, loAccount) AndAlso
                          moMarkets.TryGetValue(poMessage.MarketID, loMarket)
            For Each loItem As MsgOrderSubmission2.Order In poMessage
                Dim loUpdate As New MsgOrderUpdateD
                loUpdate.UniqueID = loItem.UniqueID
                loUpdate.AccountID = poMessage.AccountID
                loUpdate.MarketID = poMessage.MarketID
                loUpdate.ExchangeID = poMessage.ExchangeID
                loUpdate.Time = Date.Now
                loUpdate.ExchangeTime = loUpdate.Time
                loUpdate.SubmitTime = loUpdate.Time
                loUpdate.TradeDate = Date.Today
                loUpdate.BuySell = loItem.BuySell
                loUpdate.PriceType = loItem.PriceType
                loUpdate.TimeType = loItem.TimeType
                loUpdate.CurrentVolume = loItem.Volume
                loUpdate.NewVolume = loItem.Volume
                loUpdate.CurrentLimitPrice = loItem.LimitPrice
                loUpdate.NewLimitPrice = loItem.LimitPrice
                loUpdate.CurrentStopPrice = loItem.StopPrice
                loUpdate.NewStopPrice = loItem.StopPrice
                loUpdate.Tag = loItem.Tag
                loUpdate.AccountNumber = If(loAccount Is Nothing, "", loAccount.Number)
                If Not lbKnown OrElse loItem.Volume <= 0 OrElse (loItem.BuySell <> BuySell.Buy AndAlso loItem.BuySell <> BuySell.Sell) Then
                    loUpdate.Change = OrderChange.SubmissionRejected
                    loUpdate.Status = OrderStatus.Finished
                    loUpdate.StatusDetail = "Rejected"
                    loMulti.List.Add(loUpdate)
                    Continue For
                End If
                loUpdate.Change = OrderChange.SubmissionSuccess
                loUpdate.Status = OrderStatus.Working
                loUpdate.WorkingVolume = loItem.Volume
                loAccount.Orders(loItem.UniqueID) = New OrderInfo With {.Update = loUpdate}
                loMulti.List.Add(loUpdate)
            Next
            If loAccount IsNot Nothing Then
                SendToAccount(loAccount, poSession, loMulti)
            Else
                Send(poSession, loMulti)
            End If
            If lbKnown Then
                MatchWorkingOrders(loMarket)
                SendDepth(loMarket)
            End If
        End Sub

        Private Sub ProcessRevision(poSession As Session, poMessage As MsgOrderRevision2)
            Dim loAccount As AccountInfo = Nothing
            If Not poSession.User.Accounts.Contains(poMessage.AccountID) OrElse Not moAccounts.TryGetValue(poMessage.AccountID, loAccount) Then Return
            Dim loMulti As New MsgOrderUpdateMultiD
            loMulti.AccountID = poMessage.AccountID
            loMulti.MarketID = poMessage.MarketID
            For liIndex = 0 To poMessage.Count - 1
                Dim loItem = poMessage(liIndex)
                Dim loOrder As OrderInfo = Nothing
                If Not loAccount.Orders.TryGetValue(loItem.UniqueID, loOrder) OrElse loOrder.Update.Status <> OrderStatus.Working Then Continue For
                Dim loUpdate = loOrder.Update
                If loItem.Volume > loOrder.Filled Then
                    loUpdate.CurrentVolume = loItem.Volume
                    loUpdate.NewVolume = loItem.Volume
                    loUpdate.WorkingVolume = loItem.Volume - loOrder.Filled
                End If
                If loItem.LimitPrice.HasValue Then
                    loUpdate.CurrentLimitPrice = loItem.LimitPrice
                    loUpdate.NewLimitPrice = loItem.LimitPrice
                End If
                If loItem.StopPrice.HasValue Then
                    loUpdate.CurrentStopPrice = loItem.StopPrice
                    loUpdate.NewStopPrice = loItem.StopPrice
                End If
                loUpdate.Change = OrderChange.RevisionSuccess
                loUpdate.Time = Date.Now
                loUpdate.Unprepared()
                loMulti.List.Add(loUpdate)
            Next
            SendToAccount(loAccount, poSession, loMulti)
            Dim loMarket As MarketInfo = Nothing
            If moMarkets.TryGetValue(poMessage.MarketID, loMarket) Then
                MatchWorkingOrders(loMarket)
                SendDepth(loMarket)
            End If
        End Sub

        Private Sub ProcessPull(poSession As Session, poMessage As MsgOrderPull2)
            Dim loAccount As AccountInfo = Nothing
            If Not poSession.User.Accounts.Contains(poMessage.AccountID) OrElse Not moAccounts.TryGetValue(poMessage.AccountID, loAccount) Then Return
            Dim loMulti As New MsgOrderUpdateMultiD
            loMulti.AccountID = poMessage.AccountID
            loMulti.MarketID = poMessage.MarketID
            For Each loItem As MsgOrderPull2.Order In poMessage
                Dim loOrder As OrderInfo = Nothing
                If Not loAccount.Orders.TryGetValue(loItem.UniqueID, loOrder) OrElse loOrder.Update.Status <> OrderStatus.Working Then Continue For
                loOrder.Update.Change = OrderChange.PullSuccess
                loOrder.Update.Status = OrderStatus.Finished
                loOrder.Update.WorkingVolume = 0
                loOrder.Update.Time = Date.Now
                loOrder.Update.Unprepared()
                loMulti.List.Add(loOrder.Update)
            Next
            SendToAccount(loAccount, poSession, loMulti)
        End Sub

        ''' <summary>
        ''' Every working order of the market takes what the book offers it: a buy the offers at or
        ''' below its limit (any for a market order), a sell the bids at or above it, best first.
        ''' Each fill takes the volume off the book and is a trade of the market.
        ''' </summary>
        Private Sub MatchWorkingOrders(poMarket As MarketInfo)
            Dim lsMarketID = poMarket.Details.MarketID
            For Each loAccount In moAccounts.Values
                For Each loOrder In loAccount.Orders.Values.Where(Function(o) o.Update.MarketID = lsMarketID AndAlso o.Update.Status = OrderStatus.Working).ToList()
                    Dim lbBuy = (loOrder.Update.BuySell = BuySell.Buy)
                    Dim loBook = If(lbBuy, poMarket.Offers, poMarket.Bids)
                    While loOrder.Update.WorkingVolume > 0 AndAlso loBook.Count > 0
                        Dim loLevel = loBook(0)
                        If loOrder.Update.PriceType <> PriceType.Market Then
                            If Not loOrder.Update.CurrentLimitPrice.HasValue Then Exit While
                            Dim ldecLimit As Decimal = loOrder.Update.CurrentLimitPrice.Value
                            If lbBuy AndAlso loLevel.Price > ldecLimit OrElse Not lbBuy AndAlso loLevel.Price < ldecLimit Then Exit While
                        End If
                        Dim liVolume = Math.Min(loLevel.Volume, loOrder.Update.WorkingVolume)
                        loLevel.Volume -= liVolume
                        If loLevel.Volume = 0 Then loBook.RemoveAt(0)
                        Fill(loAccount, poMarket, loOrder, loLevel.Price, liVolume)
                    End While
                Next
            Next
        End Sub

        Private Sub Fill(poAccount As AccountInfo, poMarket As MarketInfo, poOrder As OrderInfo, pdecPrice As Decimal, piVolume As Integer)
            Dim ldtNow = Date.Now
            Dim lbBuy = (poOrder.Update.BuySell = BuySell.Buy)
            RecordTrade(poMarket, ldtNow, pdecPrice, piVolume, If(lbBuy, BidOffer.Offer, BidOffer.Bid))

            poOrder.Filled += piVolume
            Dim loUpdate = poOrder.Update
            loUpdate.TotalFillVolume = poOrder.Filled
            loUpdate.WorkingVolume -= piVolume
            loUpdate.Time = ldtNow
            If loUpdate.WorkingVolume = 0 Then
                loUpdate.Status = OrderStatus.Finished
                loUpdate.Change = OrderChange.TradeCompleted
            Else
                loUpdate.Change = OrderChange.Trade
            End If
            loUpdate.Unprepared()

            miNextTradeID += 1
            Dim loTrade As New MsgOrderUpdateTradeD
            loTrade.UniqueID = loUpdate.UniqueID
            loTrade.AccountID = poAccount.AccountID
            loTrade.MarketID = loUpdate.MarketID
            loTrade.Time = ldtNow
            loTrade.ExchangeTime = ldtNow
            loTrade.Change = loUpdate.Change
            loTrade.Status = loUpdate.Status
            loTrade.TotalFillVolume = loUpdate.TotalFillVolume
            loTrade.WorkingVolume = loUpdate.WorkingVolume
            loTrade.Volume = piVolume
            loTrade.ResidualVolume = loUpdate.WorkingVolume
            loTrade.Price = New Price(pdecPrice)
            loTrade.ExchangeTradeID = "T" & miNextTradeID
            loTrade.TradeDate = Date.Today
            Dim loMulti As New MsgOrderUpdateMultiD
            loMulti.AccountID = poAccount.AccountID
            loMulti.MarketID = loUpdate.MarketID
            loMulti.List.Add(loTrade)
            SendToAccount(poAccount, Nothing, loMulti)

            ' The position at an average open price; closing volume books realised P&L in cash.
            Dim loPosition As PositionInfo = Nothing
            If Not poAccount.Positions.TryGetValue(loUpdate.MarketID, loPosition) Then
                loPosition = New PositionInfo With {.MarketID = loUpdate.MarketID}
                poAccount.Positions(loUpdate.MarketID) = loPosition
            End If
            Dim liSigned = If(lbBuy, piVolume, -piVolume)
            Dim liNet = loPosition.Net
            If liNet = 0 OrElse Math.Sign(liNet) = Math.Sign(liSigned) Then
                loPosition.AverageOpen = (loPosition.AverageOpen * Math.Abs(liNet) + pdecPrice * piVolume) / (Math.Abs(liNet) + piVolume)
            Else
                Dim liClosed = Math.Min(Math.Abs(liNet), piVolume)
                loPosition.RPL += (pdecPrice - loPosition.AverageOpen) * liClosed * Math.Sign(liNet) * poMarket.Details.PointValue
                If piVolume > Math.Abs(liNet) Then loPosition.AverageOpen = pdecPrice
            End If
            If lbBuy Then
                loPosition.Buys += piVolume
                loPosition.TotalBuyFill += pdecPrice * piVolume
            Else
                loPosition.Sells += piVolume
                loPosition.TotalSellFill += pdecPrice * piVolume
            End If
            If loPosition.Net = 0 Then loPosition.AverageOpen = 0
            SendToAccount(poAccount, Nothing, BuildPosition(poAccount, loPosition))
            SendToAccount(poAccount, Nothing, BuildAccountUpdate(poAccount))
        End Sub
#End Region

#Region "Chart data"
        ''' <summary>
        ''' Chart data of the market (or of every market of the contract) for the requested trade
        ''' dates, one batch item per market and trade date, written from the market's trades with
        ''' 045's binary chart writer of the requested data type (ticks, or bars it aggregates).
        ''' </summary>
        Private Sub ProcessChartData(poSession As Session, poRequest As MsgChartDataBatchRequest)
            Dim loReply As New MsgChartDataBatch
            loReply.RequestID = poRequest.RequestID
            loReply.ExchangeID = poRequest.ExchangeID
            loReply.ContractID = poRequest.ContractID
            loReply.MarketID = poRequest.MarketID
            loReply.DataType = poRequest.DataType
            loReply.TradeDateStart = poRequest.TradeDateStart
            loReply.TradeDateEnd = poRequest.TradeDateEnd
            loReply.SessionStartTime = poRequest.SessionStartTime
            loReply.SessionEndTime = poRequest.SessionEndTime
            loReply.RequestingApplication = poRequest.RequestingApplication
            loReply.Flags = ChartDataResponseFlags.NoCache
            If InStr(poSession.User.Roles, "|Charting|", CompareMethod.Text) = 0 Then
                loReply.Status = ChartRequestStatus.NoPermission
                Send(poSession, loReply)
                Return
            End If
            loReply.Status = ChartRequestStatus.Success
            For Each loMarket In moMarkets.Values
                Dim loD = loMarket.Details
                If Not String.IsNullOrEmpty(poRequest.MarketID) Then
                    If loD.MarketID <> poRequest.MarketID Then Continue For
                ElseIf loD.ExchangeID <> poRequest.ExchangeID OrElse loD.ContractID <> poRequest.ContractID Then
                    Continue For
                End If
                For Each loDay In loMarket.Trades.Where(Function(t) t.Time.Date >= poRequest.TradeDateStart.Date AndAlso t.Time.Date <= poRequest.TradeDateEnd.Date).GroupBy(Function(t) t.Time.Date)
                    Dim loStream As New IO.MemoryStream
                    Dim loWriter = ChartDataWriter.CreateChartDataWriter(loStream, loDay.Key, loD.MarketID, ChartDataFormat.T4Bin, poRequest.DataType, ChartFormat.Options.None)
                    For Each loTrade In loDay
                        loWriter.SaveTrade(loD.MarketID, loTrade.Time.Ticks, loTrade.Volume, New Price(loTrade.Price), loTrade.TotalVolume, loD.MinPriceIncrement,
                                           loD.Decimals, loD.PriceCode, CDec(loD.TickValue), loD.VTT, loD.MinCabPrice, False, loTrade.AtBidOrOffer, Nothing)
                    Next
                    loWriter.CloseTradeDay()
                    loReply.BatchData.Add(New MsgChartDataBatch.MarketData With {.MarketID = loD.MarketID, .TradeDate = loDay.Key, .DataFormat = ChartDataFormat.T4Bin,
                                                                                 .TTV = loDay.Last().TotalVolume, .BinData = loStream.ToArray()})
                    loReply.LastTradeTime = loDay.Last().Time
                Next
            Next
            Send(poSession, loReply)
        End Sub
#End Region

    End Class

End Namespace
