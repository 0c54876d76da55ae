using TradingPlatform.PresentationLayer.Plugins.VerticalTable;

namespace Panels.Tests;

// Alone: other panels' tests update the shared test account, and an update seen mid-populate refills the table twice.
[CollectionDefinition(nameof(AccountDetailsPanelTests), DisableParallelization = true)]
public class AccountDetailsPanelCollection { }

[Collection(nameof(AccountDetailsPanelTests))]
public class AccountDetailsPanelTests
{
    [Fact]
    public void The_selected_account_shows_its_balance_row()
    {
        var panel = TablePanelHost.Open<AccountDetailsPanel.AccountDetailsPanel>("AccountDetailsPanel");
        panel.CurrentAccount = TestMarket.Connection.BusinessObjects.GetAccount(PanelsTestVendor.ACCOUNT_ID);
        panel.Populate();

        var row = Assert.Single(panel.Table.RowsArray, r => (r.item as VerticalTableItem)?.InfoKey == "Balance");
        Assert.Equal(100000d, row.item.GetCellValue(1).Item1);
        Assert.Contains(panel.Table.RowsArray, r => (r.item as VerticalTableItem)?.InfoKey == "Name" && (string)r.item.GetCellValue(1).Item1 == PanelsTestVendor.ACCOUNT_ID);
    }
}
