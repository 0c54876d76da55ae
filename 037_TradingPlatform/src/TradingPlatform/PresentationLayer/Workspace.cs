/*
 * A workspace is a container of plugins saved as a .wrk2 file, by default in the workspaces folder
 * under its name. State decides whether the parameterless Save writes anything. Load sets State to
 * Initialized, and Delete and Dispose set it back to NotInitialized. Renaming saves under the new
 * name and removes the old file. Activate and Deactivate show or hide the plugin windows on the
 * dispatcher. Plugins remove themselves from the list through BeforeDispose. When
 * NeedReinitializeID is set, loading swaps stored plugin IDs for new GUIDs and passes the map to
 * each created plugin.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using System.IO;
using TradingPlatform.PresentationLayer.MessageLogPlugin;
using TradingPlatform.PresentationLayer.Helpers;
using TradingPlatform.PresentationLayer.Plugins.MainMenuPlugin;
using TradingPlatform.PresentationLayer.PositionsPlugin;

namespace TradingPlatform.PresentationLayer
{
    /// <summary>
    /// This class descripts a workspace element of TradingApplication
    /// </summary>
    public class Workspace : PluginContainer, ILocalizable, IRenamable, IThemeChanged, IWorkspace
    {
        #region Fields

        private bool isActive;
        private string wrkName;
        private string id;
        private bool locked;
        private string fileName;

        /// <summary>
        /// it is <see langword="true"/> if the item was initialized (i.e. corresponding plugins were created)
        /// </summary>
        public bool IsActive
        {
            get { return isActive; }
            private set { isActive = value; }
        }

        /// <summary>
        /// The name of workspace
        /// </summary>
		public string Name 
        { 
            get { return wrkName; }
            set 
            {
                // After Save, fileName holds a full path. Path.Combine returns a rooted second
                // argument unchanged, so the old path is used as stored. If State is
                // NotInitialized, Save changes nothing, the two names are equal and no file is
                // deleted.
                var oldFileName = fileName;
                wrkName = value;
                Save();
                // The names are compared ignoring case, so a rename that only changes letter case
                // never deletes the file that was just written.
                if (!string.IsNullOrEmpty(oldFileName) && !string.Equals(oldFileName, fileName, StringComparison.OrdinalIgnoreCase))
                {
                    var oldPath = Path.Combine(FilesHelper.PathWorkspacesFolder, oldFileName);
                    if (File.Exists(oldPath))
                        File.Delete(oldPath);
                }
            }
        }
        /// <summary>
        /// The unique identifier
        /// </summary>
        public string Id
        {
            get { return id; }
            private set { id = value; }
        }

        /// <summary>
        /// indicates whether the plugins of the workspace are locked
        /// </summary>
        public bool Locked
        {
            get 
            {
                return locked;
            }
            set 
            { 
                locked = value;
                // Applies to the plugins present at this moment. Plugins added later are not
                // updated here.
                foreach (var plugin in plugins)
                {
                    plugin.Locked = locked;
                }
            }
        }

        /// <summary>
        /// Workspace FileName
        /// </summary>
		public string FileName
		{
			get
			{
                return fileName;
			}
		}

        /// <summary>
        /// Template extract or uninitialized
        /// </summary>
        internal WorkspaceState State { get; private set; }

        public bool NeedReinitializeID { get; set; }

        #endregion

        #region Constructors

        public Workspace(string name, WorkspaceState workspaceState = WorkspaceState.NotInitialized)
            : base()
        {
            // Each instance gets a new ID. It is never read back from the saved file.
            Id = Guid.NewGuid().ToString();
            wrkName = name;
            State = workspaceState;
        }

        #endregion

        #region Methods
        public bool IsNameAllowed(string s, ref string error)
        {
            // Checks run in order: empty, then invalid file-name characters, then a duplicate
            // name. Only the first failure is reported.
            if (string.IsNullOrWhiteSpace(s))
            {
                error = loc.key(LoadSaveTemplateRes.NameTemplateCannotBeEmpty);
                return false;
            }

            var invalidFileNameChars = Path.GetInvalidFileNameChars();
            if (s.IndexOfAny(invalidFileNameChars) != -1)
            {
                var invalidCharsList = string.Empty;
                var invalidCharsMessageList = string.Empty;
                // Printable invalid characters are listed as they are, and whitespace or control
                // characters by their code. Example: '<', '>' and code 1 give "<,>," plus " #1,".
                // Trimming leaves "#1", so the message shows "<,>,#1".
                foreach (var invalidFileNameChar in invalidFileNameChars)
                {
                    if (char.IsWhiteSpace(invalidFileNameChar) || char.IsControl(invalidFileNameChar))
                    {
                        invalidCharsMessageList += $" #{(int)invalidFileNameChar},";
                    }
                    else
                    {
                        invalidCharsList += $"{invalidFileNameChar},";
                    }
                }
                invalidCharsMessageList = invalidCharsMessageList.Trim();
                invalidCharsMessageList = invalidCharsMessageList.Trim(',');
                invalidCharsList += invalidCharsMessageList;
                error = string.Format(loc._(LoadSaveTemplateRes.FileNameIncludesInvalidChars), invalidCharsList);
                return false;
            }

            // Keeping the current name is allowed. Names are compared case-sensitively.
            if (Name != s && Application.Instance.Workspaces.Any(w => w.Name == s))
            {
                error = loc.key(LoadSaveTemplateRes.WorkspaceNameIsAlreadyExists);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Unlike IsNameAllowed, this also matches this workspace's own name.
        /// </summary>
        public Predicate<string> NameIsAlreadyExists => workspaceName => Application.Instance.Workspaces.Any(w => w.Name == workspaceName);

        public void Localize()
        {
            // Works on a copy, so a plugin that is disposed and removed during the call does not
            // break the loop.
            foreach (var plugin in new List<IPlugin>(plugins))
            {
                plugin.Localize();
            }
        }

        internal void Activate()
        {
            // we should run Show for all plugins in the wws even if they are not active
            // because otherwise it's possible that the some plugins won't be showed as they are treated like invisible
            // because they are located not on the primary screen (possibly in these cases Show() is not called properly if their owner is not visible)
            // otherwise if the child is located on the same screen as the owner this issue doesn't appear

            IsActive = true;
            // Takes the list before queueing, so the windows shown are the plugins present when
            // Activate was called.
            var tmp = plugins.ToArray();
            Application.Instance.Dispatcher.InvokeAsync(() =>
            {
                foreach (var plugin in tmp)
                {
                    plugin.Window.Show();
                }
                return (IPlugin)null;
            });            
        }

        internal void Deactivate()
        {
            IsActive = false;
            Application.Instance.Dispatcher.InvokeAsync(() =>
            {
                // Reads the live list when the queued work runs, not when Deactivate is called.
                foreach (var plugin in plugins)
                {
                    plugin.Window.Hide();
                }
                return (IPlugin)null;
            });
        }

        /// <summary>
        /// Save the Wrk
        /// </summary>
        public void Save()
        {
            if (State == WorkspaceState.NotInitialized)
            {
                return;
            }

            // The file name comes from Name, and fileName is set before writing, so the Name
            // setter can compare old and new paths.
            var fileName = Name + ".wrk2";
            var path = Path.Combine(FilesHelper.PathWorkspacesFolder, fileName);
            this.fileName = path;
            Save(path);
        }

        public string SaveAs(string folderPath, string name)
        {
            // Returns without writing only when all three conditions hold. It never changes
            // fileName or State.
            if (State == WorkspaceState.NotInitialized && string.IsNullOrEmpty(folderPath) && string.IsNullOrEmpty(name))
                return string.Empty;

            var path = Path.Combine(folderPath, name + ".wrk2");
            Save(path);
            return path;
        }

        /// <summary>
        /// Load workspace
        /// </summary>
        /// <param name="wrkName">File path</param>
        /// <param name="loadOnlyMetaInfo">Load only workspace settings</param>
		public override void Load(string wrkName, bool fitWrkToUserScreen = false, bool loadOnlyMetaInfo = false)
		{
            base.Load(wrkName, fitWrkToUserScreen, loadOnlyMetaInfo);
            // Sets the field directly, so the Name setter's save and old-file deletion do not run.
            // Example: ".../Main.wrk2" gives "Main".
            this.wrkName = Path.GetFileNameWithoutExtension(wrkName);
            fileName = wrkName;
            // A meta-only load leaves State unchanged, so a later Save may still be skipped.
            if (!loadOnlyMetaInfo)
                State = WorkspaceState.Initialized;
        }

        protected override void SaveMetaInfo(List<SettingItem> settings)
        {
            base.SaveMetaInfo(settings);
            settings.Add(new SettingItemBoolean(NamesRes.IsActive, IsActive));

            settings.Add(new SettingItemBoolean(NamesRes.ChildPluginsLocked, Locked));
        }

        protected override void LoadMetaInfo(List<SettingItem> settings)
        {
            base.LoadMetaInfo(settings);
            var isActiveSetting = settings.GetItemByName(NamesRes.IsActive);
            // A missing key leaves the current value. Setting Locked also locks or unlocks
            // whatever plugins are already in the list.
            if (isActiveSetting != null)
                IsActive = (bool)isActiveSetting.Value;

            var plugInLockedSetting = settings.GetItemByName(NamesRes.ChildPluginsLocked);
            if (plugInLockedSetting != null)
                Locked = (bool)plugInLockedSetting.Value;
        }

        internal void Delete()
        {
            if (string.IsNullOrEmpty(fileName))
                return;

            try
            {
                if (File.Exists(fileName))
                    File.Delete(fileName);
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }

            // State is reset even if deleting the file failed, so later calls to Save() write
            // nothing. fileName is kept.
            State = WorkspaceState.NotInitialized;
        }

        internal override void AddPlugin(IPlugin plugin)
        {
            base.AddPlugin(plugin);
            // Pairs with plugin_OnBeforeDispose, so a disposed plugin drops out of the list by
            // itself.
            plugin.BeforeDispose += plugin_OnBeforeDispose;
        }

        private void plugin_OnBeforeDispose(Plugin plugin)
        {          
            if (plugin == null)
                return;
            plugin.BeforeDispose -= plugin_OnBeforeDispose;
            plugins.Remove(plugin);
        }

        internal void OnAsyncTimer()
        {
            try
            {
                // The outer catch only covers copying the list. Each plugin has its own catch, so
                // one failure does not stop the rest.
                foreach (var plugin in new List<IPlugin>(plugins))
                {
                    try
                    {
                        plugin.OnAsyncTimer();
                    }
                    catch (Exception e)
                    {
                        Core.Instance.Loggers.Log(e);
                    }
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        internal void UpdateSettings()
        {
            try
            {
                foreach (var plugin in plugins)
                {
                    try
                    {
                        plugin.UpdateSettings();
                    }
                    catch (Exception e)
                    {
                        Core.Instance.Loggers.Log(e);
                    }
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        public override void Dispose()
        {
            if (plugins != null)
            {
                // Handlers are removed first, so disposing a plugin does not also remove it
                // through plugin_OnBeforeDispose. The list is cleared in one step afterwards.
                var values = plugins.ToArray();
                foreach (var plugin in values)
                {
                    plugin.BeforeDispose -= plugin_OnBeforeDispose;
                }

                // Plugins in ChildMode are detached and dropped but not disposed here.
                foreach (var plugin in values.Where(p => !p.ChildMode))
                {
                    plugin.Dispose();
                }

                plugins.Clear();
                // After this, plugins is null. Unload assigns a new empty list so the workspace
                // can be filled again.
                plugins = null;
            }

            base.Dispose();
            State = WorkspaceState.NotInitialized;
        }

        public void OnThemeChanged()
        {
            foreach (var plugin in new List<IPlugin>(plugins))
            {
                plugin.OnThemeChanged();
            }
        }

        public void Unload()
        {
            Dispose();
            plugins = new List<IPlugin>();
        }

        #endregion

        #region PreprocessPluginSettings

        /// <summary>
        /// Separate from Template's map. It is filled only when NeedReinitializeID is true.
        /// </summary>
        private Dictionary<string, string> guidMaps = new Dictionary<string, string>();
        protected override void PreprocessPluginSettings(List<SettingItem> pluginSetings)
        {
            base.PreprocessPluginSettings(pluginSetings);

            // Every plugin's ID entry is replaced without choosing a plugin to center. Entries
            // that fail to read are logged and skipped.
            if (NeedReinitializeID)
            {
                foreach (var setting in pluginSetings)
                {
                    try
                    {
                        var id = setting.Name;
                        foreach (var pluginSettingItem in setting.Value as List<SettingItem>)
                        {
                            if (pluginSettingItem.Name == NamesRes.Id)
                            {
                                var value = Guid.NewGuid().ToString("N");
                                guidMaps[(string)pluginSettingItem.Value] = value;
                                pluginSettingItem.Value = value;
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        Core.Instance.Loggers.Log(e, "Error reading plugin setting. The plugin might be corrupted.");
                    }
                }
            }
        }

        protected override void FillCreatePluginInitialInfo(CreatePluginInitialInfo info)
        {
            base.FillCreatePluginInitialInfo(info);
            // The map is passed only in reinitialize mode. Otherwise plugins keep their stored IDs
            // and get no map.
            if (NeedReinitializeID && info != null)
                info.GuidMaps = guidMaps;
        }

        #endregion
    }
}
