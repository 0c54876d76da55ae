namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to backup the system settings.
    /// </summary>
    public class ApplicationCommandBackupSettings : ApplicationCommand
    {
        /// <summary>
        /// Defaults to empty, but the constructor always overwrites it with the argument, which may
        /// be null.
        /// </summary>
        private readonly string _filePath = string.Empty;
        private readonly bool _isBackupHistoricalSymbolsCache;

        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.BackupSettings"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.BackupSettings; } }

        /// <summary>
        /// Gets the path to settings file for backup.
        /// </summary>
        public string FilePath
        {
            get { return _filePath; }
        }

        /// <summary>
        /// Gets the flag to backup historical symbols.
        /// </summary>
        public bool IsBackupHistoricalSymbolsCache
        {
            get { return _isBackupHistoricalSymbolsCache; }
        }

        /// <summary>
        /// Initializes a new instance of the class.
        /// </summary>
        /// <param name="filePath">The path to settings file for backup.</param>
        public ApplicationCommandBackupSettings(string filePath, bool isBackupHistoricalSymbolsCache)
        {
            _filePath = filePath;
            _isBackupHistoricalSymbolsCache = isBackupHistoricalSymbolsCache;
        }
    }
}
