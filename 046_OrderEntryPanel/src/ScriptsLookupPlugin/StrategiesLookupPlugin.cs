/*
 * Binds the shared script lookup tree to the platform's strategies and keeps its favorite and
 * recent lists in the plugin's general settings. The static GeneralSettings getter turns each
 * stored key into a string setting inside two hidden groups. The setter parses those strings back
 * into keys in the same order. GetInfo describes the plugin's window, and Localize sets its title.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using System.Drawing;

namespace ScriptsLookupPlugin;

public sealed class StrategiesLookupPlugin : ScriptsLookupPlugin<StrategyInfo>
{
    public override Size DefaultSize => new(330, 475);

    /// <summary>
    /// Read on every PopulateScripts call, so the tree shows the strategies present at that moment.
    /// </summary>
    protected override IEnumerable<StrategyInfo> Source => Core.Instance.Strategies.All;

    protected override string RecentNodeName => "Recent strategies";

    protected override string FavoriteNodeName => "Favorite strategies";

    /// <summary>
    /// Group names must match between getter and setter. Item order is kept, so the recent list
    /// stays most recent first across a save and load.
    /// </summary>
    public static IList<SettingItem> GeneralSettings
    {
        get
        {
            var favoriteScriptItems = FavoriteScriptKeys
                .Select(s => new SettingItemString("FavoriteStrategie", s.ToString()))
                .ToList<SettingItem>();

            var recentScriptItems = RecentScriptKeys
                .Select(s => new SettingItemString("RecentStrategie", s.ToString()))
                .ToList<SettingItem>();

            return
            [
                new SettingItemGroup("FavoriteStrategies", favoriteScriptItems)
                {
                    // Hidden visibility keeps these groups out of the displayed settings; they
                    // only carry the key lists.
                    VisibilityMode = VisibilityMode.Hidden
                },
                new SettingItemGroup("RecentStrategies", recentScriptItems)
                {
                    VisibilityMode = VisibilityMode.Hidden
                }
            ];
        }
        // Parsed keys are appended to the existing static lists rather than replacing them. A
        // missing group leaves its list unchanged.
        set
        {
            SettingsHolder settings = new(value);

            if (settings.TryGetValue("FavoriteStrategies", out var favoriteStrategies))
            {
                if (favoriteStrategies.Value is IList<SettingItem> items)
                {
                    foreach (var item in items)
                    {
                        // Each value is a string the getter produced with ScriptKey.ToString.
                        var scriptKey = ScriptKey.CreateScriptKeyFromString(item.Value.ToString());
                        FavoriteScriptKeys.Add(scriptKey);
                    }
                }
            }

            if (settings.TryGetValue("RecentStrategies", out var recentStrategies))
            {
                if (recentStrategies.Value is IList<SettingItem> items)
                {
                    foreach (var item in items)
                    {
                        var scriptKey = ScriptKey.CreateScriptKeyFromString(item.Value.ToString());
                        RecentScriptKeys.Add(scriptKey);
                    }
                }
            }
        }
    }

    public static PluginInfo GetInfo()
    {
        return new()
        {
            Name = "StrategiesLookupPlugin",
            Title = loc.key("Strategies"),
            FolderName = "ScriptsLookupPlugin",
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                AllowsTransparency = false,
                WindowBehavior = NativeWindowBehavior.WindowMode,
                CachingBehavior = CachingBehavior.AlwaysCache,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterDevice,
                ShowInTaskbar = false,
                HeaderVisible = true
            }
        };
    }

    public override void Localize()
    {
        base.Localize();
        // After the base localization, the window_title element in the window's HTML gets the
        // translated title.
        Window.Browser.UpdateHtml("window_title", HtmlAction.Text, loc._("Strategies"));
    }
}
