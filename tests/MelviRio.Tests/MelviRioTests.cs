using MelviRio;
using MelviRioServer;
using ProtoProtocol;

namespace MelviRio.Tests;

[Collection("MelviRio")]
public class MelviRioTests : IDisposable
{
    private readonly MelviRioTestServer server = new("trader", "secret", SettingsNames.XClientIdHeaderValue);

    public MelviRioTests()
    {
        SettingsNames.AuthUrl = server.AuthUrl;
        server.Accounts.Add(new AccountHeaderMsg
        {
            accountNumber = 7001,
            accountHeader = "EVAL-7001",
            accountDescription = "Evaluation",
            IsEnabled = true,
            IsTradingEnabled = true,
            Balance = new BalanceMsg { AccNumber = 7001 },
        });
    }

    public void Dispose() => server.Dispose();

    [Fact]
    public void Login_GivesTokenExchangesAndTradingAddress()
    {
        var auth = new Authorization().Get("trader", "secret", Environments.demo, CancellationToken.None);

        Assert.Null(auth.Message);
        Assert.Equal(server.Token, auth.Token);
        Assert.Equal(new[] { "CME;CBOT", "NYMEX" }, auth.Details);
        Assert.Equal(server.WsUrl, auth.Wss);
        Assert.True((bool)server.LastLogin["withDetails"]);
    }

    [Fact]
    public void Login_WrongPassword_CarriesTheServiceText()
    {
        var auth = new Authorization().Get("trader", "wrong", Environments.demo, CancellationToken.None);

        Assert.Equal("Invalid login or password", auth.Message);
        Assert.Null(auth.Token);
        Assert.False(new 낗.낗냽(auth).IsSuccess);
    }

    [Fact]
    public void WireClient_ConnectsLogsInAndListsAccounts()
    {
        var auth = new Authorization().Get("trader", "secret", Environments.demo, CancellationToken.None);
        var client = new WSSClient(new Config { Wss = auth.Wss, Token = auth.Token }, "MelviRio test", false);
        try
        {
            Assert.True(client.Connect(CancellationToken.None, out var error), error);
            var accounts = client.GetAccountInfos(CancellationToken.None, out error);

            Assert.Null(error);
            Assert.Equal(7001, Assert.Single(accounts).accountNumber);
            Assert.Equal(7001, Assert.Single(client.GetBalances(CancellationToken.None)).AccNumber);
        }
        finally
        {
            client.Disconnect();
        }
    }

    [Fact]
    public void WireClient_WrongToken_IsRefused()
    {
        var client = new WSSClient(new Config { Wss = server.WsUrl, Token = "stale" }, "MelviRio test", false);
        try
        {
            Assert.False(client.Connect(CancellationToken.None, out var error));
            Assert.Equal("Invalid token", error);
        }
        finally
        {
            client.Disconnect();
        }
    }

    [Fact]
    public void WireClient_PlacesAndCancelsAnOrder()
    {
        var client = new WSSClient(new Config { Wss = server.WsUrl, Token = server.Token }, "MelviRio test", false);
        try
        {
            Assert.True(client.Connect(CancellationToken.None, out var error), error);
            var order = new NewOrderParams { AccountId = 7001, ContractId = 55, OrderType = OrderTypeEnum.Limit, Price = 4500.25, Quantity = 2, SeqClientId = 31 };

            var serverId = client.NewOrder(order, CancellationToken.None, 1, out error);

            Assert.Null(error);
            Assert.NotNull(serverId);
            Assert.Equal(4500.25, server.Orders[serverId.Value].OrderPrice);
            Assert.True(client.CancelOrder(7001, serverId.Value, CancellationToken.None, out error), error);
            Assert.Empty(server.Orders);
        }
        finally
        {
            client.Disconnect();
        }
    }
}
