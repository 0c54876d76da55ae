/*
 * Saves the loaded plugins to a workspace XML file and rebuilds them from one. Save records the
 * main window bounds, then each plugin's window geometry, ID and custom settings under a
 * workspace-items group. Load reads that file back, can rescale each window to the current screen,
 * and creates each plugin through Application.Instance.CreatePlugin. Virtual hooks let subclasses
 * add meta info, filter or preprocess settings, and adjust creation info. Errors in every public
 * operation are logged rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer
{
    /// <summary>
    /// Container for plugins
    /// </summary>
    public class PluginContainer : IDisposable
    {
        /// <summary>
        /// Coordinate (both X and Y) to set into child window
        /// </summary>
        public const int CHILD_MODE_COORDINATE = -10_000;

        /// <summary>
        /// Holds all loaded plugins
        /// </summary>
        protected List<IPlugin> plugins;

        /// <summary>
        /// Loaded plugins
        /// </summary>
        public IPlugin[] Plugins => plugins.ToArray();

        /// <summary>
        /// Default constructor.
        /// </summary>
        public PluginContainer() => plugins = new List<IPlugin>();

        /// <summary>
        /// Fires after plugin is loaded and added into container
        /// </summary>
        /// <param name="plugin">Loaded plugin</param>
        internal virtual void AddPlugin(IPlugin plugin)
        {
            // Appends with no duplicate check. Plugins returns a fresh array each call, so callers
            // get a snapshot that later adds or reorders do not affect.
            plugins.Add(plugin);
        }

        /// <summary>
        /// Save plugin container to file
        /// </summary>
        /// <param name="filePath">Path to file</param>
        /// <param name="withAccount">Is account of plugin saved</param>
        /// <param name="withSymbol">Is symbol of plugin saved</param>
        public void Save(string filePath, bool withAccount = true, bool withSymbol = true)
        {
            // Any exception is logged and not rethrown, so the caller cannot tell whether the file
            // was written.
            try
            {
                List<SettingItem> workspaceItemsList = new List<SettingItem> ();
                // Runs first, so any items a subclass adds come before the window bounds and the
                // workspace-items group. The base version adds nothing.
                SaveMetaInfo(workspaceItemsList);

                // saving window size and position
                Rectangle activeWindowBound = Application.Instance.SettingsManager.ActiveWindowBound;

                // since control center occupy vertecal space we should cut it's height to prevent additional shift on used at re-loading workspace space
                activeWindowBound.Y += Application.Instance.ControlCenter.DefaultSize.Height;
                // The same control-center adjustment is applied to the current screen during
                // loading, so the scaling ratios compare like with like. Example: a bound with Y 0
                // and height 1080, and a control center 40 high, is stored as Y 40 and height
                // 1040.
                activeWindowBound.Height -= Application.Instance.ControlCenter.DefaultSize.Height;

                // These four top-level entries are read back by Load only when fitWrkToUserScreen
                // is set. They become the original bounds used for rescaling.
                workspaceItemsList.Add(new SettingItemInteger(Entries.WIDTH.GetValue(), activeWindowBound.Width));
                workspaceItemsList.Add(new SettingItemInteger(Entries.HEIGHT.GetValue(), activeWindowBound.Height));
                workspaceItemsList.Add(new SettingItemInteger(Entries.LEFT.GetValue(), activeWindowBound.X));
                workspaceItemsList.Add(new SettingItemInteger(Entries.TOP.GetValue(), activeWindowBound.Y));

                var pluginsSettingsList = new List<SettingItem>();

                // Moving connector and order book plugins to the end of collection, so they are saved after all other plugins
                List<IPlugin> connectorPlugins = plugins.FindAll(x => x.PluginInfo.Name == "CONNECTOR");
                // FindAll keeps list order, so plugins within each group stay in their relative
                // order.
                List<IPlugin> orderbookPlugins = plugins.FindAll(x => x.PluginInfo.Name == "Orderbook");
                plugins.RemoveAll(e => e.PluginInfo.Name == "CONNECTOR");
                // This reorders the plugins field itself, not a copy. After Save, Plugins reports
                // the new order: other plugins first, then order books, then connectors last.
                plugins.RemoveAll(e => e.PluginInfo.Name == "Orderbook");
                plugins.AddRange(orderbookPlugins);
                plugins.AddRange(connectorPlugins);

                foreach (var pInfo in plugins)
                {
                    var pluginInfoList = new List<SettingItem>();

                    // Window properties are read on the dispatcher thread. Invoke waits for the
                    // lambda to finish, so pluginInfoList already holds the geometry group when
                    // the loop continues.
                    Application.Instance.Dispatcher.Invoke(() =>
                    {
                        Rectangle bound = pInfo.Window.RestoreBoundsNative;
                        // While minimized, the live Bounds do not describe a usable window, so the
                        // restore bounds are stored in both places.
                        Rectangle boundForSerialization = pInfo.Window.WindowState == NativeWindowState.Minimized ? bound : pInfo.Window.Bounds;
                        NativeWindowState windowState = pInfo.Window.WindowState;
                        // Child-mode plugins get the sentinel location and Normal state. During
                        // loading, a Left or Top equal to the sentinel is not shifted when
                        // rescaling.
                        if (pInfo.ChildMode)
                        {
                            bound.Location = new Point(CHILD_MODE_COORDINATE, CHILD_MODE_COORDINATE);
                            boundForSerialization.Location = new Point(CHILD_MODE_COORDINATE, CHILD_MODE_COORDINATE);
                            windowState = NativeWindowState.Normal;
                        }

                        // The group is named "Height" and its keys are literals. Load matches
                        // exactly these strings, so both sides must change together.
                        pluginInfoList.Add(new SettingItemGroup("Height", new List<SettingItem>
                        {
                            new SettingItemInteger("Width", boundForSerialization.Width),
                            new SettingItemInteger("Height", boundForSerialization.Height),
                            new SettingItemInteger("Left", boundForSerialization.X),
                            new SettingItemInteger("Top", boundForSerialization.Y),
                            new SettingItemInteger(Entries.RESTORE_WIDTH.GetValue(), bound.Width),
                            new SettingItemInteger(Entries.RESTORE_HEIGHT.GetValue(), bound.Height),
                            new SettingItemInteger(Entries.RESTORE_LEFT.GetValue(), bound.X),
                            new SettingItemInteger(Entries.RESTORE_TOP.GetValue(), bound.Y),
                            new SettingItemInteger(Entries.WINDOW_STATE.GetValue(), (int)windowState)
                        }));
                    });

                    // Load matches the ID and custom-settings groups by the literals
                    // "SerializedItemID" and "CustomSettings". These Entries values must therefore
                    // produce those names.
                    pluginInfoList.Add(new SettingItemString(Entries.SERIALIZED_ITEM_ID.GetValue(), pInfo.ID));

                    // innerNotesForSerialization
                    var ICustomizable = pInfo as ICustomizable;
                    if (ICustomizable != null)
                    {
                        var innerNotesForSerialization = new List<SettingItem>();
                        // Goes through the overridable filter. The base filter passes the settings
                        // list through unchanged.
                        innerNotesForSerialization.AddRange(FilterPluginSettingsBeforeSavingIntoTemplate(pInfo, ICustomizable.Settings));
                        pluginInfoList.Add(new SettingItemGroup(Entries.CUSTOM_SETTINGS.GetValue(), innerNotesForSerialization));
                    }

                    // Runs on the finished per-plugin list, after the geometry, ID and
                    // custom-settings entries have been added.
                    if (!withAccount)
                        Plugin.ClearAccounts(pluginInfoList);

                    if (!withSymbol)
                        Plugin.ClearSymbols(pluginInfoList);

                    // The group name is the plugin's Name. On loading, this name selects the
                    // PluginInfo to create, with the Terminal variants mapped to one name.
                    pluginsSettingsList.Add(new SettingItemGroup(pInfo.Name, pluginInfoList));
                }

                workspaceItemsList.Add(new SettingItemGroup(Entries.WORKSPACE_ITEMS.GetValue(), pluginsSettingsList));

                // The whole file is written in one call from the collected list.
                Serializer.SerializeXML(filePath, 
                    new List<IXElementSerialization>(workspaceItemsList));
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, Entries.ERROR_DURING_SAVING_PLUGINS_CONTAINER_TO_FILE.GetValue(), LoggingLevel.Error);
            }
        }
        /// <summary>
        /// Filters settings before saving into the template
        /// </summary>
        /// <param name="customizablePlugin">ICustomizable plugin for the settings</param>
        /// <param name="settings">Raw ICustomizable settings</param>
        /// <returns>Settings that should be saved</returns>
        protected virtual IList<SettingItem> FilterPluginSettingsBeforeSavingIntoTemplate(IPlugin customizablePlugin, IList<SettingItem> settings)
        {
            // Default keeps every setting. Overrides may drop entries, and whatever they return is
            // what gets saved.
            return settings;
        }

        /// <summary>
        /// Save additional info to plugin container file
        /// </summary>
        protected virtual void SaveMetaInfo(List<SettingItem> settings)
        {

        }
        /// <summary>
        /// Load plugins from file
        /// </summary>
        /// <param name="wrkName">Workspace name with extension</param>
        public virtual void Load(string wrkName, bool fitWrkToUserScreen = false, bool loadOnlyMetaInfo = false)
        {
            // DeserializeXML fills this by ref; nothing else here reads it.
            double version = default;
            try
            {
                // The "{" and "}" prefixes pair the start and end timestamps. The end line is
                // skipped when the file is missing, because that return leaves the method early.
                Core.Instance.Loggers.Log("{Loading workspace: " + wrkName + ", May take some time, Please wait...", LoggingLevel.TimeStamp);
                string p = Path.Combine(FilesHelper.PathWorkspacesFolder, wrkName);
                // A missing workspace file returns silently, with no error logged.
                if (!File.Exists(p))
                    return;

                var glRule = Serializer.DeserializeXML(p, ref version, GUISettingsItemsFabric.DesserrializationFabric).ConvertAll(x => (SettingItem)x);
                // Only the meta-info hook runs here; no plugins are created.
                if (loadOnlyMetaInfo)
                {
                    LoadMetaInfo(glRule);
                    return;
                }

                // Stays all zero unless fitWrkToUserScreen is set. That is harmless, because the
                // ratios built from it are only applied inside the fitting branch.
                Rectangle activeWindowBounds = default;
                if (fitWrkToUserScreen)
                {
                    SettingItem item;
                    item = glRule.GetItemByName(Entries.WIDTH.GetValue());
                    if (item != null)
                        activeWindowBounds.Width = (int)item.Value;

                    item = glRule.GetItemByName(Entries.HEIGHT.GetValue());
                    if (item != null)
                        activeWindowBounds.Height = (int)item.Value;

                    item = glRule.GetItemByName(Entries.LEFT.GetValue());
                    if (item != null)
                        activeWindowBounds.X = (int)item.Value;

                    item = glRule.GetItemByName(Entries.TOP.GetValue());
                    if (item != null)
                        activeWindowBounds.Y = (int)item.Value;

                    // A missing or zero width or height falls back to the current active bound.
                    // That bound is not reduced by the control center, so the ratios become 1 for
                    // width and, for example, 1040/1080 for height when the screen is 1080 high
                    // and the control center is 40.
                    if (activeWindowBounds.Width == 0 || activeWindowBounds.Height == 0)
                        activeWindowBounds = Application.Instance.SettingsManager.ActiveWindowBound;
                }

                // This local shadows the plugins field. If the group is absent, it is null, and
                // the count below throws; the catch logs the error and LoadMetaInfo is skipped.
                var plugins = glRule.GetItemByName(Entries.WORKSPACE_ITEMS.GetValue()) as SettingItemGroup;
                Core.Instance.Loggers.Log("{Because the number of plugins " + ((List<SettingItem>)plugins.Value).Count + ", Loading process may take some time. Thank you for patience, Please wait...", LoggingLevel.TimeStamp);

                // reworking layout for inner plugins
                PreprocessPluginSettings(plugins.Value as List<SettingItem>);
                // Each saved plugin is loaded on its own. LoadPluginSettings catches its own
                // exceptions, so one bad entry does not stop the rest.
                foreach (var pl in plugins.Value as List<SettingItem>)
                    LoadPluginSettings(pl, fitWrkToUserScreen, activeWindowBounds);

                // Meta info is applied after all plugins have been created.
                LoadMetaInfo(glRule);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex,
                    Entries.ERROR_DURING_PLUGINS_LOADING.GetValue(),
                    LoggingLevel.Error);
            }
            Core.Instance.Loggers.Log("}Loading workspace: " + wrkName + " DONE", LoggingLevel.TimeStamp);
        }

        /// <summary>
        /// Load plugin settings from pluginSetting
        /// </summary>
        /// <param name="pluginSetting">Plugin setting</param>
        protected virtual void LoadPluginSettings(SettingItem pluginSetting, bool fitWrkToUserScreen, Rectangle originalactiveWindowBound)
        {
            try
            {
                // The three Terminal variants are created as the single "Terminal" plugin. Every
                // other name is used as stored.
                string pluginName = pluginSetting.Name;
                Core.Instance.Loggers.Log("{Processing loading {" + pluginSetting.Name + "}", LoggingLevel.TimeStamp);
                switch (pluginSetting.Name)
                {
                    case "TerminalLight":
                    case "Terminal":
                    case "TerminalPopup":
                        pluginName = "Terminal";
                        break;
                    default:
                        pluginName = pluginSetting.Name;
                        break;
                }
                // Saved plugins with no matching registered PluginInfo are skipped silently.
                PluginInfo Plugin = Application.Instance.Plugins.FirstOrDefault(e => e.Name == pluginName);
                if (Plugin == null)
                    return;

                CreatePluginInitialInfo fill = new CreatePluginInitialInfo();
                fill.PluginCreationType = PluginCreationType.Direct;

                // inverse transform coordinates and size for windows resize based on original user workspace window size
                Rectangle currentUserScreen = Application.Instance.SettingsManager.ActiveWindowBound;
                // The same control-center adjustment Save applied, now made to the current screen.
                currentUserScreen.Y += Application.Instance.ControlCenter.DefaultSize.Height;
                currentUserScreen.Height -= Application.Instance.ControlCenter.DefaultSize.Height;

                // Example: a saved width of 1920 with a current width of 1280 gives 0.6667. With a
                // zero original width, double division gives infinity instead of throwing; these
                // values are only used when fitting.
                double width_ratio = (double)currentUserScreen.Width / (double)originalactiveWindowBound.Width;
                double height_ratio = (double)currentUserScreen.Height / (double)originalactiveWindowBound.Height;

                foreach (SettingItem item in pluginSetting.Value as List<SettingItem>)
                {
                    // Declared inside the loop, so they reset to zero for each item. Keys missing
                    // from the geometry group leave 0 in the bounds.
                    int w = default, h = default, left = default, top = default, widthRestore = default, heightRestore = default, leftRestore = default, topRestore = default, windowState = default;
                    switch (item.Name)
                    {
                        case "SerializedItemID":
                            fill.ID = (string)item.Value;
                            break;
                        case "CustomSettings":
                            var customSettings = item.Value as IList<SettingItem>;
                            // A plugin whose custom settings contain LOCAL_SYMBOLS is not created
                            // at all. The return skips CreatePlugin even if its geometry was
                            // already read.
                            if (customSettings != null && customSettings.GetItemByName("LOCAL_SYMBOLS") != null)
                                return;
                            fill.Settings = customSettings;
                            break;
                        case "Height":
                            var settings = item.Value as List<SettingItem>;
                            if (settings != null)
                            {
                                SettingItem widthItem = settings.GetItemByName("Width");
                                if (widthItem != null)
                                    w = (int)widthItem.Value;

                                SettingItem heightItem = settings.GetItemByName("Height");
                                if (heightItem != null)
                                    h = (int)heightItem.Value;

                                SettingItem leftItem = settings.GetItemByName("Left");
                                if (leftItem != null)
                                    left = (int)leftItem.Value;

                                SettingItem topItem = settings.GetItemByName("Top");
                                if (topItem != null)
                                    top = (int)topItem.Value;

                                SettingItem restoreWidth = settings.GetItemByName(Entries.RESTORE_WIDTH.GetValue());
                                if (restoreWidth != null)
                                    widthRestore = (int)restoreWidth.Value;

                                SettingItem restoreHeight = settings.GetItemByName(Entries.RESTORE_HEIGHT.GetValue());
                                if (restoreHeight != null)
                                    heightRestore = (int)restoreHeight.Value;

                                SettingItem restoreLeft = settings.GetItemByName(Entries.RESTORE_LEFT.GetValue());
                                if (restoreLeft != null)
                                    leftRestore = (int)restoreLeft.Value;

                                SettingItem restoreTop = settings.GetItemByName(Entries.RESTORE_TOP.GetValue());
                                if (restoreTop != null)
                                    topRestore = (int)restoreTop.Value;

                                SettingItem windowStateItem = settings.GetItemByName(Entries.WINDOW_STATE.GetValue());
                                if (windowStateItem != null)
                                    windowState = (int)windowStateItem.Value;
                            }
                            // Plugins that cannot be resized keep their stored size and position
                            // unscaled. A child-mode sentinel coordinate is also never shifted,
                            // though its size is still scaled.
                            if (fitWrkToUserScreen && Plugin.WindowParameters.ResizeMode != NativeResizeMode.NoResize)
                            {
                                w = (int)Math.Round(w * width_ratio);
                                h = (int)Math.Round(h * height_ratio);
                                if (left != CHILD_MODE_COORDINATE)
                                {
                                    // Position is made relative to the original workspace origin,
                                    // scaled, then re-anchored to the current screen. Example:
                                    // left 1000, original left 0, ratio 0.6667 and current left 0
                                    // give 667.
                                    int newx = left - originalactiveWindowBound.Left;
                                    left = (int)Math.Round(currentUserScreen.Left + newx * width_ratio);
                                }
                                if (top != CHILD_MODE_COORDINATE)
                                {
                                    int newy = top - originalactiveWindowBound.Top;
                                    top = (int)Math.Round(currentUserScreen.Top + newy * height_ratio);
                                }
                            }

                            // Bounds come from the saved current bounds. The restore values and
                            // window state read above do not feed into fill.
                            fill.Bounds = new Rectangle(left, top, w, h);
                            break;
                    }
                }

                // Subclasses can adjust the creation info just before the plugin is created. The
                // base version does nothing.
                FillCreatePluginInitialInfo(fill);

                // When this container is not a Workspace, the as cast passes null.
                Application.Instance.CreatePlugin(pluginName, CreatePluginInitialInfo: fill, wrToAdd: this as Workspace);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, Entries.ERROR_DURING_PLUGIN_SETTINGS_LOADING.GetValue(), LoggingLevel.Error);
            }
        }

        /// <summary>
        /// Fill CreatePluginInitialInfo.
        /// </summary>
        /// <param name="info"></param>
        protected virtual void FillCreatePluginInitialInfo(CreatePluginInitialInfo info)
        {

        }

        /// <summary>
        /// Preprocess plugin settings
        /// </summary>
        /// <param name="pluginSetings">Setting to inspect and preprocess</param>
        protected virtual void PreprocessPluginSettings(List<SettingItem> pluginSetings)
        {

        }

        /// <summary>
        /// Load meta info fromtemplate
        /// </summary>
        /// <param name="settings">Setting to read</param>
        protected virtual void LoadMetaInfo(List<SettingItem> settings)
        {

        }

        /// <summary>
        /// Changes meta information about template
        /// </summary>
        /// <param name="wrkName">Workspace name with extension</param>
        /// <param name="newValues">New values are in format {Name, Value}</param>
        public static void ChangeMetaInformation(string wrkName, List<SettingItem> newValues)
        {
            // Filled by DeserializeXML by ref and otherwise unused.
            double version = default;
            try
            {
                string p = System.IO.Path.Combine(FilesHelper.PathWorkspacesFolder, wrkName);
                if (!File.Exists(p))
                    return;

                var glRule = Serializer.DeserializeXML(p, ref version, GUISettingsItemsFabric.DesserrializationFabric).ConvertAll(x => (SettingItem)x);

                for (int i = 0; i < newValues.Count; i++)
                {
                    // Replaces the value of each item found by name in the deserialized list.
                    // Names that are not found are ignored, and no new items are added.
                    SettingItem item = glRule.GetItemByName(newValues[i].Name);
                    if (item != null)
                        item.Value = newValues[i].Value;
                }

                // The whole file is rewritten from the modified list, keeping every item that was
                // not changed.
                Serializer.SerializeXML(p, 
                    new List<IXElementSerialization>(glRule));
            }
            catch (Exception ex)
            {
                // Any failure is logged only; the file may remain unchanged.
                Core.Instance.Loggers.Log(ex, Entries.ERROR_DURING_CHANGE_WORKSPACE_META_INFO.GetValue(), LoggingLevel.Error);
            }
        }
        

        /// <inheritdoc/>
        public virtual void Dispose() { }
    }
}
