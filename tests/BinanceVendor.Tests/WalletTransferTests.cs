using BinanceServer;
using TradingPlatform.BusinessLayer;

namespace BinanceVendor.Tests;

/// <summary>
/// The spot trading vendor's wallet transfer (the account operation "{낒낹}" of the spot profile with keys), run as the
/// platform's account operations screen runs it on its copy of the form. The transfer's wallet hosts are pointed at the
/// collection's replacement exchange, whose account keeps its USDT-M futures wallet apart from the spot one.
/// </summary>
[Collection(SpotCollection.Name)]
public sealed class WalletTransferTests
{
    private const string ApiKey = "wallet-trader", SecretKey = "wallet-trader-secret";

    private readonly SpotFixture fixture;

    public WalletTransferTests(SpotFixture fixture)
    {
        this.fixture = fixture;
    }

    // Spot to USDT-M (the form's first direction): the asset both wallets hold is offered, the amount's link gives the
    // spot wallet's free USDT, and the transfer moves it into the futures wallet.
    [Fact]
    public void Transfers_the_spot_wallets_usdt_to_the_usdt_futures_wallet()
    {
        var account = fixture.Server.Trading.AddAccount(ApiKey, SecretKey, new Dictionary<string, decimal> { ["USDT"] = 1000m, ["BTC"] = 1m });
        account.FuturesWallets["um"] = new() { ["USDT"] = new Balance { Free = 5m } };
        낙.WalletTransferOperation.SpotRestEndpoint = 낙.WalletTransferOperation.UsdtFuturesRestEndpoint = 낙.WalletTransferOperation.CoinFuturesRestEndpoint = fixture.Server.BaseAddress;
        낗.SpotVendorBuilder.UserDataWssEndpoint = fixture.Server.WsApiAddress;
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "{냇}" && i.Name == "{넁}");
        var connection = Core.Instance.Connections.CreateConnection(info, new List<SettingItem>
        {
            new SettingItemGroup("{냧}", new List<SettingItem>
            {
                new SettingItemString("{넌냉}", ApiKey, 0),
                new SettingItemPassword("{넌넆}", new PasswordHolder(SecretKey, false, null), 0),
            }, 0),
        });
        var result = connection.Connect();
        Assert.True(result.Success, result.Message);

        var operation = connection.BusinessObjects.AccountOperations.Single(o => o.Name == "{낒낹}");
        var settings = operation.Settings.DeepCopy().ToList();
        var asset = (SettingItemSelector)settings.GetItemByName("{낒낶}");
        var amount = (SettingItemDoubleWithLink)settings.GetItemByName("{낒낾}");
        asset.Relation.Apply(asset, settings);
        SpotFixture.WaitFor(() => "USDT".Equals(asset.Value), "the asset both wallets hold");
        Assert.Equal(new[] { "USDT" }, asset.Items.ToArray());
        operation.Update(settings); // the screen's timer
        SpotFixture.WaitFor(() => amount.Maximum == 1000, "the amount's maximum");
        amount.LinkAction(amount);

        Assert.NotNull(operation.BuildConfirmation(settings));
        operation.Execute(settings);

        Assert.Equal((0m, 1005m), (account.Balances["USDT"].Free, account.FuturesWallets["um"]["USDT"].Free));
        Assert.Contains("POST /sapi/v1/futures/transfer", fixture.Server.Requests);
        connection.Disconnect();
    }
}
