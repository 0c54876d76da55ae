/*
 * Supplies the indicator catalogue to a script lookup window. Source lists every indicator known
 * to the core, sorted by ShortName and narrowed by an optional filter delegate that Populate reads
 * from the plugin parameters. GeneralSettings turns the favorite and recent script keys into
 * hidden string setting groups and reads them back again. IsValidScript widens the base search
 * match so that text found in an indicator's short name also counts.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

#nullable enable

namespace ScriptsLookupPlugin
{
    public sealed class IndicatorScreenPlugin : ScriptsLookupPlugin<IndicatorInfo>
    {
        private PluginDataObjectFilterHandler? customDataObjectFilter;

        /// <summary>
        /// Plugin default size.
        /// </summary>
        public override Size DefaultSize => new Size(330, 475);

        /// <summary>
        /// With a filter, the result is computed into an array once per read. Without one, a
        /// deferred ordered query is returned, so each enumeration reads
        /// Core.Instance.Indicators.All again.
        /// </summary>
        protected override IEnumerable<IndicatorInfo> Source => customDataObjectFilter != null 
            ? Core.Instance.Indicators.All.Where(customDataObjectFilter.Invoke).OrderBy(i => i.ShortName).ToArray() 
            : Core.Instance.Indicators.All.OrderBy(i => i.ShortName);

        protected override string RecentNodeName => "Recent indicators";

        protected override string FavoriteNodeName => "Favorite indicators";

        /// <summary>
        /// The Plugin main settings.
        /// </summary>
        public static IList<SettingItem> GeneralSettings
        {
            get 
            {
                // Each key is stored through ToString, and the setter rebuilds it with
                // ScriptKey.CreateScriptKeyFromString. The two must round-trip, or saved favorites
                // and recents will not be restored.
                List<SettingItem> favoriteIndicatorSettings = FavoriteScriptKeys.Select(s => new SettingItemString("FavoriteIndicator", s.ToString())).ToList<SettingItem>();
                List<SettingItem> recentIndicatorSettings = RecentScriptKeys.Select(s => new SettingItemString("RecentIndicator", s.ToString())).ToList<SettingItem>();
                
                // Both groups are hidden, so they are saved with the settings but never shown to
                // the user.
                return new List<SettingItem>
                {
                    new SettingItemGroup("FavoriteIndicators", favoriteIndicatorSettings) {VisibilityMode = VisibilityMode.Hidden},
                    new SettingItemGroup("RecentIndicators", recentIndicatorSettings) {VisibilityMode = VisibilityMode.Hidden},
                };
            }

            // Keys are added to the existing collections, which are not cleared first. A missing
            // group, or a group whose value is not a list of setting items, is skipped without
            // error.
            set
            {
                var settingsHolder = new SettingsHolder(value);
                if (settingsHolder.TryGetValue("FavoriteIndicators", out var favoritesSetting)
                    && favoritesSetting.Value is IList<SettingItem> favoriteIndicators)
                {
                    foreach (SettingItem indicator in favoriteIndicators)
                    {
                        // The null-forgiving operator assumes that every stored item has a value.
                        // A null Value would throw here.
                        ScriptKey key = ScriptKey.CreateScriptKeyFromString(indicator.Value.ToString()!);
                        FavoriteScriptKeys.Add(key);
                    }
                }

                if (settingsHolder.TryGetValue("RecentIndicators", out var recentsSetting)
                    && recentsSetting.Value is IList<SettingItem> recentIndicators)
                {
                    foreach (SettingItem indicator in recentIndicators)
                    {
                        ScriptKey key = ScriptKey.CreateScriptKeyFromString(indicator.Value.ToString()!);
                        RecentScriptKeys.Add(key);
                    }
                }
            }
        }

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "IndicatorScreenPlugin",
                Title = loc.key("Indicators"),
                FolderName = "ScriptsLookupPlugin",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    AllowsTransparency = false,
                    WindowBehavior = NativeWindowBehavior.CustomClosing,
                    CachingBehavior = CachingBehavior.Cached,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
                    ShowInTaskbar = false,
                    HeaderVisible = false,
                },
            };
        }

        /// <summary>
        /// Populate data.
        /// </summary>
        /// <param name="args">plugin parameters (functions, activation context, etc).</param>
        public override void Populate(PluginParameters? args = null)
        {
            // The filter is captured before base.Populate, so any base code that reads Source
            // already uses it. A Populate call without this parameter resets the filter to null,
            // which shows all indicators.
            customDataObjectFilter = args?.GetParam("PluginDataObjectFilterHandler") as PluginDataObjectFilterHandler;
            
            base.Populate(args);
        }

        /// <summary>
        /// Update texts in interface of plugin. Set captions and other texts.
        /// </summary>
        public override void Localize()
        {
            base.Localize();

            Window.Browser.UpdateHtml("window_title", HtmlAction.SetText, loc._("Indicators"));
        }

        protected override bool IsValidScript(IndicatorInfo script, string filterReq)
        {
            // The checks are joined with OR, so the base match can only be widened here. For
            // example, the filter "rsi" matches an indicator whose ShortName is "RSI".
            return base.IsValidScript(script, filterReq) || script.ShortName.Contains(filterReq, StringComparison.InvariantCultureIgnoreCase);
        }
    }
}
