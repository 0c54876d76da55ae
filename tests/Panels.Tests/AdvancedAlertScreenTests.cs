using System.Reflection;
using AlertsManagerPanel;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers;
using HostAlertsManager = TradingPlatform.PresentationLayer.CustomActions.AlertsManager;

namespace Panels.Tests;

/// <summary>The alerts manager's advanced (expression) editor on 007's expression container editor.</summary>
public class AdvancedAlertScreenTests
{
    private static object Field(object owner, string name, Type type = null)
        => (type ?? owner.GetType()).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(owner);

    /// <summary>The editors of the screen's condition rows (the container's lists, each list's rows).</summary>
    private static List<ExpressionTemplateViewController> Rows(AdvancedAlertMonitorScreen screen)
    {
        var view = Field(screen, "View", typeof(AlertMonitorScreen));
        var container = Field(view, "containerViewController");
        var lists = (System.Collections.IEnumerable)Field(container, "expressionListControllers");
        return lists.Cast<object>().SelectMany(l => (List<ExpressionTemplateViewController>)Field(l, "controllers")).ToList();
    }

    /// <summary>The "add" button of the screen's only list: a default row joins the list (AND).</summary>
    private static void AddRow(AdvancedAlertMonitorScreen screen)
    {
        var list = (TemplateViewController)((System.Collections.IEnumerable)Field(Field(Field(screen, "View", typeof(AlertMonitorScreen)), "containerViewController"), "expressionListControllers")).Cast<object>().Single();
        Headless.Raise(screen.Window.Browser, list.ElementId + "{ExpressionListViewController.AddItemId}text");
    }

    /// <summary>A row's setting as its editor writes it back: the changed item (or its group) to the row's builder.</summary>
    private static void Edit(ExpressionTemplateViewController row, string name, Action<SettingItem> change)
    {
        var setting = row.ExpressionBuilder.Settings.Single(s => s.Name == name);
        change(setting);
        row.ExpressionBuilder.Settings = [setting];
    }

    /// <summary>The misc test vendor's symbol with its fair price captioned (the editor lists captioned fields only).</summary>
    private static void SendSymbol(Vendor vendor, string id, double fairPrice) => NotificationCenterTests.Push(vendor, new MessageSymbol(id)
    {
        Name = id, TickSize = 0.01, HistoryType = HistoryType.Last,
        SymbolAdditionalInfo = [new AdditionalInfoItemBasic { Id = "fairPrice", NameKey = "Fair price", DataType = ComparingType.Double, Value = fairPrice }],
    });

    // Job: the advanced editor builds two joined conditions, saves them as a monitor the manager lists, and it fires once.
    [Fact]
    public void Two_conditions_joined_in_the_advanced_editor_are_saved_as_a_monitor_that_fires_once_when_both_hold()
    {
        var manager = new HostAlertsManager();
        ManagerScreenTests.SetHostService("Alerts", manager);
        var connection = AlertsAndTradesTestVendor.Connect("advanced alert");
        var vendor = (AlertsAndTradesTestVendor)connection.Vendor;
        SendSymbol(vendor, "ADV", 100);
        var symbol = connection.BusinessObjects.GetSymbol("ADV");
        var alerts = new List<string>();
        void OnAlert(Alert alert) { lock (alerts) alerts.Add(alert.Text); }
        Core.Instance.OnAlert += OnAlert;
        try
        {
            // an advanced alert on the symbol (its default row: symbol, cross, 0) with a message action, as a clone of a
            // monitor carries its actions' settings
            var message = CustomAction.Create(CustomActionType.Message, null).Settings;
            message.OfType<SettingItemString>().Single().Value = "ADV above 101";
            var parameters = AlertMonitorFactory.Instance.CreateDefaultAlertMonitorParameters(AlertMonitorType.Advanced, symbol) with { Actions = [new ActionWrapper(message)] };
            var screen = PanelTests.Open<AdvancedAlertMonitorScreen>("AdvancedAlertScreen", new PluginParameters("PARAMETER", parameters));
            var row = Assert.Single(Rows(screen));
            Assert.True(row.IsFirst);

            // the user picks the symbol's fair price, "crosses above" and 101
            Edit(row, "leftOperandMainSettings", g => ((IList<SettingItem>)g.Value).OfType<SettingItemSelectorLocalized>().Single().Value = "fairPrice");
            Edit(row, "condition", s => s.Value = ExpressionOperandCondition.CrossAbove.GetDescription());
            Edit(row, "rightOperandMainSettings", g => ((IList<SettingItem>)g.Value).Single().Value = 101d);

            // "AND": the list's add button adds a default row; the user sets it to the symbol's fair price below 105
            AddRow(screen);
            var second = Rows(screen)[1];
            Assert.False(second.IsFirst);
            Edit(second, "leftOperandMainSettings", g => ((IList<SettingItem>)g.Value).OfType<SettingItemSymbol>().Single().Value = symbol);
            Edit(second, "leftOperandMainSettings", g => ((IList<SettingItem>)g.Value).OfType<SettingItemSelectorLocalized>().Single().Value = "fairPrice");
            Edit(second, "condition", s => s.Value = ExpressionOperandCondition.Less.GetDescription());
            Edit(second, "rightOperandMainSettings", g => ((IList<SettingItem>)g.Value).Single().Value = 105d);
            Assert.Equal(2, Assert.Single(parameters.ExpressionContainer.ExpressionLists).Expressions.Count);

            // save: the manager creates and starts the monitor
            Headless.Raise(screen.Window.Browser, "savetext");
            var monitor = Assert.Single(manager);
            // the manager's edit of it opens this editor again (a saved advanced monitor names its type ADVANCED)
            Assert.Equal("AdvancedAlertScreen", AlertsManagerPanel.ViewModel.AlertsManagerViewModel.GetScreenName(monitor));

            // crossing 101 up to 106 is not below 105: no alert; from 100 to 102 both hold: one alert, and the monitor stops
            foreach (var price in new[] { 100.5, 106, 100 })
                SendSymbol(vendor, "ADV", price);
            Assert.Equal(default, monitor.LastFiredAt);
            SendSymbol(vendor, "ADV", 102);
            Assert.True(SpinWait.SpinUntil(() => { lock (alerts) return alerts.Contains("ADV above 101"); }, 60000));
            Assert.Equal(AlertMonitorStatus.Detached, monitor.Status);
            SendSymbol(vendor, "ADV", 100);
            SendSymbol(vendor, "ADV", 103);
            lock (alerts)
                Assert.Single(alerts, "ADV above 101");
        }
        finally
        {
            Core.Instance.OnAlert -= OnAlert;
            foreach (var monitor in manager.ToArray())
                manager.Delete(monitor.UniqueId);
            connection.Disconnect();
        }
    }

    // Rule: removing the last row of the only list removes the list too (RemoveLastBracketController).
    [Fact]
    public void The_remove_button_of_the_only_condition_row_empties_the_alerts_condition()
    {
        Headless.InstallApplication();
        var parameters = AlertMonitorFactory.Instance.CreateDefaultAlertMonitorParameters(AlertMonitorType.Advanced) with { Actions = [] };
        var screen = PanelTests.Open<AdvancedAlertMonitorScreen>("AdvancedAlertScreen", new PluginParameters("PARAMETER", parameters));
        var row = Assert.Single(Rows(screen));

        // the row's remove icon (an action setting: its editor is the action button)
        var editors = (List<SettingItemViewController>)Field(row, "ControllersCache", typeof(CustomExpressionItemTemplateViewController));
        var remove = editors.Single(c => c.SettingItem.Name == "removeAction");
        Headless.Raise(screen.Window.Browser, remove.ElementId + "text");

        // the row goes, and with it the only list (the editor removes the last bracket)
        Assert.Empty(Rows(screen));
        Assert.Empty(parameters.ExpressionContainer.ExpressionLists);
    }

    // Rule: removing the first of two rows keeps the list and makes the next row the first ("IF").
    [Fact]
    public void Removing_the_first_of_two_condition_rows_makes_the_second_the_first()
    {
        Headless.InstallApplication();
        var parameters = AlertMonitorFactory.Instance.CreateDefaultAlertMonitorParameters(AlertMonitorType.Advanced) with { Actions = [] };
        var screen = PanelTests.Open<AdvancedAlertMonitorScreen>("AdvancedAlertScreen", new PluginParameters("PARAMETER", parameters));
        AddRow(screen);
        var (first, second) = (Rows(screen)[0], Rows(screen)[1]);

        var editors = (List<SettingItemViewController>)Field(first, "ControllersCache", typeof(CustomExpressionItemTemplateViewController));
        Headless.Raise(screen.Window.Browser, editors.Single(c => c.SettingItem.Name == "removeAction").ElementId + "text");

        Assert.Same(second, Assert.Single(Rows(screen)));
        Assert.True(second.IsFirst);
        Assert.Same(second.ExpressionBuilder.Expression, Assert.Single(Assert.Single(parameters.ExpressionContainer.ExpressionLists).Expressions));
    }
}
