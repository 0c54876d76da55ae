using System.Reflection;
using Com.Lmax.Api.Order;
using LMAXVendor;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace LmaxVendor.Tests;

/// <summary>
/// The browser accounts' jobs besides the reports, behind the integrity guard (the vendor's own part is a stand-in
/// here) and past the browser window, as the report tests: the signed-in trading site's figures are the broker's.
/// </summary>
[Collection(LmaxCollection.Name)]
public sealed class AccountSiteTests
{
    private readonly LmaxFixture fixture;

    public AccountSiteTests(LmaxFixture fixture) => this.fixture = fixture;

    /// <summary>The vendor as its account refresher sees it: the account message GetAccounts made (the client's account), and its push.</summary>
    private sealed class AccountVendor : IAccountMessageVendor
    {
        public readonly List<Message> Pushed = new();

        public MessageAccount AccountMessage { get; init; }

        public void PushMessage(Message message)
        {
            lock (Pushed) Pushed.Add(message);
        }
    }

    [Fact]
    public void AccountRefresher_PushesTheAccountWithTheSitesBalance()
    {
        fixture.Broker.SetPrice(LmaxFixture.EurUsd, 1.2000m, 1.2002m, DateTimeOffset.UtcNow.ToUnixTimeMilliseconds());
        Assert.True(fixture.Client.PlaceOrder(new MarketOrderSpecification("7001", LmaxFixture.EurUsd, 3m, Com.Lmax.Api.TimeInForce.ImmediateOrCancel, null, null), out string id), id);
        var account = fixture.Client.GetBalance();
        var vendor = new AccountVendor { AccountMessage = new MessageAccount { AccountName = account.Username, AccountId = account.AccountId.ToString(), AssetId = account.Currency } };

        var refresher = new 낗.낗낱(fixture.Client, new ReportTests.BrokerSite(fixture.Broker), new 낗.낗낞(), vendor, LmaxFixture.User);
        refresher.Enable = true;
        try
        {
            Assert.True(SpinWait.SpinUntil(() => { lock (vendor.Pushed) return vendor.Pushed.Count > 0; }, 60_000));
        }
        finally
        {
            refresher.Enable = false;
        }

        // 10,000 less each fill's commission, e.g. 0.25 per 10,000 of 3 lots x 10,000 x 1.2002 for this one
        Assert.Same(vendor.AccountMessage, vendor.Pushed[0]);
        Assert.True(fixture.Broker.Balance < 10_000m);
        Assert.Equal((double)Math.Round(fixture.Broker.Balance, 2, MidpointRounding.AwayFromZero), vendor.AccountMessage.Balance); // as the page shows it (N2)
    }

    [Fact]
    public void Ping_OfTheSignedInSite_IsAnsweredByItsHost()
    {
        var site = new 낗.낗냅();
        // Signed out (no site address yet) the web ping says disconnected, which the vendor's Ping passes over to the heartbeat.
        Assert.Equal(PingEnum.Disconnected, site.낰().State);

        // Connect keeps the site's address at the window's sign-in (the hidden root address): here the broker's.
        typeof(LmaxAccount).GetField("address", BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(site, fixture.Broker.Url);
        PingResult result = site.낰();

        Assert.Equal(PingEnum.Connected, result.State);
        Assert.NotNull(result.PingTime);
    }
}
