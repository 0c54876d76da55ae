/*
 * Checks an update server for newer platform versions, downloads a chosen version's installer,
 * runs it to unpack the version into a versions folder, and restarts the platform through that
 * version's updater. The public calls are meant to run in order: CheckUpdates, then
 * UpdateToSpecificVersion, then ApplyUpdates, with State moving through the VersionManagerState
 * values and StateChanged reporting each change. CheckUpdates, UpdateToSpecificVersion and the
 * SelectedVersionType setter all return early while a check, download or extraction is running.
 * Init must run before any of these because it loads the version list, the update URL and the
 * executable name, and starts a background loop that calls CheckUpdates every thirty minutes.
 */
namespace TradingPlatform.PresentationLayer
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Net.Http;
    using System.Net.NetworkInformation;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Xml.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;

    /// <summary>
    /// Sequence of actions for update
    /// <see cref="CheckUpdates"/> 
    ///     <see cref="VersionManagerState.VersionIsUpToDate"/>
    ///     <see cref="VersionManagerState.NewVersionIsAvailable"/>
    /// 
    /// <see cref="UpdateToSpecificVersion"/>
    ///     <see cref="VersionManagerState.Downloading"/>
    ///     <see cref="VersionManagerState.Extracting"/>
    ///     <see cref="VersionManagerState.ReadyForUpdate"/>
    ///     
    /// <see cref="ApplyUpdates"/>
    ///     apply update to next run
    /// </summary>
    public sealed class UpdatesManager : IDisposable
    {
        /// <inheritdoc cref="SelectedVersionType"/>
        private VersionType selectedVersionType;

        /// <inheritdoc cref="State"/>
        private VersionManagerState state;

        /// <inheritdoc cref="StateChanged"/>
        private Action stateChanged;
        
        /// <inheritdoc cref="UserInformedAboutUpdate"/>
        private bool userInformedAboutUpdate;
        
        /// <inheritdoc cref="CurrentUpdateProcessVersion"/>
        private Version currentUpdateProcessVersion;

        /// <inheritdoc cref="DownloadProgressChanged"/>
        private Action<float> downloadProgressChanged;

        /// <summary>
        /// Versions RemoveOlderVersion keeps: it deletes every existing version folder that is not
        /// in this set, and Init seeds it with the running version.
        /// </summary>
        private HashSet<Version> versionsToDelete;

        /// <summary>
        /// Created by Init and used by GetFastestServers to time each candidate host; released in
        /// Dispose.
        /// </summary>
        private Ping _ping;
        /// <summary>
        /// Replaced only after a server answer has fully parsed, so a failed check keeps the
        /// previous list.
        /// </summary>
        private AppVersionsFileWrapper appVersions;
        
        /// <summary>
        /// URL for update from branding
        /// </summary>
        private string updateUrl;
        /// <summary>
        /// Installer file name built from the branding application ID; it names both the download
        /// URL path and the temp file in the updates folder.
        /// </summary>
        private string executableTermian;
        /// <summary>
        /// Set by CheckUpdates to true only when one server's XML loaded and parsed, and to false
        /// after any failure.
        /// </summary>
        private bool isCheckUpdateSuccess;

        /// <inheritdoc cref="SelectedVersionType"/>
        public VersionType SelectedVersionType
        {
            get => selectedVersionType;
            // Changing the channel re-evaluates State against the loaded list, so the UI can move
            // between up to date and update available without a new server check.
            set
            {
                if (selectedVersionType == value)
                    return;
                this.selectedVersionType = value;
                
                // While a check, download or extraction is running the new value is stored but
                // State is left alone, because that operation sets State itself when it finishes.
                if(State == VersionManagerState.CheckingForUpdates ||
                   State == VersionManagerState.Downloading ||
                   State == VersionManagerState.Extracting)                   
                    return;
                NewVersionIsAvailable();
            }
        }
        /// <summary>
        /// Chosen by process bitness, not operating system, so a 32-bit process on 64-bit Windows
        /// asks for the 32-bit build.
        /// </summary>
        private static string PlatformName =>
            Environment.Is64BitProcess ? Messages.PLATFORM_WIN64 : Messages.PLATFORM_WIN32;
        private static string VersionsFolder => Path.Combine(Const.EXECUTING_FOLDER, Messages.FOLDER_VERSIONS);

        /// <summary>
        /// Path for temp executable update file in temp folder
        /// </summary>
        private string UpdatesExePath => Path.Combine(FilesHelper.PathUpdatesFolder, this.executableTermian);
        
        /// <inheritdoc cref="VersionManagerState"/>
        public VersionManagerState State
        {
            get => state;
            // StateChanged fires only on a real change, so setting the same state twice raises no
            // event.
            private set
            {
                if (this.state == value)
                    return;
                this.state = value;
                this.stateChanged?.Invoke();
            }
        }

        /// <see cref="State"/>
        public event Action StateChanged
        {
            // Lock-free subscribe: combine with the current delegate and swap it in only if the
            // field still holds what was read; if another thread changed it meanwhile, retry with
            // the new value. Remove uses the same loop.
            add
            {
                Action initial;
                var assumed = this.stateChanged;
                do
                {
                    initial = assumed;
                    var computedValue = (Action) Delegate.Combine(initial, value);
                    assumed = Interlocked.CompareExchange(ref this.stateChanged, computedValue, initial);
                }
                while (ReferenceEquals(assumed, initial) is false);
            }
            remove
            {
                Action initial;
                var assumed = this.stateChanged;
                do
                {
                    initial = assumed;
                    var computedValue = (Action) Delegate.Remove(initial, value);
                    assumed = Interlocked.CompareExchange(ref this.stateChanged, computedValue, initial);
                }
                while (ReferenceEquals(assumed, initial) is false);
            }
        }

        /// <summary>
        /// <example>
        ///  <code>
        ///  state = <see cref="VersionManagerState.VersionIsUpToDate"/>. 
        ///  Informed about update = <see langword="false"/>.
        ///  Brochure is displayed in the form of: “Version is up to date”
        ///  </code> 
        ///  <code>
        ///  state = <see cref="VersionManagerState.NewVersionIsAvailable"/>. 
        ///  Informed about update = <see langword="false"/>.
        ///  Version download button is displayed.
        ///  Display info about “Update is available”
        ///  </code>
        ///  <code>
        ///  state = <see cref="VersionManagerState.Downloading"/>. 
        ///  Informed about update = any.
        ///  Show progress bar and disable “Version download” button
        ///  </code>        
        ///  <code>
        ///  state = <see cref="VersionManagerState.ReadyForUpdate"/>. 
        ///  Informed about update = <see langword="true"/>.
        ///  Show button “Apply”
        ///  </code>
        /// </example>
        /// 
        /// </summary>
        public bool UserInformedAboutUpdate
        {
            // Raises the same StateChanged event as State, so subscribers redraw on either change
            // without telling which one happened.
            set
            {
                if (this.userInformedAboutUpdate == value)
                    return;
                this.userInformedAboutUpdate = value;
                this.stateChanged?.Invoke();
            }
            get => userInformedAboutUpdate;
        }


        /// <summary>
        /// Current process of selected stable release version
        /// </summary>
        public Version CurrentUpdateProcessVersion
        {
            get => currentUpdateProcessVersion; 
            private set => currentUpdateProcessVersion = value;
        }

        /// <inheritdoc cref="AppVersionsFileWrapper.AllAllowedVersions"/>
        public IEnumerable<Version> AllAvailableVersions =>
            this.appVersions.AllAllowedVersions;

        /// <summary>
        /// Rollback targets: only versions lower than the running one. For example, with stable
        /// versions 1.1, 1.2 and 1.4 and current 1.3, Stable yields 1.1 and 1.2.
        /// </summary>
        public IEnumerable<Version> AvailableVersionsForSpecificUpdate =>
            (SelectedVersionType == VersionType.Stable
                ? this.appVersions.StableVersions
                : this.appVersions.AllAllowedVersions)
            .Where(v => v < Core.Instance.CurrentVersion);
        /// <summary>
        /// Can be null if the loaded list has no current entry for the selected channel.
        /// </summary>
        public Version LatestAvailableVersion =>
            (SelectedVersionType == VersionType.Stable ?
                this.appVersions.CurrentStable :
                this.appVersions.CurrentBeta);
        public string OutOfSupportCaption =>
            this.appVersions.OutOfSupportCaption;

        /// <returns><see langword="true"/> if we were able to load the versions file 
        /// and correctly parse the server answer</returns>
        public bool IsCheckUpdateSuccess { get => isCheckUpdateSuccess;
            private set => isCheckUpdateSuccess = value;
        }

        /// <summary>
        /// Event about download progress
        /// </summary>
        public event Action<float> DownloadProgressChanged
        {
            add
            {
                Action<float> initial;
                var assumed = this.downloadProgressChanged;
                do
                {
                    initial = assumed;
                    var computedValue = (Action<float>)Delegate.Combine(initial, value);
                    assumed = Interlocked.CompareExchange(ref this.downloadProgressChanged, computedValue, initial);
                }
                while (ReferenceEquals(assumed, initial) is false);
            }
            remove
            {
                Action<float> initial;
                var assumed = this.downloadProgressChanged;
                do
                {
                    initial = assumed;
                    var computedValue = (Action<float>)Delegate.Remove(initial, value);
                    assumed = Interlocked.CompareExchange(ref this.downloadProgressChanged, computedValue, initial);
                }
                while (ReferenceEquals(assumed, initial) is false);
            }
        }

        /// <summary>
        /// Only builds the object; Init must be called before the update methods are used.
        /// </summary>
        internal UpdatesManager()
        {
            // Before Init appVersions is null, so even when this setter runs on,
            // NewVersionIsAvailable returns without changing State.
            SelectedVersionType = VersionType.Stable;
            // Assigned to the field directly, so no StateChanged is raised during construction.
            this.state = VersionManagerState.VersionIsUpToDate;            
        }
        /// <summary>
        /// Order matters: old versions are removed before the version list is created, and branding
        /// values must be read before any download path is built.
        /// </summary>
        internal void Init()
        {
            // The running version is kept out of the cleanup so its own folder is never deleted.
            this.versionsToDelete = new () { Core.Instance.CurrentVersion };
            RemoveOlderVersion();
            this.appVersions = new AppVersionsFileWrapper();            
            this.CurrentUpdateProcessVersion = null;
            this.updateUrl = Application.Instance.BrandingInformation.UpdateUrl;
            this.executableTermian = Application.Instance.BrandingInformation.ApplicationID + ".exe";
            // авто - проверка сообщений на обновление
            _ = Task.Factory.StartNew(FastUpdateCheckerLoop, TaskCreationOptions.LongRunning);
            // Created after the background loop starts; the loop sleeps thirty minutes before its
            // first CheckUpdates, so GetFastestServers finds the ping ready.
            _ping = new Ping();
        }
        public void Dispose()
        {
            // Only the ping holds resources here; the background loop is not stopped.
            _ping?.Dispose();
        }

        /// <summary>
        /// Start update check
        /// </summary>
        public void CheckUpdates()
        {
            // Drops the call rather than queueing it when work is running; this guard is the only
            // thing preventing overlapping runs from the UI and the background loop.
            if (State == VersionManagerState.CheckingForUpdates ||
                State == VersionManagerState.Downloading ||
                State == VersionManagerState.Extracting)
                return;

            try
            {
                // Without a known current version nothing can be compared, so the state stays
                // unchanged.
                if (Core.Instance.CurrentVersion is null)
                    return;

                State = VersionManagerState.CheckingForUpdates;
                // Servers arrive ordered by ping time, and the first one that returns a parseable
                // version file wins.
                var urls = this.GetFastestServers();
                foreach(var url in urls)
                {
                    // Each server gets its own URL from its base, the fixed relative path, the
                    // platform name and the version file extension.
                    string xmlUrl = url + Messages.AUTOUPDATE_RELATIVE_PATH + PlatformName + Messages.VERSION_EXTENSION;
                    try
                    {
                        using var client = new HttpClient();
                        using var stream = client.GetStreamAsync(xmlUrl).Result;

                        var root = XElement.Load(stream);
                        // Parsed into a new wrapper so that a bad answer from one host cannot
                        // leave a half-filled version list in use.
                        var newAppVersions = new AppVersionsFileWrapper();
                        newAppVersions.FromXElement(root, new TradingPlatform.BusinessLayer.Serialization.DeserializationInfo());

                        // The answering server becomes the base for later downloads, so the
                        // installer comes from the same host as the list.
                        this.appVersions = newAppVersions;
                        NewVersionIsAvailable();

                        this.updateUrl = url;
                        this.IsCheckUpdateSuccess = true;
                        break;
                    }
                    catch(Exception ex)
                    {
                        // After a failed host the state drops back to up to date and the next host
                        // is tried; if every host fails, the check ends up to date with
                        // IsCheckUpdateSuccess false.
                        Core.Instance.Loggers.Log(ex);
                        State = VersionManagerState.VersionIsUpToDate;
                        this.IsCheckUpdateSuccess = false;
                    }
                }
            }
            catch (Exception ex)
            {
                // Reached if the server list cannot be built; the state is not reset here.
                Core.Instance.Loggers.Log(ex);
                this.IsCheckUpdateSuccess = false;
            }
        }
        /// <summary>
        /// Update to the given version (latest available by default)
        /// </summary>
        public void UpdateToSpecificVersion(Version version = null)
        {
            // Same busy guard as CheckUpdates, so a version cannot be chosen mid-download.
            if (State == VersionManagerState.CheckingForUpdates ||
                State == VersionManagerState.Downloading ||
                State == VersionManagerState.Extracting)
                return;

            // A null argument means the newest version of the selected channel.
            version ??= LatestAvailableVersion;
            // The target must be in the selected channel's list and must not be the running
            // version. Example: Stable with stable versions 1.2 and 1.3 and current 1.3, called
            // with null, targets 1.3, which is excluded, so nothing downloads.
            if (((SelectedVersionType == VersionType.Stable
                    ? this.appVersions.StableVersions 
                    : this.appVersions.AllAllowedVersions)
                .Except(new[] { Core.Instance.CurrentVersion })
                .Contains(version) is false))
                return;

            CurrentUpdateProcessVersion = version;
            Download();
        }
        /// <summary>
        /// Apply updates.
        /// This method can restart the platform:
        /// <br/>(If something goes wrong, the platform just closes.)
        /// </summary>
        public void ApplyUpdates()
        {
            try
            {
                // A remembered target version is required even when State is ReadyForUpdate, and
                // NewVersionIsAvailable can set ReadyForUpdate without setting one.
                if (CurrentUpdateProcessVersion is null)
                {
                    Core.Instance.Loggers.Log(Messages.UPDATE_VERSION_NOT_CHOSEN, LoggingLevel.System);
                    return;
                }

                // Restarts only after download and extraction have finished for the chosen
                // version.
                if (State != VersionManagerState.ReadyForUpdate)
                    return;

                RestartPlatform(CurrentUpdateProcessVersion);
            }
            catch(Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }


        /// <summary>
        /// Set new state to <see cref="State"/>
        /// </summary>
        private void NewVersionIsAvailable()
        {
            // Before Init and before the first parsed answer there is nothing to compare, so the
            // state is kept.
            if (this.appVersions == null)
                return;

            try
            {
                var latest = SelectedVersionType == VersionType.Stable ?
                    this.appVersions.CurrentStable : this.appVersions.CurrentBeta;

                // Version's != compares components, so any difference from the running version
                // counts as an update, including an older channel version.
                if (latest != Core.Instance.CurrentVersion)
                {
                    // If that version's folder is already unpacked, no download is needed and the
                    // state goes straight to ReadyForUpdate.
                    if (IsVersionExists(latest))
                    {
                        State = VersionManagerState.ReadyForUpdate;
                    }
                    else
                    {
                        State = VersionManagerState.NewVersionIsAvailable;
                    }
                    return;
                }
                State = VersionManagerState.VersionIsUpToDate;
            }
            catch(Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
        /// <summary>
        /// Download file to upgrade
        /// </summary>
        private void Download()
        {
            try
            {
                // Re-checked here because Download also guards itself, not just its caller.
                if (State == VersionManagerState.Downloading ||
                    State == VersionManagerState.Extracting)
                    return;
                State = VersionManagerState.Downloading;
                var url = updateUrl + $@"{Messages.AUTOUPDATE_RELATIVE_PATH}{PlatformName}{Messages.UPDATE_URL_PATH}" +
                   $"{CurrentUpdateProcessVersion.ToString(3)}{Messages.AUTOUPDATE_RELATIVE_PATH}{this.executableTermian}";
                // Prepares the temp path for the installer before the stream is opened.
                FilesHelper.CheckFilePath(UpdatesExePath);
                using var client = new HttpClient();
                using var responseStream = client.GetStreamAsync(url).Result;

                //Get file size from private field
                var totalFileSize = (ulong)responseStream.GetType().
                        GetField(Messages.FIELD_LENGTH, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
                        .GetValue(responseStream);
                using var otuputFileStream = File.Open(UpdatesExePath, FileMode.OpenOrCreate);
                byte[] buffer = new byte[32768];
                int readCount;
                int totalBytesRead = 0;
                while ((readCount = responseStream.Read(buffer, 0, buffer.Length)) > 0)
                {
                    otuputFileStream.Write(buffer, 0, readCount);
                    totalBytesRead += readCount;
                    // Progress is a fraction from 0 to 1: with 65536 total bytes and two
                    // 32768-byte reads, the events report 0.5 and then 1.0.
                    var downloadProgress = totalBytesRead / (float)totalFileSize;
                    this.downloadProgressChanged?.Invoke(downloadProgress);
                }
            }
            catch(Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
                Application.Instance.Notifications.ShowError(Messages.UPDATE_DOWNLOAD_ERROR);
                // A failed download returns to NewVersionIsAvailable so the user can retry, and
                // the partial installer is removed so it is never run.
                State = VersionManagerState.NewVersionIsAvailable;
                if (File.Exists(UpdatesExePath))
                    File.Delete(UpdatesExePath);
                return;
            }

            // Extraction starts only after the whole file is written, because the using scopes
            // above have closed both streams.
            State = VersionManagerState.Extracting;
            try
            {
                // ExtractExe throws on failure; an extraction error shows its own message,
                // anything else shows a generic one, and both return the state to
                // NewVersionIsAvailable.
                ExtractExe();
                State = VersionManagerState.ReadyForUpdate;
            }
            catch (UpdatesExtractionException ex)
            {
                Application.Instance.Notifications.ShowError(ex.Message + Messages.UPDATES_EXTRACTION_DESCRIPTION);
                State = VersionManagerState.NewVersionIsAvailable;
            }
            catch (Exception)
            {
                Application.Instance.Notifications.ShowError(Messages.UNEXPECTED_UPDATE_ERROR);
                State = VersionManagerState.NewVersionIsAvailable;
            }

        }
        /// <summary>
        /// Runs the downloaded exe file, which extracts the new version
        /// into the versions folder
        /// </summary>
        private void ExtractExe()
        {
            var dir = VersionsFolder;
            // The target folder uses the full Version.ToString(), unlike the three-component
            // download URL.
            var folderToProcess = Path.GetFullPath(Path.Combine(dir, $"{Messages.PLATFORM_VERSION_FOLDER}{CurrentUpdateProcessVersion}"));
            try
            {
                string copier = this.UpdatesExePath;
                // Any earlier copy of the same version is removed first, so the folder-exists
                // check after the run proves this run produced it.
                if (Directory.Exists(folderToProcess))
                {
                    DeleteRecursively(folderToProcess);
                }
                this.versionsToDelete.Add(CurrentUpdateProcessVersion);
                // Source path and output folder are passed to the installer as command-line
                // arguments.
                var source = Path.GetFullPath(dir + Messages.UPDATER_BUILD_RELATIVE_PATH);
                var args = $"{Messages.EXTRACT_PARAM}{source}{Messages.EXTRACT_OUTPUT_PARAM}{folderToProcess}{Messages.EXTRACT_PARAM_SUFFIX}";
                // запуск программа, распаковывающей обновление платформы
                var process = new Process
                {
                    StartInfo = new ProcessStartInfo
                    {
                        FileName = copier,
                        Arguments = args,
                    }
                };
                process.Start();
                process.WaitForExit();
                // Success needs both a zero exit code and the target folder to exist after the
                // installer has exited.
                if (process.ExitCode != 0 || !Directory.Exists(folderToProcess))
                {
                    throw new UpdatesExtractionException(Messages.UPDATE_COULD_NOT_EXTRACT);
                }
              
            }
            catch (Exception ex)
            {
                // A partly unpacked folder is removed so NewVersionIsAvailable will not treat this
                // version as ready, then the exception is rethrown for Download to report.
                if (Directory.Exists(folderToProcess))
                {
                    DeleteRecursively(folderToProcess);
                }
                Core.Instance.Loggers.Log(ex);
                throw;
            }
            finally
            {
                try
                {
                    // The installer is deleted whether extraction worked or not; a failed delete
                    // is only logged so it cannot hide the real result.
                    File.Delete(UpdatesExePath);
                }
                catch(Exception ex)
                {
                    Core.Instance.Loggers.Log(Messages.UPDATES_UNABLE_TO_REMOVE_START_FILE + ex.Message, LoggingLevel.Error);
                }
            }
        }
       
        /// <summary>
        /// Создаёт ярлыки на обновляющий загрузчик распакованной версии
        /// и перезапускает платформу через него
        /// </summary>
        private static void RestartPlatform(Version version)
        {
            try
            {                
                // Nothing to restart into without a version; ApplyUpdates already checks this
                // before calling.
                if (version is null)
                    return;

                // The updater inside the unpacked version folder is what the restart launches; the
                // shortcut to it is created in the platform folder.
                var versionFolder = Path.GetFullPath(Path.Combine(Const.EXECUTING_FOLDER,
                    Messages.PLATFORM_FOLDER, Messages.FOLDER_BUILD, $"{Messages.PLATFORM_VERSION_FOLDER}{version}"));
                var startUpdateExecutable = Path.Combine(versionFolder, Messages.UPDATER_STARTUP);
                var platformFolder = Path.GetFullPath(Path.Combine(Const.EXECUTING_FOLDER, Messages.PLATFORM_FOLDER));
                string shortcutPath = Application.Instance.CreateRelativeShortcut(platformFolder,
                    Messages.AUTOUPDATE_EXE_FILE_DIAGNOSTICS, Messages.UPDATER_SHORTCUT_DESCRIPTION + $"{version} {Messages.PLATFORM_STARTUP}",
                   startUpdateExecutable);

                // A missing folder is logged as critical but the restart still goes ahead.
                if (!Directory.Exists(versionFolder))
                {
                    Core.Instance.Loggers.Log(Messages.UPDATES_VERSION_FOLDER_NOT_FOUND + versionFolder, LoggingLevel.Critical);
                }
                // The desktop shortcut, named after the branding application name, is pointed at
                // the new version's updater so later launches start the new version.
                var shortcutName = Application.Instance.BrandingInformation.ApplicationName + ".lnk";
                string desktopPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), shortcutName);
                // ярлык платформы на рабочем столе
                Application.Instance.CreateShortcut(Path.Combine(versionFolder, Messages.PLATFORM_STARTUP), desktopPath,
                    startUpdateExecutable, Messages.PATH_PARAM);

                // в это же папке лежит обновляющий загрузчик
                // так что нет смысла что-то делать со структурой файлов
                // новой платформы, достаточно его перезапустить
                // обновление сделается само
                Application.Instance.SendCommand(
                new ApplicationCommandCloseControlCenter()
                {
                    CloseWithoutConfirmation = true,
                    RestartAfterClose = true,
                    ProcessName = shortcutPath,
                    ProcessFolder = platformFolder,
                });
            }
            catch(Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }


        private IEnumerable<string> GetFastestServers()
        {
            // Candidate hosts are the branding URL's host plus fixed subdomain variants of it, all
            // keeping the same scheme, port and path.
            var uriBuilder = new UriBuilder(Application.Instance.BrandingInformation.UpdateUrl);

            var urlsToCheck = new string[]
            {
                uriBuilder.Host,
                "dev." + uriBuilder.Host,
                "test." + uriBuilder.Host,
                "sigmagateway." + uriBuilder.Host
            };

            var hostTimes = new Dictionary<string, long>();

            // Проверяем ping для каждого хоста
            foreach (var host in urlsToCheck)
            {
                // Hosts that fail or time out keep long.MaxValue and sort after every host that
                // answered, but are still returned so they can be tried last.
                hostTimes[host] = long.MaxValue; // по умолчанию недоступен
                try
                {
                    // Each ping waits at most 1000 ms, so with four unreachable hosts this call
                    // blocks for about four seconds.
                    var reply = _ping.Send(host, 1000); // таймаут 1 сек
                    if (reply.Status == IPStatus.Success)
                    {
                        hostTimes[host] = reply.RoundtripTime;
                    }
                }
                catch(Exception ex) 
                { 
                    Core.Instance.Loggers.Log(ex); 
                }
            }
            
            // Сортируем по времени ответа
            return hostTimes
                .OrderBy(kvp => kvp.Value)
                .Select(kvp =>
                {
                    // The Select is lazy and reuses one UriBuilder, changing its host before each
                    // ToString; each URL is built only as CheckUpdates reaches it.
                    uriBuilder.Host = kvp.Key;
                    return uriBuilder.ToString();
                });
        }
        private void RemoveOlderVersion()
        {
            try
            {
                Core.Instance.Loggers.Log(Messages.REMOVING_OLD_VERSIONS, LoggingLevel.System);
                // Every version folder on disk except those in the set is deleted. For example,
                // with folders for 1.1, 1.2 and 1.3 and a running version of 1.3, folders 1.1 and
                // 1.2 go; 1.2 and 1.2.0 count as different versions.
                var versionsWithoutNeedToDelete = GetExistVersions().Except(this.versionsToDelete).ToArray();

                Core.Instance.Loggers.Log($"{Messages.FOUND_OLD_VERSIONS}{versionsWithoutNeedToDelete.Length}{Messages.FOUND_OLD_VERSIONS_SUFFIX}", LoggingLevel.System);
                // A failure on one folder is logged and the loop moves on to the next folder.
                foreach (var version in versionsWithoutNeedToDelete)
                {
                    try
                    {
                        Core.Instance.Loggers.Log($"{Messages.ENUMERATING_VERSIONS}{version}{Messages.ENUMERATING_VERSIONS_DELETING}", LoggingLevel.System);
                        var folderPath = Path.Combine(VersionsFolder, $"{Messages.PLATFORM_VERSION_FOLDER}{version}");
                        if (Directory.Exists(folderPath))
                        {
                            DeleteRecursively(folderPath);

                        }
                        Core.Instance.Loggers.Log($"{Messages.ENUMERATING_VERSIONS}{version}{Messages.ENUMERATING_VERSIONS_DELETE_SUCCESS}", LoggingLevel.System);
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex);
                    }

                }
                Core.Instance.Loggers.Log(Messages.REMOVING_OLD_VERSIONS_SUCCESS, LoggingLevel.System);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
        private static IEnumerable<Version> GetExistVersions()
        {
            // Lazy: folders are listed and parsed when RemoveOlderVersion enumerates them, inside
            // its try.
            return Directory.GetDirectories(VersionsFolder).Select(dir =>
            {
                var folderName = Path.GetFileName(dir);
                // The first character of each folder name is dropped and the rest parsed as a
                // version; a folder whose rest is not a version throws, and that stops the whole
                // cleanup.
                return new Version(folderName[1..]);
            });
        }
        /// <summary>
        /// Check user has version to update
        /// </summary>
        /// <param name="version">Checked version</param>
        private static bool IsVersionExists(Version version)
        {
            // A null version, as from a list with no current entry, counts as not installed.
            if (version is not null)
            {
                var dir = VersionsFolder;
                var folderPath = Path.Combine(dir, $"{Messages.PLATFORM_VERSION_FOLDER}{version}");
                return Directory.Exists(folderPath);
            }
            return false;
        }
        private static void DeleteRecursively(string folderPath)
        {
            // Files are cleared of attributes such as read-only first so File.Delete does not
            // refuse them.
            var filesInFolder = Directory.GetFiles(folderPath);

            foreach (var file in filesInFolder)
            {
                File.SetAttributes(file, FileAttributes.Normal);
                File.Delete(file);
            }
            foreach (var dir in Directory.GetDirectories(folderPath))
            {
                DeleteRecursively(dir);
            }
            // Children are deleted depth-first, so the non-recursive Directory.Delete only meets
            // empty folders.
            Directory.Delete(folderPath, false);
        }

        /// <summary>
        /// Busy loop for automatically checks updates
        /// </summary>
        private void FastUpdateCheckerLoop()
        {
            // Runs for the life of the process on the dedicated thread started in Init; the loop
            // has no exit condition.
            while (true)
            {
                // The first automatic check comes thirty minutes after Init, not at startup.
                Thread.Sleep(TimeSpan.FromMinutes(30));
                CheckUpdates();
            }
        }
    }
}
