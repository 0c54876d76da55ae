using System.Reflection;
using System.Runtime.CompilerServices;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using HostApplication = TradingPlatform.PresentationLayer.Application;
using UpdatesManager = TradingPlatform.PresentationLayer.UpdatesManager;
using VersionManagerState = TradingPlatform.PresentationLayer.VersionManagerState;

namespace Panels.Tests;

/// <summary>The host panels (ControlCenter, ForceUpdate, VersionsManager, DealTicketDetailInfo, SettingsScreen): made as
/// the other panels are; those on 037's updater use 037's Application (its lazy instance, not started).</summary>
public class HostPanelsTests
{
    /// <summary>The program sets up its branding before it looks for panels (037's Application.Initialize): the control
    /// center's GetInfo reads the application's name from it.</summary>
    [ModuleInitializer]
    internal static void ProgramBranding() => Core.Instance.InitializeBrandingInformation();

    [Fact]
    public void Deal_ticket_detail_shows_each_item_of_the_ticket()
    {
        var items = new List<DealTicketItem> { new("Request ID", 42L), new("Status", "Rejected") };
        var panel = PanelTests.Open<DealTicketDetailInfoPlugin.DealTicketDetailInfoPlugin>("DealTicketDetailInfoPlugin",
            new PluginParameters().Add("PARAMETER", "Order rejected").Add("PARAMETER2", items));

        var updates = ((Headless)(object)panel.Window.Browser).Updates;
        Assert.Contains(("window_title", HtmlAction.SetContent, "Order rejected"), updates);
        Assert.Contains(("dealTicket0:label", HtmlAction.SetContent, "Request ID"), updates);
        Assert.Contains(("dealTicket0:value", HtmlAction.SetContent, "42"), updates);
        Assert.Contains(("dealTicket1:value", HtmlAction.SetContent, "Rejected"), updates);
    }

    /// <summary>037's updater as its Init leaves it before any check (the update server's versions file is not read here:
    /// its element names are hidden strings), in the given state (set as its own steps set it, raising StateChanged).</summary>
    private static UpdatesManager Updater(VersionManagerState state)
    {
        var updater = HostApplication.Instance.UpdatesManager;
        typeof(UpdatesManager).GetField("appVersions", BindingFlags.NonPublic | BindingFlags.Instance)!
            .SetValue(updater, new TradingPlatform.PresentationLayer.AppVersionsFileWrapper());
        typeof(UpdatesManager).GetProperty(nameof(UpdatesManager.State))!.SetValue(updater, state);
        return updater;
    }

    [Fact]
    public void Force_update_follows_the_updaters_download_and_extraction_after_apply()
    {
        var updater = Updater(VersionManagerState.VersionIsUpToDate);
        var panel = PanelTests.Open<ForceUpdatePlugin.ForceUpdatePlugin>("ForceUpdatePlugin");
        var updates = ((Headless)(object)panel.Window.Browser).Updates;
        try
        {
            Assert.Contains(updates, u => u.Value == "An update is required");

            // Apply asks for the latest version: none is known, so nothing is downloaded
            Headless.Raise(panel.Window.Browser, "applytext");
            Updater(VersionManagerState.Downloading);
            Assert.Contains(updates, u => u.Value == "Downloading update...");
            Updater(VersionManagerState.Extracting);
            Assert.Contains(updates, u => u.Value == "Extracting...");
        }
        finally
        {
            panel.Dispose();
            Updater(VersionManagerState.VersionIsUpToDate);
        }
    }

    [Fact]
    public void Versions_manager_offers_no_version_while_the_updater_knows_none()
    {
        Updater(VersionManagerState.VersionIsUpToDate);
        var panel = PanelTests.Open<VersionsManagerPlugin.VersionsManagerPlugin>("VersionsManagerPlugin");

        var updates = ((Headless)(object)panel.Window.Browser).Updates;
        Assert.Contains(updates, u => u.Id.StartsWith("apply") && u.Action == HtmlAction.SetDisabled && u.Value == "True");
        Assert.Contains(updates, u => u.Id.StartsWith("version") && u.Action == HtmlAction.SetDisabled && u.Value == "True");
    }
}
