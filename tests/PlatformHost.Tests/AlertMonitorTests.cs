using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;

namespace PlatformHost.Tests;

/// <summary>The tests' market: a vendor the core finds in the test's folder; it sends a symbol with one extra price field.</summary>
public class AlertTestVendor : Vendor
{
    public const string VENDOR_NAME = "Platform host alert test vendor";

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public void SendSymbol(string id, double fairPrice) => this.PushMessage(new MessageSymbol(id)
    {
        Name = id, TickSize = 0.01, HistoryType = HistoryType.Last,
        SymbolAdditionalInfo = [new AdditionalInfoItemBasic { Id = "fairPrice", DataType = ComparingType.Double, Value = fairPrice }],
    });
}

public class AlertMonitorTests
{
    // A symbol's price field crossing a level, through the host's AlertsManager: the monitor's condition follows the
    // symbol's Updated event (the vendor sending the symbol again), fires once and runs its message action. The fixed
    // fields (Last, Bid...) are matched against hidden strings (markers), so the field here is one of the symbol's own.
    // The fired monitor is then saved with the manager's settings and restored as the same kind.
    [Fact]
    public void PriceFieldCrossingALevelFiresOnceRunsTheActionAndIsSaved()
    {
        Core.Instance.Initialize();
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "alerts", VendorName = AlertTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        var vendor = (AlertTestVendor)connection.Vendor;
        vendor.SendSymbol("AL", 100);
        var symbol = connection.BusinessObjects.GetSymbol("AL");

        // The action's settings as a saved action has them (its DefaultSettings carry the action code under a hidden key).
        var message = CustomAction.Create(CustomActionType.Message, null).Settings;
        message.OfType<SettingItemString>().Single().Value = "crossed 101";
        var alerts = new List<Alert>();
        void OnAlert(Alert alert) { lock (alerts) alerts.Add(alert); }
        Core.Instance.OnAlert += OnAlert;
        using var manager = new AlertsManager();
        try
        {
            var monitor = manager.Create(new AlertMonitorParameters
            {
                AlertMonitorType = AlertMonitorType.Price,
                ExpressionContainer = new AlertMonitorExpressionContainer(new AlertMonitorBinaryExpression
                {
                    LeftOperand = new SymbolOperand(symbol, "fairPrice"),
                    Condition = ExpressionOperandCondition.CrossAbove,
                    RightOperand = new CustomDoubleOperand(101),
                }),
                Actions = [new ActionWrapper(message)],
                AfterExecutionAction = AlertMonitorAfterExecutionAction.Disable,
            });
            monitor.Start();

            foreach (var price in new[] { 100.0, 100.5, 102, 100, 103 })  // crosses above twice
                vendor.SendSymbol("AL", price);

            Assert.True(SpinWait.SpinUntil(() => { lock (alerts) return alerts.Count > 0; }, TimeSpan.FromSeconds(60)));
            Thread.Sleep(200);
            var alert = Assert.Single(alerts);
            Assert.Equal("crossed 101", alert.Text);
            Assert.Equal(AlertMonitorStatus.Detached, monitor.Status);

            using var restored = new AlertsManager { Settings = manager.Settings };
            var again = Assert.Single(restored);
            Assert.Equal(monitor.UniqueId, again.UniqueId);
            Assert.Equal(AlertMonitorType.PRICE, again.Type);
            Assert.Equal(AlertMonitorStatus.Detached, again.Status);
        }
        finally
        {
            Core.Instance.OnAlert -= OnAlert;
        }
    }

    // A condition list with no condition built (here an empty one) beside a real list of two conditions: a change of
    // only one of the two conditions does not fire the monitor; it fires once both hold.
    [Fact]
    public void AnEmptyConditionListDoesNotFireTheMonitorOnAnotherListsPartialChange()
    {
        Core.Instance.Initialize();
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "alert groups", VendorName = AlertTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        var vendor = (AlertTestVendor)connection.Vendor;
        vendor.SendSymbol("AG", 100);
        var symbol = connection.BusinessObjects.GetSymbol("AG");

        var message = CustomAction.Create(CustomActionType.Message, null).Settings;
        message.OfType<SettingItemString>().Single().Value = "above 103";
        var alerts = new List<Alert>();
        void OnAlert(Alert alert) { lock (alerts) alerts.Add(alert); }
        Core.Instance.OnAlert += OnAlert;
        using var manager = new AlertsManager();
        try
        {
            AlertMonitorBinaryExpression Above(double level) => new()
            {
                LeftOperand = new SymbolOperand(symbol, "fairPrice"),
                Condition = ExpressionOperandCondition.Greater,
                RightOperand = new CustomDoubleOperand(level),
            };
            var container = new AlertMonitorExpressionContainer(Above(101));
            container.ExpressionLists[0].Expressions.Add(Above(103));
            container.ExpressionLists.Add(new AlertMonitorExpressionList());
            var monitor = manager.Create(new AlertMonitorParameters
            {
                AlertMonitorType = AlertMonitorType.Price,
                ExpressionContainer = container,
                Actions = [new ActionWrapper(message)],
                AfterExecutionAction = AlertMonitorAfterExecutionAction.Disable,
            });
            monitor.Start();

            vendor.SendSymbol("AG", 100);
            vendor.SendSymbol("AG", 102);  // only the first condition holds
            Assert.NotEqual(AlertMonitorStatus.Detached, monitor.Status);

            vendor.SendSymbol("AG", 104);
            Assert.True(SpinWait.SpinUntil(() => { lock (alerts) return alerts.Count > 0; }, TimeSpan.FromSeconds(60)));
            Assert.Equal("above 103", Assert.Single(alerts).Text);
            Assert.Equal(AlertMonitorStatus.Detached, monitor.Status);
        }
        finally
        {
            Core.Instance.OnAlert -= OnAlert;
        }
    }
}
