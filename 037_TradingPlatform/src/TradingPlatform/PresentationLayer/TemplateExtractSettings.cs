/*
 * Reads a template without creating any plugins. It counts the entries named after Plugin and
 * keeps the Settings list of the first such entry.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer
{
    public class TemplateExtractSettings : Template
    {
        private string plugin;

        public IList<SettingItem> Loadedsettings;

        public int PluginsCount = 0;

        public string Plugin
        {
            get { return plugin; }
            set { plugin = value; }
        }

        protected override void LoadPluginSettings(SettingItem pluginSetting, bool fitWrkToUserScreen, Rectangle originalactiveWindowBound)
        {
            if (pluginSetting.Name != Plugin)
            {
                return;
            }
            // Every matching entry is counted, but only the first one's settings are kept.
            PluginsCount++;
            if (Loadedsettings != null)
            {
                return;
            }

            foreach (var child in pluginSetting.Value as List<SettingItem>)
            {
                if (child.Name == NamesRes.Settings)
                {
                    // Stays null if the first match has no Settings child or its value is not an
                    // IList. The next matching entry is then read instead.
                    Loadedsettings = child.Value as IList<SettingItem>;

                    break;
                }
            }
        }

    }
}
