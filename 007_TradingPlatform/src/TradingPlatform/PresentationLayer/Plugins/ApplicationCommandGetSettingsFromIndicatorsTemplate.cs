using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Exporting;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to get an indicators template settings.
    /// </summary>
    public class ApplicationCommandGetSettingsFromIndicatorsTemplate : ApplicationCommand
    {
        /// <summary>
        /// The template name.
        /// </summary>
        public string TemplateName;

        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.GetSettingsFromIndicatorsTemplate"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.GetSettingsFromIndicatorsTemplate; } }
        /// <summary>
        /// Receives the template's setting items; null unless the caller sets it.
        /// </summary>
        public Action<IList<SettingItem>> Callback;
    }
}
