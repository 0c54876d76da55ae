using System.Drawing;
using System.Reflection;
using System.Runtime.CompilerServices;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

/// <summary>
/// 032's window for a table panel: as Headless, and its created controls (the grid's rendering control) are headless
/// objects too, 400x200 in size.
/// </summary>
public class TablePanelHost : Headless
{
    private readonly Dictionary<string, object> controls = new();

    protected override object Invoke(MethodInfo targetMethod, object[] args)
    {
        var type = targetMethod.ReturnType;
        if (type == typeof(Rectangle) && targetMethod.Name == "get_Bounds")
            return new Rectangle(0, 0, 400, 200);
        if (type.IsInterface && !targetMethod.Name.StartsWith("get_"))
            lock (this.controls)
            {
                string key = targetMethod.Name + (args?.FirstOrDefault() as string);
                if (!this.controls.TryGetValue(key, out var control))
                    this.controls[key] = control = typeof(DispatchProxy).GetMethod(nameof(DispatchProxy.Create), 2, Type.EmptyTypes)!
                        .MakeGenericMethod(type, typeof(TablePanelHost)).Invoke(null, null)!;
                return control;
            }
        return base.Invoke(targetMethod, args);
    }

    /// <summary>Opens a table panel as PanelTests.Open does, in this window, with the grid's fonts set.</summary>
    internal static T Open<T>(string name, PluginParameters args = null) where T : Plugin
    {
        if (Resources.Fonts == null)
        {
            // Resources.Initialize needs a hidden font family name (a marker): the fonts the grid draws with are set here
            var fonts = (Fonts)RuntimeHelpers.GetUninitializedObject(typeof(Fonts));
            foreach (var field in new[] { "tableDefault", "iconsFont9", "iconsFont10", "iconsFont12" })
                typeof(Fonts).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(fonts, new Font(FontFamily.GenericSansSerif, 9f));
            typeof(Resources).GetProperty(nameof(Resources.Fonts))!.SetValue(null, fonts);
        }
        Headless.InstallApplication();
        var plugin = Assert.IsType<T>(PanelTests.FindPanels()[name].CreatePlugin());
        plugin.Window = DispatchProxy.Create<INativeWindow, TablePanelHost>();
        plugin.Initialize();
        plugin.Populate(args);
        return plugin;
    }
}
