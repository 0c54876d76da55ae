namespace TradingPlatform.PresentationLayer
{
    // The member of SettingsManager the files call and nothing defines: the settings folder's backups (the part's own
    // SettingsBackupManager: the Backup/Recover settings commands and the daily backup at start).
    public sealed partial class SettingsManager
    {
        internal 낙.SettingsBackupManager FilesManager { get; } = new 낙.SettingsBackupManager();
    }
}
