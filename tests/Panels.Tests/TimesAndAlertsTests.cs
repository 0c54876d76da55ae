using System.Collections;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

public class TimesAndAlertsTests
{
    private static object Member(object target, string name)
        => (object)target.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(target)
           ?? target.GetType().GetProperty(name)!.GetValue(target);

    [Fact]
    public void Global_times_restores_a_saved_clock_and_shows_its_zones_time()
    {
        var panel = PanelTests.Open<GlobalTimesPanel.GlobalTimesPanel>("GlobalTimesPanel");
        var clock = new List<SettingItem>
        {
            new SettingItemString("ClockName", "Tokyo"),
            new SettingItemSelectorLocalized("Timezone", new SelectItem("Tokyo", "Asia/Tokyo"), new List<SelectItem>()),
        };
        panel.Settings = new List<SettingItem> { new SettingItemGroup("clockList", new List<SettingItem> { new SettingItemGroup("clock", new List<SettingItem> { new SettingItemGroup("Clock settings", clock) }) }) };

        panel.OnAsyncTimer();

        var restored = Assert.Single((IEnumerable)Member(Member(panel, "clockManager"), "Clocks"));
        Assert.Equal("Tokyo", Member(restored, "Name"));
        var tokyoNow = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, TimeZoneInfo.FindSystemTimeZoneById("Asia/Tokyo"));
        Assert.InRange((DateTime)Member(restored, "DataTime"), tokyoNow.AddSeconds(-5), tokyoNow);
    }

    [Fact]
    public void PL_alert_fires_once_when_the_positions_profit_crosses_its_target()
    {
        Headless.InstallApplication();
        string id = "PNL" + Guid.NewGuid().ToString("N")[..6];
        var symbol = OpsMarket.Vendor.AddSymbol(id, 100.5, 100.6);
        OpsMarket.Vendor.OpenPosition(id, 100);
        var alert = new PnlAlertItem { Symbol = symbol, TargetValue = 2, IsChecked = true };
        lock (Headless.Settings)
            Headless.Settings["pnlAlerts"] = new PnlAlertsContainer { PnlAlerts = { alert } };

        // the host reads each plugin's GetInfo at loading; the alert plugin's starts its manager watching the positions
        PanelTests.FindPanels();
        bool Opened() { lock (Headless.Commands) return Headless.Commands.OfType<ApplicationCommandOpenPlugin>().Any(c => c.Name == "ZalvimexPLAlertPlugin"
            && c.Parameters.GetParam("ZalvimexPLAlertMessageItem") is TorbeNia.ZalvimexPLAlertMessageItem[] items && items.Any(m => m.Text.Contains("has been reached"))); }
        Thread.Sleep(2500);
        Assert.False(Opened());

        OpsMarket.Vendor.Quote(id, 103, 103.1);
        Assert.True(SpinWait.SpinUntil(Opened, 60000));
    }
}
