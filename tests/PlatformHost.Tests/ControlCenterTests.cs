using System;
using System.Collections.Generic;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace PlatformHost.Tests;

public class ControlCenterTests
{
    /// <summary>A window whose browser keeps the element handlers and page updates of the panel (032's WPF/CEF window in the
    /// program); the rest answers defaults.</summary>
    public class RecordingWindow : DispatchProxy
    {
        public readonly Dictionary<(string, string), JavaScriptHandler> Handlers = new();
        public readonly List<(string Id, HtmlAction Action, string Value)> Updates = new();
        private readonly Dictionary<string, object> children = new();

        protected override object Invoke(MethodInfo method, object[] args)
        {
            if (method.Name == nameof(IHtmlBindable.AddEventHandler))
                this.Handlers[((string)args[0], (string)args[1])] = (JavaScriptHandler)args[2];
            else if (method.Name == nameof(IHtmlBindable.UpdateHtml) && args.Length == 3 && args[2] is string or null)
                lock (this.Updates)
                    this.Updates.Add(((string)args[0], (HtmlAction)args[1], (string)args[2]));
            else if (method.ReturnType.IsInterface && method.Name.StartsWith("get_"))
            {
                // the window's browser records; the rest (screens, dispatcher) are the headless windows' defaults
                if (!this.children.TryGetValue(method.Name, out var child))
                    this.children[method.Name] = child = method.Name == "get_Browser"
                        ? typeof(DispatchProxy).GetMethod(nameof(DispatchProxy.Create), 2, Type.EmptyTypes)!.MakeGenericMethod(method.ReturnType, typeof(RecordingWindow)).Invoke(null, null)
                        : typeof(HeadlessWindows).GetMethod(nameof(HeadlessWindows.Create))!.MakeGenericMethod(method.ReturnType).Invoke(null, null);
                return child;
            }
            return method.ReturnType.IsValueType && method.ReturnType != typeof(void) ? Activator.CreateInstance(method.ReturnType) : null;
        }
    }

    [Fact]
    public void Control_center_lock_button_toggles_trading_through_the_application_and_shows_the_state()
    {
        // the started Application (ApplicationStartTests' start, on the headless windows)
        _ = ((Lazy<Exception>)typeof(ApplicationStartTests).GetField("Start", BindingFlags.NonPublic | BindingFlags.Static)!.GetValue(null)).Value;
        var window = DispatchProxy.Create<INativeWindow, RecordingWindow>();
        // made as 037's PluginsManager makes a panel: its static GetInfo, the Type set, PluginInfo.CreatePlugin
        var info = ControlCenter.ControlCenter.GetInfo();
        info.Type = typeof(ControlCenter.ControlCenter);
        var panel = (ControlCenter.ControlCenter)info.CreatePlugin();
        panel.Window = window;
        panel.Initialize();
        var recorder = (RecordingWindow)(object)window.Browser;
        Core.Instance.TradingStatus = TradingStatus.Normal;

        recorder.Handlers[("lock_tradingtext", "click")]("lock_tradingtext", null);
        Assert.Equal(TradingStatus.Demo, Core.Instance.TradingStatus);
        Assert.Contains(("lock_trading:button", HtmlAction.AddCssClass, "close"), recorder.Updates);

        recorder.Handlers[("lock_tradingtext", "click")]("lock_tradingtext", null);
        Assert.Equal(TradingStatus.Normal, Core.Instance.TradingStatus);
        Assert.Equal(("lock_trading:button", HtmlAction.RemoveCssClass, "close"), recorder.Updates[^1]);
    }
}
