using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;

namespace Panels.Tests;

/// <summary>The ladder's hotkeys (046 LadderViewPanelPlugins/HotKeys): each runs its action on the focused ladder.</summary>
public class LadderHotkeysTests
{
    /// <summary>Records the handler methods a hotkey calls (the ladder panel's handler interface is internal).</summary>
    public class Recorder : DispatchProxy
    {
        public List<string> Calls { get; } = new();

        protected override object Invoke(MethodInfo targetMethod, object[] args)
        {
            this.Calls.Add(targetMethod.Name + (args is { Length: 1 } && args[0] is int i ? ":" + i : ""));
            return targetMethod.ReturnType == typeof(string) ? "Ladder" : null;
        }
    }

    private static readonly Assembly panels = typeof(ConnectionScreenPlugin.ConnectionScreenPlugin).Assembly;

    private static Hotkey Make(string factory, params object[] args)
        => (Hotkey)panels.GetType("LadderViewPanelPlugins.HotKeys.LadderHotKey").GetMethod(factory, BindingFlags.Public | BindingFlags.Static).Invoke(null, args);

    [Fact]
    public void LadderHotkeysCarryTheirKeysAndRunTheirLadderActions()
    {
        var handlerType = panels.GetType("LadderViewPanelPlugins.HotKeys.ILadderHotKeyHandler");
        var handler = DispatchProxy.Create(handlerType, typeof(Recorder));
        var recorder = (Recorder)handler;

        var center = Make("CenterDOM");
        var qty = Make("OEQtyButtonByIndex", NativeKey.D3, 2);
        center.Action(handler);
        qty.Action(handler);
        center.Action(new object()); // another panel: nothing

        Assert.Equal(NativeKey.Space, center.Information.Key); // the keys given under their parameter names
        Assert.Equal(NativeModifierKeys.Shift, qty.Information.Modifiers);
        Assert.Equal(new[] { "CenterDOM", "SetPredefinedQnt:2" }, recorder.Calls);
    }
}
