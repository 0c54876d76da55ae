using System;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to get all templates.
    /// </summary>
    public class ApplicationCommandGetTemeplates : ApplicationCommand
    {
        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.GetTemplates"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.GetTemplates; } }

        /// <summary>
        /// This delegate takes an array of plugin info in <see cref="ApplicationCommandGetTemeplates.CommandCallback"/>.
        /// </summary>
        public Action<IPluginInfoBase[]> CommandCallback;
    }
}
