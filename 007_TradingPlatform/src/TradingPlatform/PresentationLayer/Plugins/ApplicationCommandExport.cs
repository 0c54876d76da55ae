using System;
using TradingPlatform.PresentationLayer.Exporting;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to export data to file.
    /// </summary>
    public class ApplicationCommandExport : ApplicationCommand
    {
        /// <summary>
        /// Provides container with needed data to export to file
        /// </summary>
        public ExporterParams exporterParams;

        /// <summary>
        /// Defines exporter for the formatted content.
        /// </summary>
        public string ExporterName;
        /// <summary>
        /// Called back with a string result once the export runs; left null unless the caller sets
        /// it.
        /// </summary>
        public Action<string> Callback;

        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.Export"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.Export; } }
    }
}
