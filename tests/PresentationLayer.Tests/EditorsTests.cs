using System.Dynamic;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace PresentationLayer.Tests;

/// <summary>The setting editors of hotkeys, P/L alerts, the ladder's size calculators.</summary>
public class EditorsTests
{
    private static readonly Assembly Plugins = typeof(SettingItemViewController).Assembly;

    private static T Field<T>(object o, string name)
    {
        for (var t = o.GetType(); t != null; t = t.BaseType)
            if (t.GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public) is { } f)
                return (T)f.GetValue(o)!;
        throw new MissingFieldException(name);
    }

    private static object Key(int which)
    {
        dynamic e = new ExpandoObject();
        e.which = which;
        return e;
    }

    [Fact]
    public void HotkeysEditorBindsAKeyCombinationToACustomHotkeyThatThenRunsItsAction()
    {
        TestApplication.Install();
        var custom = CustomHotkeysContainer.CreateOpenPluginHotkey("depth-panel");
        var container = new CustomHotkeysContainer { SupportedCustomHotkeys = new[] { CustomHotkeysType.OpenPlugin } };
        container.Populate(new List<CustomHotkey> { custom });
        var setting = new SettingItemHotkeyList("hotkeys", new List<HotkeyInformation>(), container);
        var page = new FakeHtml();

        // the settings screen makes the hotkeys editor for the list (no editor was made for it before)
        var editor = SettingItemViewController.CreateController(page, setting);
        editor.Populate();
        int changes = 0;
        editor.ValueChanged += _ => changes++;

        // the user clicks the custom hotkey's row, then presses Ctrl+F5
        var click = page.Handlers.Single(h => h.Key.Event == "{Resources.넍넛}" && !h.Key.Id.EndsWith("_save")).Value;
        click("", null);
        var keyDown = page.Handlers[("{냖넑}", "{너냈}")];
        var keyUp = page.Handlers[("{냖넑}", "{냖낵}")];
        keyDown("", Key(17));
        keyDown("", Key(116));
        keyUp("", Key(116));
        keyUp("", Key(17));

        Assert.Equal(NativeKey.F5, custom.Information.Key);
        Assert.Equal(NativeModifierKeys.Control, custom.Information.Modifiers);
        Assert.Equal(1, changes);

        int opened = TestApplication.Opened.Count(p => p is DepthPlugin);
        Assert.True(new Hotkey[] { custom }.TryExecuteHotkey(this, new NativeKeyEventArgs(NativeKey.F5, NativeModifierKeys.Control)));
        Assert.Equal(opened + 1, TestApplication.Opened.Count(p => p is DepthPlugin));
    }

    [Fact]
    public void PnlAlertEditorEditsItsSettingAndRefusesATargetBelowTheStep()
    {
        var alert = new PnlAlertItem { TargetValue = 100, IsChecked = true };
        var setting = new SettingItemObject("pnlAlerts", new PnlAlertsContainer { PnlAlerts = { alert } });
        var type = Plugins.GetType("TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemAlertsControlPnlViewController")!;
        var editor = (SettingItemViewController)Activator.CreateInstance(type, new FakeHtml(), setting, null)!;
        editor.Initialize();
        editor.Populate();
        int changes = 0;
        editor.ValueChanged += _ => changes++;

        var row = Field<System.Collections.IList>(editor, "alertControlPlaneViewControllers")[0]!;
        var numeric = Field<NumericViewController>(row, "numericViewController");
        Assert.Equal(100m, numeric.Value);

        // the user enters 250: the setting holds a new container with the edited copy of the alert
        numeric.Value = 250;
        var edited = Assert.Single(((PnlAlertsContainer)setting.Value).PnlAlerts);
        Assert.Equal(250, edited.TargetValue);
        Assert.Equal(alert, edited);
        Assert.Equal(1, changes);

        // a target of 0 never fires: the editor keeps the step (0.01) as the least target
        numeric.Value = 0;
        Assert.Equal(0.01, ((PnlAlertsContainer)setting.Value).PnlAlerts[0].TargetValue, 6);
    }

    [Fact]
    public void SizeCalculatorsCountTheBookLevelsAheadOfTheOrdersLevel()
    {
        var t0 = new DateTime(2026, 1, 1, 10, 0, 0, DateTimeKind.Utc);
        var model = new Level2ModelBase();
        model.Items.Add(new ScalperDataItemBase
        {
            Price = 100,
            DetailedLevels = new[]
            {
                new Level2Item { Id = "a", Price = 100, Size = 5, Priority = 1, QuoteTime = t0 },
                new Level2Item { Id = "mine", Price = 100, Size = 3, Priority = 2, QuoteTime = t0.AddSeconds(2) },
                new Level2Item { Id = "c", Price = 100, Size = 7, Priority = 3, QuoteTime = t0.AddSeconds(4) },
            }
        });
        var itemType = Plugins.GetType("TradingPlatform.PresentationLayer.Plugins.SizeManipulating.P2.P2ManipulationItem")!;
        object item = Activator.CreateInstance(itemType)!;
        itemType.GetProperty("ValidPrice")!.SetValue(item, 100.0);
        itemType.GetProperty("Quote")!.SetValue(item, new Level2Quote { Id = "mine", LastUpdateTime = t0.AddSeconds(2) });

        double Calculate(string name, object i)
        {
            var calculator = Activator.CreateInstance(Plugins.GetType("TradingPlatform.PresentationLayer.Plugins.SizeManipulating." + name)!, model)!;
            return (double)calculator.GetType().GetMethod("Calculate")!.Invoke(calculator, new[] { i })!;
        }

        // size ahead: the levels queued up to the order's own (5 + 3); quoted before its update: one level of 5
        Assert.Equal(8, Calculate("SizeAheadCalculator", item));
        Assert.Equal(1, Calculate("QuotedBeforeCountCalculator", item));
        Assert.Equal(5, Calculate("QuotedBeforeSizeCalculator", item));

        // an order at a price the ladder does not show gives no value
        itemType.GetProperty("ValidPrice")!.SetValue(item, 101.0);
        Assert.True(double.IsNaN(Calculate("SizeAheadCalculator", item)));
    }

    [Fact]
    public void TimeInTradeEditorEditsItsSettingAndMarksTheAlertForAReset()
    {
        var alert = new TimeInTradeItem { TimeInSeconds = 60 };
        var setting = new SettingItemObject("timeInTrade", new TimeInTradeContainer { TimeInTradeItems = { alert } });
        var type = Plugins.GetType("냤.SettingItemTimeInTradeViewController")!;
        var editor = (SettingItemViewController)Activator.CreateInstance(type, new FakeHtml(), setting, null)!;
        editor.Initialize();
        editor.Populate();

        var row = Field<System.Collections.IList>(editor, "itemControllers")[0]!;
        Field<NumericViewController>(row, "numericViewController").Value = 90;

        // the setting holds a new container with an edited copy of the alert, to be counted from now
        var edited = Assert.Single(((TimeInTradeContainer)setting.Value).TimeInTradeItems);
        Assert.Equal(90, edited.TimeInSeconds);
        Assert.True(edited.NeedTimeResetToNow);
        Assert.Equal(alert, edited);
        Assert.Equal(60, alert.TimeInSeconds);
    }
    // a connection's OAuth setting (035's miriNex makes one) gets the OAuth row, whose check box keeps the
    // sign-in's saved tokens in use; it was an unknown kind before.
    [Fact]
    public void OAuthRowOfConnectionSettingsKeepsTheSavedTokensInUse()
    {
        TestApplication.Install();
        var result = new OAuthResult();
        var page = new FakeHtml();
        var editor = SettingItemViewController.CreateController(page, new SettingItemOAuth("auth", result, null));
        editor.Populate();
        int changes = 0;
        editor.ValueChanged += _ => changes++;

        page.Handlers.Single(h => h.Key.Event == "change").Value("", true);

        Assert.True(result.UseSavedTokens);
        Assert.Equal(1, changes);
    }

    // an iconed action (the expression builders' remove/settings buttons) gets src/_'s icon button, which shows
    // its icon and runs the action when clicked (the plain action editor had it before).
    [Fact]
    public void IconedActionEditorShowsItsIconAndRunsItsAction()
    {
        TestApplication.Install();
        int runs = 0;
        var page = new FakeHtml();
        var editor = SettingItemViewController.CreateController(page,
            new SettingItemIconedAction("send", _ => { runs++; return null; }) { IconType = SettingItemIconedActionType.Send });
        editor.Populate();

        Assert.Equal("ActionBoardViewController", editor.GetType().Name);
        Assert.Contains(page.Updates, u => u.Action == HtmlAction.SetClass && u.Value == "nasdaq");
        page.Handlers.Single(h => h.Key.Event == "click").Value("", null);
        Assert.Equal(1, runs);
    }
}
