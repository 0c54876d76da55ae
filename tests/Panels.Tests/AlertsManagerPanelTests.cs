using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Extensions;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;
using TradingPlatform.PresentationLayer.Renderers.Table;
using HostAlertsManager = TradingPlatform.PresentationLayer.CustomActions.AlertsManager;

namespace Panels.Tests;

public class AlertsManagerPanelTests
{
    private static readonly HostAlertsManager manager = new();

    /// <summary>The host's alerts manager (037's) as the application's Alerts.</summary>
    private static HostAlertsManager Manager()
    {
        ManagerScreenTests.SetHostService("Alerts", manager);
        return manager;
    }

    [Fact]
    public void A_monitor_created_in_the_manager_is_listed_fires_on_a_crossing_and_is_deleted_from_its_row()
    {
        var manager = Manager();
        var connection = AlertsAndTradesTestVendor.Connect("alerts manager");
        var panel = TablePanelHost.Open<AlertsManagerPanel.AlertsManagerPanel>("AlertsManagerPanel");
        var vendor = (AlertsAndTradesTestVendor)connection.Vendor;
        vendor.SendSymbol("AMP", 100);

        var message = CustomAction.Create(CustomActionType.Message, null).Settings;
        message.OfType<SettingItemString>().Single().Value = "AMP crossed 101";
        var alerts = new List<Alert>();
        void OnAlert(Alert alert) { lock (alerts) alerts.Add(alert); }
        Core.Instance.OnAlert += OnAlert;
        try
        {
            var monitor = manager.Create(new AlertMonitorParameters
            {
                AlertMonitorType = AlertMonitorType.Price,
                ExpressionContainer = new AlertMonitorExpressionContainer(new AlertMonitorBinaryExpression
                {
                    LeftOperand = new SymbolOperand(connection.BusinessObjects.GetSymbol("AMP"), "fairPrice"),
                    Condition = ExpressionOperandCondition.CrossAbove,
                    RightOperand = new CustomDoubleOperand(101),
                }),
                Actions = [new ActionWrapper(message)],
            });
            monitor.Start();
            Assert.Contains(panel.Table.RowsArray, r => r.item.DataObject == monitor);

            foreach (var price in new[] { 100.5, 102 })
                vendor.SendSymbol("AMP", price);
            Assert.True(SpinWait.SpinUntil(() => { lock (alerts) return alerts.Any(a => a.Text == "AMP crossed 101"); }, 60000));
            Assert.NotEqual(default, monitor.LastFiredAt);
            Assert.NotNull(panel.Table.RowsArray.Single(r => r.item.DataObject == monitor).item.GetCellValue(4).Item2);  // "Last fired at"

            // the row's delete button (column 7) removes the monitor from the manager and its row from the table
            var row = panel.Table.RowsArray.Single(r => r.item.DataObject == monitor);
            row.cells[7].QuickTableEditingInfo.TryExecuteCommand(new TableCommandParameters(panel.Table, row, row.item.DataObject));
            Assert.Empty(manager);
            Assert.DoesNotContain(panel.Table.RowsArray, r => r.item.DataObject == monitor);
        }
        finally
        {
            Core.Instance.OnAlert -= OnAlert;
            connection.Disconnect();
        }
    }
}
