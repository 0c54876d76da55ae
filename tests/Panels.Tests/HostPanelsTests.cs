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

    private class Customizable : ICustomizable
    {
        public List<IList<SettingItem>> Received = new();
        public IList<SettingItem> Items;
        public IList<SettingItem> Settings { get => this.Items; set => this.Received.Add(value); }
    }

    [Fact]
    public void Settings_screen_shows_the_groups_and_hands_an_edited_setting_back_in_its_group()
    {
        var trading = new SettingItemVisualGroup("Trading", 1);
        var confirm = new SettingItemBoolean("confirm", true) { Text = "Confirm orders", VisualGroup = trading };
        var target = new Customizable
        {
            Items = new List<SettingItem>
            {
                new SettingItemGroup("orders", new List<SettingItem> { confirm }),
                new SettingItemInteger("rows", 5) { Text = "Rows", VisualGroup = new SettingItemVisualGroup("View", 2) },
            }
        };
        var panel = PanelTests.Open<SettingsScreenPlugin.SettingsScreenPlugin>("SettingsScreenPlugin",
            new PluginParameters().Add(PluginParameters.ICUSTOMIZABLE, target));
        var browser = (Headless)(object)panel.Window.Browser;

        // the sidebar lists both tabs; the first is open with its check box
        Assert.Contains(browser.Updates, u => u.Id.EndsWith("-label") && u.Action == HtmlAction.SetValue && u.Value == "Trading");
        Assert.Contains(browser.Updates, u => u.Id.EndsWith("-label") && u.Action == HtmlAction.SetValue && u.Value == "View");

        // a click on the box and Apply hand the setting back inside (a copy of) its group. The box's binding to the
        // setting's value goes by hidden property names (markers), so the box starts unticked and the value isn't copied.
        var checkBox = browser.Handlers.Keys.Single(k => k.Id.StartsWith("{Template.SettingItemCheckBoxViewController}") && k.Event == "change");
        Headless.Raise(panel.Window.Browser, checkBox.Id, "change", true);
        Assert.Empty(target.Received); // pending until applied
        Headless.Raise(panel.Window.Browser, "apply_changes_buttontext");

        var group = Assert.IsAssignableFrom<SettingItemGroup>(Assert.Single(Assert.Single(target.Received)));
        Assert.Equal("orders", group.Name);
        Assert.Same(confirm, Assert.Single((IList<SettingItem>)group.Value));
    }

    [Fact]
    public void The_sidebar_enables_the_new_version_button_when_an_update_exists()
    {
        var panel = PanelTests.Open<SideBarPlugin.SideBarPlugin>("SideBarPlugin", new PluginParameters().Add("haveUpdate", true));
        var updates = ((Headless)(object)panel.Window.Browser).Updates;
        // mended: the new-version button was disabled exactly when an update existed, and About was enabled
        Assert.Contains(("newVersionButton", HtmlAction.SetDisabledAttribute, "false"), updates);
        Assert.Contains(("version", HtmlAction.SetDisabledAttribute, "true"), updates);
    }
}
