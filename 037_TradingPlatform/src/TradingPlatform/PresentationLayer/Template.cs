/*
 * Loads a saved layout of plugins as a template and gives every plugin a fresh ID, so the same
 * template can be opened again next to copies that are already open. PreprocessPluginSettings runs
 * first, rewriting each stored ID and picking one plugin to center. FillCreatePluginInitialInfo
 * then hands the old-to-new ID map to each plugin being created and centers the chosen plugin
 * inside the active window. The short name is written to the template's meta settings and read
 * back from them.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Helpers;


namespace TradingPlatform.PresentationLayer
{
    public class Template : PluginContainer
    {
        /// <summary>
        /// Maps each plugin ID stored in the template to the new ID that replaces it. Every plugin
        /// gets this map so it can follow links between the plugins of one template.
        /// </summary>
        private Dictionary<string, string> guidMaps = new Dictionary<string, string>();
        /// <summary>
        /// New ID of the plugin that FillCreatePluginInitialInfo centers. Set only by
        /// PreprocessPluginSettings.
        /// </summary>
        private string mainPluginGuid;

        private string shortName;
        public string ShortName
        {
            get { return shortName; }
            set { shortName = value; }
        }

        public Template()
        {
        }

        protected override void SaveMetaInfo(List<SettingItem> settings)
        {
            base.SaveMetaInfo(settings);
            settings.Add(new SettingItemString(NamesRes.ShortName, ShortName));
        }

        protected override void LoadMetaInfo(List<SettingItem> settings)
        {
            base.LoadMetaInfo(settings);

            // A missing or non-string entry gives null, and the name falls back to the localized
            // Schema text.
            var shortNameSetting = settings.GetItemByName(NamesRes.ShortName) as SettingItemString;
            if (shortNameSetting != null)
                ShortName = (string)shortNameSetting.Value;
            else
                ShortName = LocalizedStrings.Schema;
        }

        protected override void FillCreatePluginInitialInfo(CreatePluginInitialInfo info)
        {
            base.FillCreatePluginInitialInfo(info);
            if (info != null)
                info.GuidMaps = guidMaps;

            // Only the chosen plugin is moved, and its size is kept. Example: active window
            // 0,0,1920×1080 and control center height 40 give area Y=40, H=1040. An 800×600 plugin
            // then lands at x=960−400=560, y=40+520−300=260.
            if (info != null && info.ID == mainPluginGuid)
            {
                //fitting to main window if it's exceeded the crt control bounds
                var size = info.Bounds.Size;
                
                // An empty stored window bound falls back to the primary screen's working area.
                var activeWindowBounds =  Application.Instance.SettingsManager.ActiveWindowBound.IsEmpty ? 
                    Application.Instance.Screen.PrimaryScreen.WorkingArea : 
                    Application.Instance.SettingsManager.ActiveWindowBound;

                // The control center strip at the top is excluded by moving the top edge down and
                // shrinking the height by the same amount.
                activeWindowBounds.Y += Application.Instance.ControlCenter.DefaultSize.Height;

                activeWindowBounds.Height -= Application.Instance.ControlCenter.DefaultSize.Height;
                

                var x = activeWindowBounds.X + activeWindowBounds.Width / 2 - size.Width / 2;
                // Only the left and top edges are clamped. A 2000-wide plugin in that window gives
                // x=−40, which becomes 0, so its right side still runs past the window.
                x = Math.Max(x, activeWindowBounds.Left);

                var y = activeWindowBounds.Y + activeWindowBounds.Height / 2 - size.Height / 2;
                y = Math.Max(y, activeWindowBounds.Top);

                var result = new Rectangle(new Point(x, y), size);

                info.Bounds = result;
            }
        }       

        /// <summary>
        /// Override this method for filtering passed settings before saving into Template plugin
        /// </summary>
        /// <param name="customizablePlugin">The plugin that needs to save settings into template</param>
        /// <param name="settings">The customizablePlugin settings</param>
        /// <returns>The filtered settings</returns>
        protected override IList<SettingItem> FilterPluginSettingsBeforeSavingIntoTemplate(IPlugin customizablePlugin, IList<SettingItem> settings)
        {
            // Only instances of the Plugin class can filter their settings. Any other IPlugin
            // keeps its settings unchanged.
            if (customizablePlugin is Plugin plugin)
            {
                settings = plugin.FilterPluginSettingsBeforeSavingIntoTemplate(settings);
            }

            return settings;
        }

        protected override void PreprocessPluginSettings(List<SettingItem> pluginSetings)
        {
            base.PreprocessPluginSettings(pluginSetings);

            string mainPluginId = null;
            string childPluginId = null;
            string maximizedChildPluginID = null;
            foreach (var setting in pluginSetings)
            {
                try
                {
                    var id = setting.Name;
                    // If a setting's value is not a List, the `as` gives null and the foreach
                    // throws. The catch below logs this and moves on to the next plugin.
                    foreach (var pluginSettingItem in setting.Value as List<SettingItem>)
                    {
                        if (pluginSettingItem.Name == NamesRes.Id)
                        {
                            // The "N" format is 32 hex digits with no hyphens.
                            var value = Guid.NewGuid().ToString("N");
                            guidMaps[(string)pluginSettingItem.Value] = value;
                            pluginSettingItem.Value = value;

                            if (id == TemplateConstants.MainPlugin)
                            {
                                mainPluginId = value;
                            }
                            else if (id == TemplateConstants.MaximizedChildPluginID)
                            {
                                maximizedChildPluginID = value;
                            }
                            else if (id != TemplateConstants.DefaultMaximizedChildPluginID)
                            {
                                // Any other plugin, apart from the default maximized child,
                                // overwrites this value, so the last one in the list wins.
                                childPluginId = value;
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e, "Error reading plugin setting. The plugin might be corrupted.");
                }
            }

            // Priority for centering: the main plugin, then the maximized child, then the last
            // ordinary child. This can be null when no ID entry was found.
            if (!string.IsNullOrEmpty(mainPluginId))
                mainPluginGuid = mainPluginId;
            else if (!string.IsNullOrEmpty(maximizedChildPluginID))
                mainPluginGuid = maximizedChildPluginID;
            else
                mainPluginGuid = childPluginId;
        }
    }
}
