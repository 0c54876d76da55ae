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
}
