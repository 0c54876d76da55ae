using System;
using System.Collections.Generic;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to get all allowed indicators templates.
    /// </summary>
    public class ApplicationCommandGetAllowedIndicatorsTemplates : ApplicationCommand
    {
        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.GetIndicatorsTemplates"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.GetIndicatorsTemplates; } }
        /// <summary>
        /// Receives the list of allowed template names; null unless the caller sets it.
        /// </summary>
        public Action<List<string>> Callback;
    }
}
