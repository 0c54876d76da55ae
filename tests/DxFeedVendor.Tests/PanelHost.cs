using System.Reflection;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

/// <summary>
/// What 037's PluginsManager does with a panel type (its static GetInfo, the Type set, keyed by Name), for the
/// screener's two panels only: the connections screen's GetInfo follows the connections and lists them all on a connect,
/// which here ends this process at 070's guard (GuardTests). The window and host are tests/Panels.Tests' Headless and
/// TablePanelHost (linked).
/// </summary>
internal static class PanelTests
{
    internal static Dictionary<string, PluginInfo> FindPanels() => new[] { typeof(ScreenerPanel.ScreenerPanel), typeof(WatchlistPanel.ScreenerWatchlist.ScreenerWatchlistPanel) }
        .Select(type => { var info = (PluginInfo)type.GetMethod("GetInfo", BindingFlags.Static | BindingFlags.Public)!.Invoke(null, null)!; info.Type = type; return info; })
        .ToDictionary(info => info.Name);
}

/// <summary>The host (037's application) keeping the commands panels send it, e.g. to open a panel for them.</summary>
public class CommandsHost : Headless
{
    internal static readonly List<ApplicationCommand> Sent = new();

    internal static void Install() => typeof(Application).GetProperty(nameof(Application.Instance))!.SetValue(null, DispatchProxy.Create<IApplication, CommandsHost>());

    protected override object Invoke(MethodInfo targetMethod, object[] args)
    {
        if (targetMethod.Name != nameof(IApplication.SendCommand))
            return base.Invoke(targetMethod, args);
        lock (Sent)
            Sent.Add((ApplicationCommand)args[0]);
        return null;
    }
}
