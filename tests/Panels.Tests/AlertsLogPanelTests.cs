using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace Panels.Tests;

public class AlertsLogPanelTests
{
    [Fact]
    public void A_core_alert_is_listed_and_its_confirm_button_runs_its_action()
    {
        var panel = TablePanelHost.Open<AlertsLogPanel.AlertsLogPanel>("AlertsLogPanel");
        var confirmed = new ManualResetEventSlim();

        Core.Instance.Alert("price above 1.2", "EURUSD", "Panels tests", () => confirmed.Set());

        var row = Assert.Single(panel.Table.RowsArray, r => (string)r.item.GetCellValue(1).value == "price above 1.2");
        // the grid's button click on the confirm cell (column 5), as its mouse handler raises it
        var click = (Table.ButtonClickedItemHandler)typeof(Table).GetField("buttonClickedItemHandler", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(panel.Table)!;
        click(row.item, 5);
        Assert.True(confirmed.Wait(60000));
    }
}
