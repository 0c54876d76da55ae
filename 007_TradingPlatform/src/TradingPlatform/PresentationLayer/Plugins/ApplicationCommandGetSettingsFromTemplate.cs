using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to get a template settings by its name.
    /// </summary>
    public class ApplicationCommandGetSettingsFromTemplate : ApplicationCommand
    {
        /// <summary>
        /// The template name.
        /// </summary>
        public string TemplateName;

        /// <summary>
        /// The plugin name.
        /// </summary>
        public string PluginName;

        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.GetSettingsFromTemplate"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.GetSettingsFromTemplate; } }
        /// <summary>
        /// Receives the settings for TemplateName and PluginName; null unless the caller sets it.
        /// </summary>
        public Action<IList<SettingItem>> Callback;
    }
}
