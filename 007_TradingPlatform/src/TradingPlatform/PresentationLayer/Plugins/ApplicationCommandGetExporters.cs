using System;
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Exporting;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to get all exporters
    /// </summary>
    public class ApplicationCommandGetExporters : ApplicationCommand
    {
        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.GetExporters"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.GetExporters; } }

        /// <summary>
        /// This delegate takes a list of exporters in <see cref="ApplicationCommandGetExporters.Callback"/>.
        /// </summary>
        public Action<List<IExporter>> Callback;
    }
}
