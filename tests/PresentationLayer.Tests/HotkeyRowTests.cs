using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace PresentationLayer.Tests;

// The hotkeys editor's rows are src/_'s HotkeyItemViewController: a row per hotkey with its name, its
// modifier chips and its key chip; the row's save button is the list's clearing of its key.
public class HotkeyRowTests
{
    [Fact]
    public void HotkeysEditorShowsARowWithTheHotkeysNameAndKeysAndItsSaveButtonClearsTheKey()
    {
        TestApplication.Install();
        var hotkey = new HotkeyInformation { Name = "Buy market", Key = NativeKey.F5, Modifiers = NativeModifierKeys.Control | NativeModifierKeys.Shift };
        var container = new CustomHotkeysContainer { SupportedCustomHotkeys = new[] { CustomHotkeysType.OpenPlugin } };
        container.Populate(new List<CustomHotkey>());
        var page = new FakeHtml();
        var editor = SettingItemViewController.CreateController(page, new SettingItemHotkeyList("hotkeys", new List<HotkeyInformation> { hotkey }, container));

        editor.Populate();

        var shown = page.Updates.Where(u => u.Action == HtmlAction.SetInnerHtml).Select(u => u.Value).ToList();
        Assert.Contains("Buy market", shown);
        Assert.Contains(NativeModifierKeys.Control.ToString(), shown);
        Assert.Contains(NativeModifierKeys.Shift.ToString(), shown);
        Assert.Contains("F5", shown);
        int changes = 0;
        editor.ValueChanged += _ => changes++;
        page.Handlers.Single(h => h.Key.Id.EndsWith("_save")).Value("", null);
        Assert.Equal(NativeKey.None, hotkey.Key);
        Assert.Equal(NativeModifierKeys.None, hotkey.Modifiers);
        Assert.Equal(1, changes);
    }
}
