using System;
using System.Collections.Generic;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to get all allowed templates for a given plugin.
    /// </summary>
    public class ApplicationCommandGetTemplatesForPlugin : ApplicationCommand
    {
        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.GetAllowedTemplates"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.GetAllowedTemplates; } }

        /// <summary>
        /// The plugin name to check for.
        /// </summary>
        public string PluginName;

        /// <summary>
        /// The delegate to be called when a command result is got.
        /// </summary>
        public Action<List<string>> Callback;
    }
}
