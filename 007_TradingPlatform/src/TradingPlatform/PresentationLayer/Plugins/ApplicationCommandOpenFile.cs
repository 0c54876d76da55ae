using System;
using System.Collections.Generic;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to open a file.
    /// </summary>
    public class ApplicationCommandOpenFile : ApplicationCommand
    {
        /// <summary>
        /// File filter like "PNG files|*.png|All files|*.*|". Example of ZIP filter: ApplicationCommandOpenFile.Filter = "ZIP files|*.zip|All files|*.*| "; .
        /// </summary>
        public string Filter;
        /// <summary>
        /// The extension name.
        /// </summary>
        public List<string> extensions;
        /// <summary>
        /// The file selection callback.
        /// </summary>
        public Action<string> callBack;
        /// <summary>
        /// The file name.
        /// </summary>
        public string FileName;
        /// <summary>
        /// Initial directory that will be taken as 'last' and will be probably shown when dialog opens.
        /// </summary>
        public string InitialDirectory;

        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.OpenFile"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.OpenFile; } }
    }
}
