using System;
using TradingPlatform.PresentationLayer.Exporting;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to get all active plugins.
    /// </summary>
    public class ApplicationCommandGetPlugins : ApplicationCommand
    {
        /// <summary>
        /// Defaults to true, so only manually created plugins are returned unless the caller clears
        /// it.
        /// </summary>
        private bool _manualCreationOnly = true;

        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks>For further information, see <see cref="ApplicationCommandType.GetPlugins"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.GetPlugins; } }

        /// <summary>
        /// This delegate takes an array of plugin info in <see cref="ApplicationCommandGetPlugins.CommandCallback"/>.
        /// </summary>
        public Action<IPluginInfoBase[]> CommandCallback;

        /// <summary>
        /// The flag which indicates what plugins will be returned. If its value is "true" only plugins, that were created manually, will be returned. 
        /// Default value is "true".
        /// </summary>
        public bool ManualCreationOnly { get { return _manualCreationOnly; } set { _manualCreationOnly = value; } }

    }
}
