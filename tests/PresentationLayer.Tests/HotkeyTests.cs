using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;

namespace PresentationLayer.Tests;

public class HotkeyTests
{
    [Fact]
    public void CustomHotkeyMatchesItsKeysAndOpensThePluginThroughTheApplication()
    {
        TestApplication.Install();
        var hotkey = CustomHotkeysContainer.CreateOpenPluginHotkey("depth-panel", NativeKey.F5, NativeModifierKeys.Control);
        Hotkey[] hotkeys = { hotkey };
        int opened = TestApplication.Opened.Count(p => p is DepthPlugin);

        // the bare key and a repeated key do not match
        Assert.False(hotkeys.TryExecuteHotkey(this, new NativeKeyEventArgs(NativeKey.F5, NativeModifierKeys.None)));
        Assert.False(hotkeys.TryExecuteHotkey(this, new NativeKeyEventArgs(NativeKey.F5, NativeModifierKeys.Control) { IsRepeated = true }));
        Assert.Equal(opened, TestApplication.Opened.Count(p => p is DepthPlugin));

        // Ctrl+F5 runs its action: the application is asked to open "depth-panel"
        Assert.True(hotkeys.TryExecuteHotkey(this, new NativeKeyEventArgs(NativeKey.F5, NativeModifierKeys.Control)));
        lock (TestApplication.Commands)
            Assert.Contains(TestApplication.Commands, c => c is ApplicationCommandOpenPlugin o && o.Name == "depth-panel");
        Assert.Equal(opened + 1, TestApplication.Opened.Count(p => p is DepthPlugin));
    }
}
