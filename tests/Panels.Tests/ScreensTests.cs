using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

public class ScreensTests
{
    [Fact]
    public void Terms_of_use_accept_records_the_acceptance_in_the_settings()
    {
        var panel = PanelTests.Open<PoliciesScreenPlugin.PoliciesScreenPlugin>("PoliciesScreenPlugin");

        Headless.Raise(panel.Window.Browser, "accepttext");

        lock (Headless.Settings)
            Assert.Equal(true, Headless.Settings["IsPrivacyPoliciesAccepted"]);
    }
}
