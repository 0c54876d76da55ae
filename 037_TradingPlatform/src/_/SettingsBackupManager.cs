/*
 * Keeps zipped snapshots of the settings folder. A daily run skips if an archive dated today
 * already exists, otherwise zips a fresh copy and prunes to the five newest archives. A restore
 * replaces the settings folder with an archive's contents. Archive dates are recovered by parsing
 * file names with the same format used to build them, so files whose names don't parse are neither
 * counted nor pruned. Failures are logged through the core logger rather than thrown to callers.
 */
using a;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace 낙
{
    internal sealed class SettingsBackupManager
    {
        private const string DateFormat = "yyyy-MM-dd hh-mm-ss";

        private const string BackupExtension = ".zip";

        private const string BackupSuffix = " A";

        private const int MaxBackupsCount = 5;

        /// <summary>
        /// Runs on a thread-pool thread and catches everything itself, so nothing escapes this
        /// async void method. Pruning runs after the archive attempt even when CreateBackup logged
        /// a failure.
        /// </summary>
        public async void CreateDailyBackup(bool includeAllFiles)
        {
            await Task.Run(async () =>
            {
                try
                {
                    FilesHelper.CheckFolder(FilesHelper.PathBackupSettingsFolder);
                    // Any archive whose name parses to today's local date counts, including one
                    // made by calling CreateBackupAsync directly.
                    if (HasTodayBackup())
                    {
                        return;
                    }

                    // The name comes from the current local time, formatted with the same value
                    // GetBackups parses with, so archives made here are recognized later.
                    string path = Path.Combine(FilesHelper.PathBackupSettingsFolder, DateTime.Now.ToString(bt.낒낞()) + bt.냎냪());
                    await CreateBackupAsync(path, includeAllFiles);
                    DeleteOldBackups();
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, null);
                }
            });
        }

        public async Task CreateBackupAsync(string path, bool includeAllFiles)
        {
            try
            {
                await Task.Run(() => CreateBackup(path, includeAllFiles));
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, bt.낒나());
            }
        }

        private void CreateBackup(string path, bool includeAllFiles)
        {
            // A random name under the output folder keeps the working copy apart from the settings
            // folder being archived.
            string y = Path.Combine(FilesHelper.PathOutputFolder, Path.GetRandomFileName());
            try
            {
                Directory.CreateDirectory(y);
                // With includeAllFiles every file is copied. Otherwise a file is skipped only when
                // its name matches one value and its full path also contains another.
                FilesHelper.CopyFolder(FilesHelper.PathSettingsFolder, y, null, file => includeAllFiles || file.Name != bt.넌냗() || !file.FullName.Contains(bt.냎냆()), recursive: true);
                // CreateFromDirectory fails if a file already exists at path. That error is logged
                // here and does not reach CreateBackupAsync.
                ZipFile.CreateFromDirectory(y, path);
            }
            catch (Exception e2)
            {
                Core.Instance.Loggers.Log(e2, bt.낒나());
            }
            finally
            {
                // The temporary copy is removed whether zipping succeeded or not.
                if (Directory.Exists(y))
                {
                    Directory.Delete(y, recursive: true);
                }
            }
        }

        public void RestoreBackup(string path)
        {
            try
            {
                FilesHelper.CheckFilePath(path);
                // The archive is extracted into a sibling staging folder first, and the current
                // settings are only swapped out once extraction has succeeded; if the swap fails,
                // the previous folder is moved back.
                string root = FilesHelper.PathSettingsFolder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
                // Trimming the trailing separator from root makes these names siblings of the
                // settings folder rather than children of it.
                string staging = root + "." + Path.GetRandomFileName();
                string previous = root + "." + Path.GetRandomFileName();
                try
                {
                    ZipFile.ExtractToDirectory(path, staging);
                    Directory.Move(FilesHelper.PathSettingsFolder, previous);
                    try
                    {
                        Directory.Move(staging, FilesHelper.PathSettingsFolder);
                    }
                    catch
                    {
                        Directory.Move(previous, FilesHelper.PathSettingsFolder);
                        throw;
                    }

                    // The old settings are removed only after the new folder is in place.
                    // DeleteFolder logs item failures instead of throwing, so leftovers don't undo
                    // the restore.
                    DeleteFolder(previous);
                }
                finally
                {
                    // Staging still exists here when extraction failed partway or the settings
                    // folder couldn't be moved aside.
                    if (Directory.Exists(staging))
                    {
                        Directory.Delete(staging, recursive: true);
                    }
                }
            }
            catch (Exception s)
            {
                Core.Instance.Loggers.Log(s, bt.낒넍());
            }
        }

        private static Dictionary<DateTime, string> GetBackups()
        {
            Dictionary<DateTime, string> dictionary = new Dictionary<DateTime, string>();
            foreach (string item in Directory.EnumerateFiles(FilesHelper.PathBackupSettingsFolder))
            {
                DateTime result;
                // TrimEnd strips any trailing characters from the given set, not one exact suffix.
                // Files whose remaining name doesn't match the format exactly are ignored.
                bool num = DateTime.TryParseExact(Path.GetFileNameWithoutExtension(item).TrimEnd(bt.낒냅().ToCharArray()), bt.낒낞(), new DateTimeFormatInfo(), DateTimeStyles.None, out result);
                if (num)
                {
                    // Two files parsing to the same time make Add throw, and the callers' catch
                    // blocks log it.
                    dictionary.Add(result, item);
                }
            }

            return dictionary;
        }

        private static bool HasTodayBackup()
        {
            // Only the local calendar date is compared, not the time.
            return GetBackups().Any((KeyValuePair<DateTime, string> pair) => pair.Key.Date == DateTime.Now.Date);
        }

        private static void DeleteOldBackups()
        {
            // Where(File.Exists) skips any file removed after it was listed.
            foreach (string item in GetOldBackups().Where(File.Exists))
            {
                File.Delete(item);
            }
        }

        private static IEnumerable<string> GetOldBackups()
        {
            // Backups are sorted newest first and the first five are skipped. With seven archives,
            // the two oldest are returned for deletion.
            return from pair in GetBackups().OrderByDescending((KeyValuePair<DateTime, string> pair) => pair.Key).Skip(5)
                select pair.Value;
        }

        /// <summary>
        /// Deletes depth-first: files, then subfolders, then the folder itself. Non-recursive
        /// Directory.Delete needs an empty folder, so a file that failed to delete leaves its
        /// folder behind, and both failures are logged.
        /// </summary>
        private static void DeleteFolder(string path)
        {
            string[] files = Directory.GetFiles(path);
            string[] directories = Directory.GetDirectories(path);
            string[] array = files;
            foreach (string filePath in array)
            {
                try
                {
                    // Resetting attributes to Normal lets read-only files be deleted.
                    File.SetAttributes(filePath, FileAttributes.Normal);
                    File.Delete(filePath);
                }
                catch (Exception e2)
                {
                    Core.Instance.Loggers.Log(e2, bt.낒넍());
                }
            }

            array = directories;
            foreach (string obj in array)
            {
                DeleteFolder(obj);
            }

            try
            {
                DirectoryInfo directoryInfo = new DirectoryInfo(path);
                directoryInfo.Attributes &= ~FileAttributes.ReadOnly;
                Directory.Delete(path);
            }
            catch (Exception e3)
            {
                Core.Instance.Loggers.Log(e3, bt.낒넍());
            }
        }
    }
}
