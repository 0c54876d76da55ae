namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to recover the system settings from the archive.
    /// </summary>
    public class ApplicationCommandRecoverSettings : ApplicationCommand
    {
        /// <summary>
        /// Null by default; the caller must set the archive path before sending.
        /// </summary>
        private string _archivePath;

        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.RecoverSettings"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.RecoverSettings; } }

        /// <summary>
        /// The path to the archive being recovered.
        /// </summary>
        public string ArchivePath
        {
            get { return _archivePath; }
            set { _archivePath = value; }
        }
    }
}
