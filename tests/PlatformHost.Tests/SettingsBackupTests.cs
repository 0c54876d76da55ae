using System.IO;
using System.Threading.Tasks;
using TradingPlatform.PresentationLayer.Plugins;

namespace PlatformHost.Tests;

public class SettingsBackupTests
{
    // The settings folder is backed up into a zip and restored from it (the Backup/Recover settings commands).
    [Fact]
    public async Task A_backup_of_the_settings_folder_restores_its_files()
    {
        string settingsFolder = FilesHelper.PathSettingsFolder;
        string zip = Path.Combine(Path.GetTempPath(), "PlatformHost.Tests." + Path.GetRandomFileName() + ".zip");
        bool existed = Directory.Exists(FilesHelper.PathOutputFolder);
        try
        {
            Directory.CreateDirectory(Path.Combine(settingsFolder, "Workspaces"));
            File.WriteAllText(Path.Combine(settingsFolder, "Workspaces", "Main.xml"), "<Items />");

            var backups = new 낙.SettingsBackupManager();
            await backups.CreateBackupAsync(zip, includeAllFiles: true);
            Assert.True(File.Exists(zip));

            File.Delete(Path.Combine(settingsFolder, "Workspaces", "Main.xml"));
            backups.RestoreBackup(zip);

            Assert.Equal("<Items />", File.ReadAllText(Path.Combine(settingsFolder, "Workspaces", "Main.xml")));
        }
        finally
        {
            if (File.Exists(zip))
                File.Delete(zip);
            if (!existed && Directory.Exists(FilesHelper.PathOutputFolder))
                Directory.Delete(FilesHelper.PathOutputFolder, true);
        }
    }

    // Restoring from a damaged archive fails before the current settings are touched.
    [Fact]
    public void Restoring_a_damaged_archive_keeps_the_settings_files()
    {
        string kept = Path.Combine(FilesHelper.PathSettingsFolder, "Workspaces", "Kept.xml");
        string zip = Path.Combine(Path.GetTempPath(), "PlatformHost.Tests." + Path.GetRandomFileName() + ".zip");
        try
        {
            Directory.CreateDirectory(Path.GetDirectoryName(kept));
            File.WriteAllText(kept, "<Items />");
            File.WriteAllText(zip, "not an archive");

            new 낙.SettingsBackupManager().RestoreBackup(zip);

            Assert.Equal("<Items />", File.ReadAllText(kept));
        }
        finally
        {
            File.Delete(zip);
            if (File.Exists(kept))
                File.Delete(kept);
        }
    }
}
