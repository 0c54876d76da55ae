using System.Runtime.CompilerServices;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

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
}
