using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace Panels.Tests;

public class AccountOperationsTests
{
    [Fact]
    public void Account_operations_runs_the_vendors_deposit_with_the_edited_copy_after_confirmation()
    {
        var operation = Assert.Single(OpsMarket.Connection.BusinessObjects.AccountOperations);
        var panel = PanelTests.Open<AccountOperationsPanel.AccountOperationsPanel>("AccountOperationsPanel");

        var form = (SettingItemContainerViewController)typeof(AccountOperationsPanel.AccountOperationsPanel)
            .GetField("operationSettingsContainer", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel)!;
        form.Settings.GetItemByName("Amount").Value = 250d;
        Headless.Raise(panel.Window.Browser, "execute_buttontext");

        Assert.Contains("Deposit 250?", Headless.Messages);
        Assert.Equal(250d, Assert.Single(OpsMarket.Vendor.Deposits));
        Assert.Equal(0d, operation.Settings.GetItemByName("Amount").Value);
    }

    // Job: a number with a link (core SettingItemDoubleWithLink) gets 007's link editor on the operation's screen: the link
    // shows its text and a click runs the setting's action on the screen's copy, not on the operation's own setting.
    [Fact]
    public void Account_operations_amount_link_fills_in_the_most_on_the_edited_copy()
    {
        var operation = Assert.Single(OpsMarket.Connection.BusinessObjects.AccountOperations);
        var panel = PanelTests.Open<AccountOperationsPanel.AccountOperationsPanel>("AccountOperationsPanel");
        var form = (SettingItemContainerViewController)typeof(AccountOperationsPanel.AccountOperationsPanel)
            .GetField("operationSettingsContainer", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel)!;
        var browser = (Headless)(object)panel.Window.Browser;

        var link = Assert.Single(browser.Handlers.Keys, k => k.Id.EndsWith("_link-value"));
        Assert.Contains(browser.Updates, u => u.Id == link.Id && u.Value == "Max");
        Headless.Raise(panel.Window.Browser, link.Id, link.Event);

        Assert.Equal(1000d, form.Settings.GetItemByName("Amount").Value);
        Assert.Equal(0d, operation.Settings.GetItemByName("Amount").Value);
    }
}
