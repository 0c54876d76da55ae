using System.Reflection;
using TradingPlatform.PresentationLayer.Plugins;

namespace PresentationLayer.Tests;

/// <summary>
/// The test's host: an <see cref="IApplication"/> that answers the plugin list and records the
/// commands it is sent. Installed as Application.Instance (whose setter is the host's, hence reflection).
/// </summary>
public class TestApplication : DispatchProxy
{
    public static readonly List<ApplicationCommand> Commands = new();
    public static readonly List<IPlugin> Opened = new();
    public static IPluginInfoBase[] Plugins = { DepthPlugin.GetInfo() };
    public static readonly TestLinkingManager Linking = new();

    private static readonly object Gate = new();

    public static IApplication Install()
    {
        lock (Gate)
        {
            if (Application.Instance == null)
            {
                var app = Create<IApplication, TestApplication>();
                typeof(Application).GetProperty(nameof(Application.Instance), BindingFlags.Public | BindingFlags.Static)!
                    .SetValue(null, app);
            }
            return Application.Instance!;
        }
    }

    protected override object? Invoke(MethodInfo? targetMethod, object?[]? args)
    {
        if (targetMethod?.Name == nameof(IApplication.SendCommand))
        {
            var command = (ApplicationCommand)args![0]!;
            lock (Commands)
                Commands.Add(command);
            switch (command)
            {
                case ApplicationCommandGetPlugins getPlugins:
                    getPlugins.CommandCallback?.Invoke(Plugins);
                    break;
                case ApplicationCommandOpenPlugin open:
                    var info = Plugins.OfType<PluginInfo>().FirstOrDefault(p => p.Name == open.Name);
                    if (info != null) // other names (menus, dialogs) are only recorded
                        lock (Opened)
                            Opened.Add(info.CreatePlugin());
                    break;
            }
            return null;
        }
        if (targetMethod?.Name == "get_" + nameof(IApplication.Linking))
            return Linking;
        var type = targetMethod?.ReturnType;
        return type != null && type.IsValueType && type != typeof(void) ? Activator.CreateInstance(type) : null;
    }
}
