using System.Reflection;
using LMAXVendor;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace LmaxVendor.Tests;

/// <summary>
/// The browser accounts' jobs besides the reports, behind the integrity guard and past the browser window, as the
/// report tests: the signed-in trading site is the broker's.
/// </summary>
[Collection(LmaxCollection.Name)]
public sealed class AccountSiteTests
{
    private readonly LmaxFixture fixture;

    public AccountSiteTests(LmaxFixture fixture) => this.fixture = fixture;

    [Fact]
    public void Ping_OfTheSignedInSite_IsAnsweredByItsHost()
    {
        var site = new 낗.TradingSiteAccount();
        // Signed out (no site address yet) the web ping says disconnected, which the vendor's Ping passes over to the heartbeat.
        Assert.Equal(PingEnum.Disconnected, site.Ping().State);

        // Connect keeps the site's address at the window's sign-in (the hidden root address): here the broker's.
        typeof(LmaxAccount).GetField("address", BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(site, fixture.Broker.Url);
        PingResult result = site.Ping();

        Assert.Equal(PingEnum.Connected, result.State);
        Assert.NotNull(result.PingTime);
    }
}
