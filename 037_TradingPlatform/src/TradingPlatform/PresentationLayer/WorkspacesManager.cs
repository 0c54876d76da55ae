/*
 * Keeps the list of workspaces and the windows of every plugin. It loads workspace files from a
 * folder at startup, switches the active workspace, and creates, places, caches and disposes
 * plugin windows. Initialize must run first: it builds the plugin collections, the native window
 * factory and the dispatcher, and subscribes the timer, settings, theme and system handlers.
 * SyncWorkspacesWithFilesystem then loads the workspaces and sets State to Loaded, which
 * SaveWorkspaces requires. Add either reuses a cached plugin or creates a window, initialized at
 * once or after its browser loads HTML; window move events drive binding through draggingPlugin,
 * populateWindow and resizingPlugin.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Diagnostics;
using System.Net.NetworkInformation;
using System.Drawing;
using System.Threading.Tasks;
using System.Collections.ObjectModel;
using Microsoft.Win32;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.NativeAdapters;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Events;
using TradingPlatform.PresentationLayer.Plugins.Plugins;
using TradingPlatform.PresentationLayer.HelpersClasses;

namespace TradingPlatform.PresentationLayer
{
	partial class WorkspacesManager : ILocalizable, IDisposable, IBrowserFactory
	{
		/// <summary>
		/// Created from the native window factory in Initialize and set to null in Dispose, so
		/// dispatcher calls only work between those two points.
		/// </summary>
		private INativeDispatcher dispatcher;
		/// <summary>
		/// Changed only through the ActiveWorkspace setter. SyncWorkspacesWithFilesystem declares a
		/// local variable of the same name that hides this field.
		/// </summary>
		private Workspace activeWorkspace;
		/// <summary>
		/// Static and mutable, so it is shared by every instance. OnTerminalBoundChanged recomputes
		/// it, and the placement code copies it into each new plugin's UnitSize.
		/// </summary>
		private static Size DefaultUnitSize = new Size(100, 100);
		public List<Workspace> Workspaces;
		/// <summary>
		/// Set by CheckDefaultPluginSettings to whether a plugin named
		/// Constants.BreadCrumbsPluginsAurora is registered.
		/// </summary>
		bool isUnvisibleFullScreen;
		/// <summary>
		/// True only when a Constants.BreadCrumbsPlugins plugin is registered. While it is false,
		/// DraggingFromArea returns at once, so no drag ever starts the binding flow.
		/// </summary>
		private bool isNeedCheckFullScreenAfterBind;
		internal INativeWindowFactory nativeWindowFactory;
		/// <summary>
		/// Cached non-workspace plugins keyed by plugin name. Add and PluginBeforeDispose replace
		/// the whole dictionary with a modified copy instead of editing it, so a loop already
		/// running over the old instance is unaffected.
		/// </summary>
		private Dictionary<string, IPlugin> cachingPluginsCollection;
		/// <summary>
		/// Non-workspace plugins that are not cached, replaced by a copy on each change like the
		/// cache. The ActiveWorkspace setter closes every one of them except the control center.
		/// </summary>
		internal List<IPlugin> permanentPluginsCollection;
		private const string PathWorkspacesFolder = "Workspace";
		/// <summary>
		/// Moves from NotInitialized (constructor) to Initialized (end of Initialize) to Loaded
		/// (end of SyncWorkspacesWithFilesystem).
		/// </summary>
		WorkspacesManagerState state;
		/// <summary>
		/// Reset to false on each activation. OnSyncTimer sets it once all plugins of the active
		/// workspace reach BeforeShow, so ActiveWorkspaceAllPluginsLoaded runs once per activation.
		/// </summary>
		private bool isGUILoaded;
		/// <summary>
		/// Snapshot taken on system suspend. Reconnect consumes it on resume and sets it back to
		/// null.
		/// </summary>
		ReadOnlyCollection<Connection> connectionsForRestoreAfterSuspend;
		private EventHandler<WindowsManagerEventArgs> windowsManagerEventHandler;
		/// <summary>
		/// Set by DraggingFromArea when a move starts and always cleared in the finally block of
		/// DraggingToArea.
		/// </summary>
		IPlugin draggingPlugin;
		/// <summary>
		/// Helper plugin handed back through SetFullScreenToPlugin. It is closed when the cursor
		/// leaves an area or when the drag ends.
		/// </summary>
		IPlugin resizingPlugin;
		/// <summary>
		/// Area plugin found under the cursor on the previous LocationChangedNative event.
		/// ResizingPluginByArea compares against it to tell entering, staying in, leaving and
		/// switching areas.
		/// </summary>
		IPlugin populateWindow;

		internal INativeDispatcher Dispatcher
		{
			get { return dispatcher; }
		}

		/// <summary>
		/// Null before Initialize has created the factory, and after Dispose.
		/// </summary>
		public INativeScreens Screen
		{
			get
			{
				if (this.nativeWindowFactory == null)
					return null;
				return this.nativeWindowFactory.Screen;
			}
		}

		/// <summary>
		/// Returns 0 while no factory exists; otherwise the value comes from the factory unchanged.
		/// </summary>
		public long GetLastInputTime()
		{
			if (nativeWindowFactory == null)
				return 0;

			return nativeWindowFactory.GetLastInputTime();
		}

		/// <summary>
		/// The window factory itself is returned as the sound player, so this is null before
		/// Initialize and after Dispose.
		/// </summary>
		public IPlaySound IPlaySound
		{
			get { return this.nativeWindowFactory; }
		}

		public Workspace ActiveWorkspace
		{
			get { return this.activeWorkspace; }
			// Any value not in Workspaces is ignored, so null is ignored unless the list holds
			// null. Setting the current workspace again is not skipped: it is deactivated,
			// possibly unloaded, and activated again.
			set
			{
				if (!this.Workspaces.Contains(value))
					return;

				try
				{
					// The catch wraps the whole ForEach, so a Close that throws leaves the
					// remaining permanent windows open.
					this.permanentPluginsCollection.ForEach(x =>
					{
						if (x.PluginInfo.Name != Constants.ControlCenter)
							x.Window.Close();
					});
				}
				catch (Exception ex)
				{
					Core.Instance.Loggers.Log(ex);
				}

				try
				{
					// Only the first full-screen plugin of the previous workspace is switched back
					// to normal mode, through a command run synchronously on the application
					// dispatcher.
					var firstPluginFromPreviostWorkspace = this.activeWorkspace?.Plugins.FirstOrDefault(x => x.FullScreenMode);
					if (firstPluginFromPreviostWorkspace != null)
						Application.Instance.Dispatcher.Invoke(() => Application.Instance.SendCommand(new ApplicationCommandSetFullScreenMode { Plugin = firstPluginFromPreviostWorkspace, Fullscreen = false }));
				}
				catch (Exception ex)
				{
					Core.Instance.Loggers.Log(ex);
				}

				if (activeWorkspace != null)
				{
					this.activeWorkspace.Deactivate();

					// With unloading enabled, the old workspace is saved and unloaded on the
					// dispatcher before the new one is assigned. Two GC passes around
					// WaitForPendingFinalizers then run on a background task, so the setter does
					// not wait for them.
					if (Application.Instance.SettingsManager.UnloadInactiveWorkspaces)
					{
						Application.Instance.Dispatcher.Invoke(() => SetStateInnactiveToActiveWorkspace());
						Task.Factory.StartNew(() =>
						{
							System.GC.Collect();
							System.GC.WaitForPendingFinalizers();
							System.GC.Collect();
						});
					}
				}

				this.activeWorkspace = value;

				if (this.activeWorkspace != null)
				{
					// Cleared before Activate so the next OnSyncTimer ticks watch the new
					// workspace's plugins load.
					this.isGUILoaded = false;

					// Only a workspace still in NotInitialized that has a file name is loaded from
					// disk here. A new empty workspace with no file name is only activated.
					if (this.activeWorkspace.State == WorkspaceState.NotInitialized && !string.IsNullOrEmpty(this.activeWorkspace.FileName))
						Application.Instance.Dispatcher.Invoke(() => SetStateActiveToActiveWorkspace());

					this.activeWorkspace.Activate();
				}
			}
		}

		/// <summary>
		/// Needs Initialize to have created the factory; it is used here without a null check.
		/// </summary>
		public void SetPluginAsTaskBar(IPlugin plugin, PluginInTaskBarState state)
		{
			this.nativeWindowFactory.SetPluginAsTaskBar(plugin, state);
		}

		WorkspacesManagerState State
		{
			get { return this.state; }
			set { this.state = value; }
		}

		public bool UseSoftwareRenderMode
		{
			get { return nativeWindowFactory != null && nativeWindowFactory.UseSoftwareRenderMode; }
			set
			{
				if (nativeWindowFactory != null)
					nativeWindowFactory.UseSoftwareRenderMode = value;
			}
		}

		public bool IndependentWindows
		{
			get { return nativeWindowFactory != null && nativeWindowFactory.IndependentWindows; }
			set
			{
				if (nativeWindowFactory != null)
					nativeWindowFactory.IndependentWindows = value;
			}
		}

		public event EventHandler<WindowsManagerEventArgs> WindowCreated
		{
			add { this.windowsManagerEventHandler += value; }
			remove { this.windowsManagerEventHandler -= value; }
		}

		/// <summary>
		/// Only an empty list is created here. Initialize replaces the list and creates everything
		/// else.
		/// </summary>
		public WorkspacesManager()
		{
			this.Workspaces = new List<Workspace>();
			this.State = WorkspacesManagerState.NotInitialized;
		}

		/// <summary>
		/// Steps run in a fixed order: collections, then factory, then dispatcher, then
		/// subscriptions, then the theme pass. SetAllThemeChanged casts the factory and walks the
		/// new collections, so it must come last. A second call would subscribe every handler
		/// twice.
		/// </summary>
		public void Initialize()
		{
			Core.Instance.Loggers.Log("Workspaces molule loading.", LoggingLevel.System);

			FilesHelper.CheckFolder(FilesHelper.PathWorkspacesFolder); // no remove !

			// Any workspace added before Initialize is dropped when the list is replaced here.
			Workspaces = new List<Workspace>();
			cachingPluginsCollection = new Dictionary<string, IPlugin>();
			permanentPluginsCollection = new List<IPlugin>();

			nativeWindowFactory = NativeWindowFactoryManager.GetCurrentNativeWindowFactory();
			nativeWindowFactory.SystemTimeChanged += OnTimeChanged;
			nativeWindowFactory.PowerModeChanged += OnPowerModeChanged;

			Core.Instance.Loggers.Log("Parameters manager loaded.", LoggingLevel.System);

			dispatcher = nativeWindowFactory.CreateNativeDispatcher();

			Core.Instance.Loggers.Log("Native interaction interface loaded.", LoggingLevel.System);

			Application.Instance.OnAsyncTimer += new Action(OnSyncTimer);
			Application.Instance.SettingsManager.ActiveWindowBoundChanged += OnTerminalBoundChanged;
			Application.Instance.UpdateSettings += OnSettingsChanged;
			TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedThemeChanged += OnSelectedThemeChanged;

			CheckDefaultPluginSettings();
			SetAllThemeChanged();

			State = WorkspacesManagerState.Initialized;

			Core.Instance.Loggers.Log("Workspaces molule loaded.", LoggingLevel.System);
		}

		/// <summary>
		/// Names are not checked for duplicates. When setActive is true, activation runs through
		/// the ActiveWorkspace setter with all its close, unload and load steps.
		/// </summary>
		public Workspace AddWorkspace(string name, bool setActive = true, WorkspaceState workspaceState = WorkspaceState.NotInitialized)
		{
			var newWorkspace = new Workspace(name, workspaceState);
			this.Workspaces.Add(newWorkspace);

			if (setActive)
				this.ActiveWorkspace = newWorkspace;

			return newWorkspace;
		}

		/// <summary>
		/// Uses the lowest free "Workspace #n" name from GetDefaultWorkspaceName.
		/// </summary>
		public Workspace AddWorkspace(bool setActive = true, WorkspaceState workspaceState = WorkspaceState.NotInitialized)
		{
			return AddWorkspace(GetDefaultWorkspaceName(), setActive, workspaceState);
		}

		/// <summary>
		/// An unknown id or a locked workspace makes this a no-op.
		/// </summary>
		public void RemoveWorkspace(string workspaceId)
		{
			var workspaceForRemove = Workspaces.FirstOrDefault(x => x.Id == workspaceId);
			if (workspaceForRemove == null)
				return;

			if (workspaceForRemove.Locked)
				return;

			// The workspace leaves the list before Delete and Dispose, so the fallback below
			// cannot pick it again.
			Workspaces.Remove(workspaceForRemove);
			workspaceForRemove.Delete();

			// When the removed workspace was active, the setter still treats it as the previous
			// workspace, so it is deactivated (and with unloading enabled, saved and unloaded)
			// before Dispose runs.
			if (ActiveWorkspace == workspaceForRemove)
			{
				if (Workspaces.Count > 0)
					ActiveWorkspace = Workspaces[0];
				else
					//create new emty workspace
					AddWorkspace(true, WorkspaceState.Initialized);
			}

			workspaceForRemove.Dispose();
			workspaceForRemove = null;
		}

		/// <summary>
		/// Refuses to save until SyncWorkspacesWithFilesystem has set State to Loaded. The refusal
		/// is written to the console, not to the logger.
		/// </summary>
		public void SaveWorkspaces()
		{
			if (this.State == WorkspacesManagerState.NotInitialized || this.State == WorkspacesManagerState.Initialized)
			{
				Console.WriteLine("Save workspaces: Error does not initialized.");
				return;
			}

			foreach (Workspace item in this.Workspaces)
				item.Save();
		}

		/// <summary>
		/// Lists the workspace folder, seeding it from the default workspace file and the default
		/// templates when it is empty. Each file is loaded into a new inactive workspace, and the
		/// one that reports IsActive after loading becomes active. At least one workspace always
		/// exists afterwards. Ends by raising the list-changed notification and setting State to
		/// Loaded.
		/// </summary>
		internal void SyncWorkspacesWithFilesystem()
		{
			Core.Instance.Loggers.Log("Synchronizing workspaces with filesystem.", LoggingLevel.System);

			Workspace activeWorkspace = null;
			bool isFirstTime = false;
			try
			{
				string[] paths = Directory.GetFiles(FilesHelper.PathWorkspacesFolder);

				// An empty folder is treated as a first run, and isFirstTime is then passed to
				// every workspace's Load.
				if (paths.Length == 0)
				{
					Core.Instance.Loggers.Log("No workspaces were detected. Loading default workspace.", LoggingLevel.Info);
					// load default workspace if user folder is empty:
					if (File.Exists(FilesHelper.PathDefaultWorkspaceFile))
					{
						// The target name is fixed. File.Copy does not overwrite, which cannot
						// clash here because the folder was just found empty.
						File.Copy(FilesHelper.PathDefaultWorkspaceFile, Path.Combine(FilesHelper.PathWorkspacesFolder, "Workspace.xml"));
					}
					else
					{
						Core.Instance.Loggers.Log("Default workspace does not exist.", LoggingLevel.Info);
					}
					isFirstTime = true;
					// Listing again picks up the copied default file. It stays empty if no default
					// file existed.
					paths = Directory.GetFiles(FilesHelper.PathWorkspacesFolder);

					// templates !!!!!!! 
					try
					{
						// Default templates are copied only when the user templates folder has no
						// files at all.
						string[] pathTemplates = Directory.GetFiles(FilesHelper.PathTemplatesFolder);

						if (pathTemplates.Length == 0)
						{
							pathTemplates = Directory.GetFiles(FilesHelper.PathDefaultsTemplatesFolder);
							try
							{
								// A failed copy ends the loop and is swallowed, so later templates
								// are skipped, but the recache below still runs.
								for (int i = 0; i < pathTemplates.Length; i++)
									File.Copy(pathTemplates[i], Path.Combine(FilesHelper.PathTemplatesFolder, Path.GetFileName(pathTemplates[i])));
							}
							catch
							{

							}

							Application.Instance.TemplatesManager.RecacheBindTemplates(true);
						}
					}
					catch (Exception ex)
					{
						Core.Instance.Loggers.Log(ex, "Exception during copying default templates");
					}
				}
				else
					RestoreDefaultTemplatesIfNeed();

				Core.Instance.Loggers.Log($"{paths.Length} workspaces were detected.", LoggingLevel.System);

				foreach (string path in paths)
				{
					try
					{
						// AddWorkspace adds the workspace to the list before Load runs, so a
						// workspace whose Load throws stays in Workspaces with its generated name.
						Workspace ws = AddWorkspace(false, WorkspaceState.NotInitialized);
						ws.Load(path, isFirstTime, Application.Instance.SettingsManager.UnloadInactiveWorkspaces);

						// If several files report IsActive, the last one loaded wins.
						if (ws.IsActive)
							activeWorkspace = ws;
					}
					catch (Exception ex)
					{
						Core.Instance.Loggers.Log(ex, "Workspace load exception. Path = " + path + ".");
					}
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "Syncronization has been broken. There are some of workspaces may not be saved...");
			}

			// Reached also when the outer try failed. The new workspace is activated here, and the
			// else branch below then sets it as active a second time.
			if (Workspaces.Count == 0)
				AddWorkspace(true, WorkspaceState.NotInitialized);

			if (activeWorkspace != null)
			{
				// load one workspace:
				for (int i = 0; i < Workspaces.Count; i++)
					if (this.Workspaces[i] != activeWorkspace)
						this.Workspaces[i].Deactivate();

				ActiveWorkspace = activeWorkspace;
			}
			else
			{
				// load first workspace:
				for (int i = 1; i < Workspaces.Count; i++)
					Workspaces[i].Deactivate();

				// With no file flagged active, the first workspace in list order is chosen; the
				// list is never empty at this point.
				ActiveWorkspace = Workspaces[0];
			}

			Application.Instance.OnWorkspaceListChanged();
			State = WorkspacesManagerState.Loaded;

			Core.Instance.Loggers.Log("Workspaces molule synchronized.", LoggingLevel.System);
		}

		private void RestoreDefaultTemplatesIfNeed()
		{
			String[] fileNames = new String[] { };
			if (fileNames.Length != 0)
			{
				try
				{
					var isNeedRecacheTemplates = false;
					foreach (string fileName in fileNames)
					{
						FileInfo info = new FileInfo(Path.Combine(FilesHelper.PathDefaultsTemplatesFolder, fileName));
						if (info.Exists)
						{
							var userFile = new FileInfo(Path.Combine(FilesHelper.PathTemplatesFolder, fileName));
							// Files are compared by length only. A user template that has the same
							// size but different content is kept.
							if (!userFile.Exists || userFile.Length != info.Length)
							{
								File.Copy(info.FullName, userFile.FullName, true);
								isNeedRecacheTemplates = true;
							}
						}
					}

					if (isNeedRecacheTemplates)
						Application.Instance.TemplatesManager.RecacheBindTemplates(true);
				}
				catch (Exception ex)
				{
					Core.Instance.Loggers.Log(ex, "Exception during copying default templates");
				}
			}
		}

		/// <summary>
		/// A plugin counts as visible when its top-left or its bottom-right corner lies in some
		/// screen's working area; child-mode plugins and Constants.ScreenCheckIgnoredPlugin are
		/// skipped. Needs an active workspace. Nothing moves unless the user answers Yes.
		/// </summary>
		internal void MovePluginsFromOffScreen()
		{
			var offScreenPlugins = new List<IPlugin>();

			foreach (IPlugin plugin in this.activeWorkspace.Plugins)
			{
				if (plugin.ChildMode || plugin.Name == Constants.ScreenCheckIgnoredPlugin)
					continue;

				bool isOnScreen = false;
				foreach (NativeScreen screen in Application.Instance.Screen.AllScreens)
				{
					var topLeft = new Point(plugin.Window.Bounds.Left, plugin.Window.Bounds.Top);
					var bottomRight = new Point(plugin.Window.Bounds.Right, plugin.Window.Bounds.Bottom);
					if (screen.WorkingArea.Contains(topLeft) || screen.WorkingArea.Contains(bottomRight))
					{
						isOnScreen = true;
						break;
					}
				}

				if (!isOnScreen)
					offScreenPlugins.Add(plugin);
			}

			if (offScreenPlugins.Count == 0)
				return;

			// Cascade start: x 0, y at the control center's default height. Each window moves 10
			// right and 10 down. After 15 windows x returns to 0 while y keeps growing: with a
			// start y of H, window 16 lands at (0, H+150).
			int top = Application.Instance.ControlCenter.DefaultSize.Height;
			int left = 0;
			int step = 10;
			int counter = 0;

			Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
			{
				Buttons = MessageBoxButton.YesNo,
				Message = loc._("Some windows are located outside the visible screen area. Move them to the visible area?", null, "workspaces"),
				Callback = result =>
				{
					if (result != MessageBoxResult.Yes)
						return;

					// Bounds are changed on this manager's dispatcher because the callback may run
					// elsewhere. The counters are captured locals, so the cascade continues across
					// the whole list.
					Dispatcher.Invoke(() =>
					{
						foreach (IPlugin plugin in offScreenPlugins)
						{
							plugin.Window.Bounds = new Rectangle(left, top, plugin.Window.Bounds.Width, plugin.Window.Bounds.Height);
							top += step;
							left += step;
							counter++;
							if (counter == 15)
							{
								left = 0;
								counter = 0;
							}
						}
					});
				}
			}, null);
		}

		/// <summary>
		/// An empty name throws ArgumentNullException and an unregistered name throws
		/// ArgumentException. A permanent cached plugin that already exists is shown again and
		/// returned instead of creating a second one.
		/// </summary>
		internal IPlugin Add(string name, PluginParameters parameters = null, Action<IPlugin> callback = null, CreatePluginInitialInfo initialInfo = null, Workspace workspace = null, IPlugin owner = null)
		{
			if (string.IsNullOrEmpty(name))
				throw new ArgumentNullException(nameof(name));

			PluginInfo pluginInfo = Application.Instance.Plugins.FirstOrDefault(x => x.Name == name);
			if (pluginInfo == null)
				throw new ArgumentException("Plugin is not registered.");

			if (pluginInfo.WindowParameters.PluginType == PluginType.Permanent
				&& pluginInfo.WindowParameters.CachingBehavior == CachingBehavior.Cached
				&& cachingPluginsCollection.TryGetValue(name, out IPlugin cachedPlugin))
			{
				ShowCachedPlugin(cachedPlugin, parameters, callback, initialInfo, owner);
				return cachedPlugin;
			}

			// Workspace plugins are attached to the given workspace, else the active one, else the
			// last in the list. With none available the exception is logged and the plugin is
			// still created, outside any workspace.
			IPlugin plugin = pluginInfo.CreatePlugin();

			if (plugin.PluginInfo.WindowParameters.PluginType == PluginType.Workspace)
			{
				try
				{
					if (workspace == null)
						workspace = ActiveWorkspace;

					if (workspace == null)
						workspace = Workspaces[Workspaces.Count - 1];

					// A plugin added to a locked workspace starts locked.
					if (workspace != null)
						plugin.Locked = workspace.Locked;

					((PluginContainer)workspace).AddPlugin(plugin);
				}
				catch (Exception ex)
				{
					Core.Instance.Loggers.Log(ex, "Can't add plugin to workspace.");
				}
			}

			// A saved ID is applied before the window exists. The creation type is copied whenever
			// initialInfo is given.
			if (initialInfo != null && !string.IsNullOrEmpty(initialInfo.ID))
				plugin.ID = initialInfo.ID;

			if (initialInfo != null)
				((Plugin)plugin).CreationType = initialInfo.PluginCreationType;

			// The window is created after the plugin joins its workspace, so the placement code
			// can see it among the workspace's plugins.
			CreatePluginWindow(plugin, parameters, callback, initialInfo, owner);

			// Only non-workspace plugins are tracked here. Cached ones go into the name-keyed
			// dictionary and the rest into the permanent list, each by swapping in a copy;
			// BeforeDispose later removes them again.
			if (plugin.PluginInfo.WindowParameters.PluginType != PluginType.Workspace)
			{
				if (plugin.PluginInfo.WindowParameters.CachingBehavior == CachingBehavior.Cached)
					cachingPluginsCollection = new Dictionary<string, IPlugin>(cachingPluginsCollection) { { plugin.Name, plugin } };
				else
					permanentPluginsCollection = new List<IPlugin>(permanentPluginsCollection) { plugin };

				plugin.BeforeDispose += PluginBeforeDispose;
			}

			return plugin;
		}

		/// <summary>
		/// A visible default-behaviour window, whose plugin info has no
		/// Constants.ReopenAlwaysProperty entry, is only repopulated and brought to front, and the
		/// callback is not invoked. Otherwise it is repopulated, placed, shown and then the
		/// callback runs.
		/// </summary>
		private void ShowCachedPlugin(IPlugin plugin, PluginParameters parameters = null, Action<IPlugin> callback = null, CreatePluginInitialInfo initialInfo = null, IPlugin owner = null)
		{
			if (plugin.PluginInfo.WindowParameters.WindowBehavior == NativeWindowBehavior.Default
				&& plugin.Window.IsVisibleNative
				&& !plugin.PluginInfo.CustomProperties.ContainsKey(Constants.ReopenAlwaysProperty))
			{
				plugin.Populate(parameters);
				plugin.Window.BringToFront();
				return;
			}

			plugin.Populate(parameters);

			// Explicit non-empty bounds win over default sizing and positioning.
			if (initialInfo != null && !initialInfo.Bounds.IsEmpty)
				plugin.Window.Bounds = initialInfo.Bounds;
			else
			{
				HandleFullScreenModeOnPlacement(plugin, parameters);
				HandlePositionOnPlacement(plugin, parameters);
			}

			var ownerPlugin = GetOwnerPlugin(owner);
			if (ownerPlugin != null)
				plugin.Window.OwnerNative = ownerPlugin.Window;

			plugin.Window.Show(parameters?.GetParam(Constants.OwnerPlugin) as IPlugin, false);

			callback?.Invoke(plugin);
		}

		private IPlugin GetOwnerPlugin(IPlugin owner)
		{
			return null;
		}

		/// <summary>
		/// Removes the plugin from whichever collection its caching behaviour puts it in, by
		/// building a copy without it. Returns at once after Dispose has set the collections to
		/// null. Cached entries are removed by name.
		/// </summary>
		private void PluginBeforeDispose(Plugin plugin)
		{
			if (plugin == null || permanentPluginsCollection == null)
				return;

			if (plugin.PluginInfo.WindowParameters.CachingBehavior == CachingBehavior.Cached)
			{
				var cachedPlugins = new Dictionary<string, IPlugin>(cachingPluginsCollection);
				cachedPlugins.Remove(plugin.Name);
				cachingPluginsCollection = cachedPlugins;
				return;
			}

			var permanentPlugins = new List<IPlugin>(permanentPluginsCollection);
			permanentPlugins.Remove(plugin);
			permanentPluginsCollection = permanentPlugins;
		}

		/// <summary>
		/// Creates the native window and wires move, key and load events to it. A plugin without a
		/// browser is placed, initialized and shown synchronously. A browser plugin is shown at y
		/// -4000 first, and InitializePlugin runs on the dispatcher after LoadHTMLFinished, with
		/// needPlacement set so the final bounds are applied then.
		/// </summary>
		internal void CreatePluginWindow(IPlugin plugin, PluginParameters parameters = null, Action<IPlugin> callback = null, CreatePluginInitialInfo initialInfo = null, IPlugin owner = null)
		{
			plugin.Window = nativeWindowFactory.CreateNativeWindow(plugin.PluginInfo.WindowParameters);
			plugin.Window.IconStream = ((Plugin)plugin).IconStream;
			plugin.Window.LocationChangedNative += ResizingPluginByArea;
			plugin.Window.StartMovingWindow += DraggingFromArea;
			plugin.Window.EndMovingWindow += DraggingToArea;
			// Key events from a container plugin go to its active inner plugin, so hotkeys act on
			// the visible content.
			plugin.Window.NativeKeyDown += args =>
			{
				var container = plugin as IContainerPlugin;
				HotkeysManager.ProcessHotkey(args, (container != null ? container.ActivePlugin : plugin) as Plugin);
			};
			plugin.Window.NativeKeyUp += args =>
			{
				var container = plugin as IContainerPlugin;
				HotkeysManager.ProcessKeyUp(args, (container != null ? container.ActivePlugin : plugin) as Plugin);
			};
			// Only browser plugins record WindowLoaded; the state is set when the native window
			// reports it has loaded.
			plugin.Window.WindowLoadedNative += () =>
			{
				if (plugin.PluginInfo.WindowParameters.BrowserUsageType != BrowserUsageType.None)
					((Plugin)plugin).PluginState = PluginState.WindowLoaded;
			};

			bool usesBrowser = plugin.PluginInfo.WindowParameters.BrowserUsageType != BrowserUsageType.None;

			if (usesBrowser)
			{
				// Only the size from initialInfo is used at this stage. The full bounds are
				// applied by InitializePlugin once the HTML has loaded.
				if (initialInfo != null && !initialInfo.Bounds.IsEmpty)
					plugin.Window.Bounds = new Rectangle(new Point(0, -4000), initialInfo.Bounds.Size);
				else
				{
					HandleFullScreenModeOnPlacement(plugin, parameters);
					plugin.Window.Position = new Point(0, -4000);
				}
			}
			else
			{
				if (initialInfo != null && !initialInfo.Bounds.IsEmpty)
				{
					// HandleFullScreenModeOnPlacement is skipped on this path, so the unit size it
					// would set is assigned here.
					plugin.UnitSize = DefaultUnitSize;
					plugin.Window.Bounds = initialInfo.Bounds;
				}
				else
				{
					HandleFullScreenModeOnPlacement(plugin, parameters);
					HandlePositionOnPlacement(plugin, parameters);
				}
			}

			var ownerPlugin = GetOwnerPlugin(owner);
			if (ownerPlugin != null)
				plugin.Window.OwnerNative = ownerPlugin.Window;

			// A plugin without a browser is initialized before Show, so its callback and settings
			// run before it appears. Show is given no owner on this path.
			if (!usesBrowser)
			{
				InitializePlugin(plugin, parameters, callback, initialInfo, usesBrowser);
				plugin.Window.Show((IPlugin)null, false);
				return;
			}

			// The handler is subscribed before PreLoadHTML starts loading, so the finish event
			// cannot be missed.
			plugin.Window.Show(parameters?.GetParam(Constants.OwnerPlugin) as IPlugin, false);
			plugin.Window.Browser.LoadHTMLFinished += () => dispatcher.InvokeAsync(() =>
			{
				InitializePlugin(plugin, parameters, callback, initialInfo, usesBrowser);
				return false;
			});
			((Plugin)plugin).PreLoadHTML();
		}

		/// <summary>
		/// Moves the plugin through Initialized, SettingsApplied and BeforeShow in that order.
		/// OnSyncTimer waits for every workspace plugin to reach BeforeShow. Settings come from
		/// initialInfo when given, otherwise from the defaults file. The callback runs before the
		/// taskbar and placement steps, and WindowCreated is raised last.
		/// </summary>
		private void InitializePlugin(IPlugin plugin, PluginParameters parameters = null, Action<IPlugin> callback = null, CreatePluginInitialInfo initialInfo = null, bool needPlacement = false)
		{
			plugin.Initialize();
			((IThemeChanged)plugin).OnThemeChanged();
			((Plugin)plugin).PluginState = PluginState.Initialized;

			// An error while applying saved settings is logged and initialization continues with
			// whatever settings the plugin has.
			if (initialInfo != null && initialInfo.Settings != null)
			{
				try
				{
					((Plugin)plugin).Settings = initialInfo.Settings;
				}
				catch (Exception ex)
				{
					Core.Instance.Loggers.Log(ex);
				}
			}
			else
				InitSettings(plugin);

			((Plugin)plugin).PluginState = PluginState.SettingsApplied;

			// GUID maps from initialInfo are applied after the settings, so they act on the values
			// just set.
			if (initialInfo != null && initialInfo.GuidMaps != null)
				((Plugin)plugin).ReplaceGUID(initialInfo.GuidMaps);

			((Plugin)plugin).UpdateLayout();
			plugin.Populate(parameters);
			((Plugin)plugin).PluginState = PluginState.BeforeShow;
			plugin.UpdateSettings();
			((ILocalizable)plugin).Localize();

			callback?.Invoke(plugin);

			// Child-mode plugins never get a taskbar entry, whatever their window parameters say.
			if (plugin.PluginInfo.WindowParameters.ShowInTaskbar && !plugin.ChildMode)
				plugin.Window.ShowInTaskbarNative = true;

			plugin.Window.Browser?.Redraw();

			// True only on the browser path, where the window still sits at its preload position.
			if (needPlacement)
			{
				if (initialInfo != null && !initialInfo.Bounds.IsEmpty)
					plugin.Window.Bounds = initialInfo.Bounds;
				else
					HandlePositionOnPlacement(plugin, parameters);
			}

			InvokeWindowsManagerEvent(plugin);
		}

		private void OnTimeChanged()
		{
			Core.Instance.ForceTimeSync();
		}

		/// <summary>
		/// Suspend snapshots active connections and Resume restores them; other power modes are
		/// only logged.
		/// </summary>
		private void OnPowerModeChanged(PowerModes powerModes)
		{
			Core.Instance.Loggers.Log($"OnSystemPowerChanged {powerModes}", LoggingLevel.Info);
			switch (powerModes)
			{
				case PowerModes.Resume:
					Reconnect();
					break;

				case PowerModes.Suspend:
					SaveConnectionsForRestore();
					break;
			}
		}

		private void SaveConnectionsForRestore()
		{
			// ToArray fixes the snapshot, so connections added or removed later do not change
			// which ones are restored.
			connectionsForRestoreAfterSuspend = Core.Instance.Connections.All
				.Where(x => x.State == ConnectionState.Connected || x.State == ConnectionState.Connecting)
				.ToArray()
				.AsReadOnly();
		}

		/// <summary>
		/// Each saved connection gets its own task: disconnect, then poll every 10 ms for up to 30
		/// seconds. The task stops if the connection is already Connected or Connecting, connects
		/// once the network is available, and gives up on timeout.
		/// </summary>
		private void Reconnect()
		{
			if (connectionsForRestoreAfterSuspend == null)
				return;

			foreach (var item in connectionsForRestoreAfterSuspend)
			{
				var connection = item;
				Task.Factory.StartNew(() =>
				{
					try
					{
						connection.Disconnect();

						var timeout = TimeSpan.FromSeconds(30);
						var timeoutTimer = new Stopwatch();
						timeoutTimer.Start();

						//waiting for network
						while (true)
						{
							if (connection.State == ConnectionState.Connected)
								return;

							if (connection.State == ConnectionState.Connecting)
								return;

							if (NetworkInterface.GetIsNetworkAvailable())
								break;

							if (timeoutTimer.Elapsed > timeout)
								return;

							Task.Delay(10).Wait();
						}

						connection.Connect();
					}
					catch (Exception ex)
					{
						Core.Instance.Loggers.Log(ex);
					}
				});
			}

			// Cleared as soon as the tasks are started, so a second resume without a suspend in
			// between does nothing.
			connectionsForRestoreAfterSuspend = null;
		}

		private void OnSelectedThemeChanged(object sender, ThemesEventArgs thEvArgs)
		{
			SetAllThemeChanged();
		}

		/// <summary>
		/// Order: the factory first, then workspaces, permanent plugins and cached plugins. Null
		/// checks cover only the collections; the factory must exist.
		/// </summary>
		private void SetAllThemeChanged()
		{
			((IThemeChanged)nativeWindowFactory).OnThemeChanged();

			if (Workspaces != null)
				foreach (Workspace itemWs in Workspaces)
					itemWs.OnThemeChanged();

			if (permanentPluginsCollection != null)
				foreach (IPlugin itemPl in permanentPluginsCollection)
					((IThemeChanged)itemPl).OnThemeChanged();

			if (cachingPluginsCollection != null)
				foreach (KeyValuePair<string, IPlugin> item in cachingPluginsCollection)
					((IThemeChanged)item.Value).OnThemeChanged();
		}

		/// <summary>
		/// Both flags depend only on which plugins are registered, so this runs once, from
		/// Initialize.
		/// </summary>
		private void CheckDefaultPluginSettings()
		{
			isUnvisibleFullScreen = Application.Instance.Plugins.FirstOrDefault(x => x.Name == Constants.BreadCrumbsPluginsAurora) != null;
			isNeedCheckFullScreenAfterBind = Application.Instance.Plugins.FirstOrDefault(x => x.Name == Constants.BreadCrumbsPlugins) != null;
		}

		/// <summary>
		/// Always resets the unit size. FullScreenOverTerminal sets only the window size to
		/// plugin.DefaultSize. LastSaved takes the size from the parameters when a Size is stored
		/// there. Every other type leaves the size unchanged, and position is left to
		/// HandlePositionOnPlacement.
		/// </summary>
		private static void HandleFullScreenModeOnPlacement(IPlugin plugin, PluginParameters parameters = null)
		{
			plugin.UnitSize = DefaultUnitSize;

			var defaultSizeType = plugin.PluginInfo.WindowParameters.WindowDefaultSizeType;

			// The default value of the plugin size.
			switch (defaultSizeType)
			{
				case NativeWindowDefaultSizeType.FullScreenOverTerminal:

					var defaultSize = plugin.DefaultSize;

					// get terminal window bounds.
					var terminalBounds = Application.Instance.SettingsManager.ActiveWindowBound.IsEmpty
						? plugin.Window.Screen.PrimaryScreen.WorkingArea
						: Application.Instance.SettingsManager.ActiveWindowBound;

					var startPosition = terminalBounds.Location;
					startPosition.X += terminalBounds.Width / 2 - defaultSize.Width / 2;
					startPosition.Y += terminalBounds.Height / 2 - defaultSize.Height / 2;

					var rect = new Rectangle(startPosition, defaultSize);
					plugin.Window.Size = rect.Size;
					break;

				case NativeWindowDefaultSizeType.LastSaved:
					if (parameters?.GetParam(Constants.WindowDefaultSizeType.SizePropertyName) is Size size)
						plugin.Window.Size = size;
					break;
			}
		}

		/// <summary>
		/// Moves the window diagonally by 30 px while some plugin of the active workspace sits at
		/// exactly the same position. Example: at x 1000, width 400, screen right 1920: 1000+30+400
		/// &lt; 1920, so it shifts to 1030. The loop stops once a further step would cross the
		/// right edge.
		/// </summary>
		internal static void DragWindowToNextFreePositionIfNeed(IPlugin plugin)
		{
			if (Application.Instance.ActiveWorkspace == null)
				return;

			var offset = new Point(30, 30);
			var width = plugin.Window.Size.Width;
			var height = plugin.Window.Size.Height;
			var primaryScreenSizeRightBorder = plugin.Window.Screen.PrimaryScreen.WorkingArea.Right;
			var primaryScreenSizeBottomBorder = plugin.Window.Screen.PrimaryScreen.WorkingArea.Bottom;
			var newPosition = plugin.Window.Position;

			while (Application.Instance.ActiveWorkspace.Plugins.Any(x => x.Window?.Position == newPosition))
			{
				if (primaryScreenSizeRightBorder <= newPosition.X + offset.X + width)
					break;

				newPosition.Offset(offset.X, 0);

				// Near the bottom edge only the horizontal shift applies, so the loop still ends
				// at the right edge.
				if (primaryScreenSizeBottomBorder > newPosition.Y + offset.Y + height)
					newPosition.Offset(0, offset.Y);
			}

			plugin.Window.Position = newPosition;
		}

		/// <summary>
		/// The position type in the parameters ("DefaultPositionProperty") overrides the plugin's
		/// default. Center types center the current size on the terminal bounds; mouse types place
		/// the window at the "Position" point and may keep it on the mouse's screen. Other types do
		/// nothing.
		/// </summary>
		private static void HandlePositionOnPlacement(IPlugin plugin, PluginParameters parameters = null)
		{
			var defaultPositionType = PluginParametersExtensions.GetValue<NativeWindowDefaultPositionType>(parameters, "DefaultPositionProperty", plugin.PluginInfo.WindowParameters.WindowDefaultPositionType);
			switch (defaultPositionType)
			{
				// Example: terminal bounds (0,0,1920,1040) and a window 800x600 give (560,220),
				// which DragWindowToNextFreePositionIfNeed may then shift.
				case NativeWindowDefaultPositionType.Center:
				case NativeWindowDefaultPositionType.CenterTerminal:
					var defaultSize = plugin.Window.Size;

					// get terminal window bounds.
					var terminalBounds = Application.Instance.SettingsManager.ActiveWindowBound.IsEmpty
						? plugin.Window.Screen.PrimaryScreen.WorkingArea
						: Application.Instance.SettingsManager.ActiveWindowBound;

					// CenterTerminal centers on the full bounds of the screen under the mouse, not
					// its working area. It falls back to the terminal bounds when no screen
					// contains the cursor.
					if (defaultPositionType == NativeWindowDefaultPositionType.CenterTerminal)
					{
						var screen = Application.Instance.Screen.AllScreens.FirstOrDefault(x => x.Bounds.Contains(plugin.Window.Mouse.Position));
						if (screen != null)
							terminalBounds = screen.Bounds;
					}

					var startPosition = terminalBounds.Location;
					startPosition.X += terminalBounds.Width / 2 - defaultSize.Width / 2;
					startPosition.Y += terminalBounds.Height / 2 - defaultSize.Height / 2;

					var rect = new Rectangle(startPosition, defaultSize);
					plugin.Window.Position = rect.Location;

					DragWindowToNextFreePositionIfNeed(plugin);
					break;
				case NativeWindowDefaultPositionType.LastSaved:
				case NativeWindowDefaultPositionType.MousePosition:
				case NativeWindowDefaultPositionType.CenterOfMousePosition:
				case NativeWindowDefaultPositionType.CenterOfMousePositionCentered:
					var bounds = plugin.Window.Bounds;

					// Without a "Position" point in the parameters, all four mouse-based types
					// leave the bounds as they were.
					if (parameters?.GetParam("Position") is Point mousePosition)
					{
						// Both center-of-mouse types put the cursor at the horizontal middle of
						// the window; the vertical position is unchanged.
						if (defaultPositionType == NativeWindowDefaultPositionType.CenterOfMousePosition
							|| defaultPositionType == NativeWindowDefaultPositionType.CenterOfMousePositionCentered)
							mousePosition.X -= (int)(bounds.Width / 2.0);

						bounds.Location = mousePosition;

						// Only these two types are kept inside the working area of the mouse's
						// screen. LastSaved and CenterOfMousePosition are not clamped.
						if (defaultPositionType == NativeWindowDefaultPositionType.CenterOfMousePositionCentered
							|| defaultPositionType == NativeWindowDefaultPositionType.MousePosition)
						{
							var screenMouse = plugin.Window.Screen.AllScreens.SingleOrDefault(x => x.Bounds.Contains(plugin.Window.Mouse.Position))
											?? plugin.Window.Screen.PrimaryScreen;

							// Bottom and right are fixed before left and top, so a window larger
							// than the working area ends up aligned to its top-left. Example:
							// bottom 1040, Y 900, height 300: Y becomes 740.
							if (bounds.Bottom > screenMouse.WorkingArea.Bottom)
								bounds.Y -= bounds.Bottom - screenMouse.WorkingArea.Bottom;

							if (bounds.Right > screenMouse.WorkingArea.Right)
								bounds.X -= bounds.Right - screenMouse.WorkingArea.Right;

							if (bounds.Left < screenMouse.WorkingArea.Left)
								bounds.X = screenMouse.WorkingArea.Left;

							if (bounds.Top < screenMouse.WorkingArea.Top)
								bounds.Y = screenMouse.WorkingArea.Top;
						}

						// TopLimit is applied last, so it can push the window back below a
						// working-area bottom it was just fitted to.
						if (parameters?.GetParam("TopLimit") is int topLimit)
						{
							if (bounds.Top < topLimit)
								bounds.Y = topLimit;
						}

						plugin.Window.Bounds = bounds;
					}
					break;
			}
		}

		/// <summary>
		/// Only windows in Normal state are checked. A window whose bounds intersect no screen gets
		/// default sizing and positioning again, without parameters. Any exception is logged.
		/// </summary>
		internal void DragWindowToActiveScreenIfNeed(IPlugin plugin)
		{
			try
			{
				if (plugin == null ||
					plugin.Window.WindowState != NativeWindowState.Normal)
					return;

				var needCenter = false;

				var bounds = plugin.Window.Bounds;
				if (bounds.Width == 0 || bounds.Height == 0)
					needCenter = false;

				//window on another screen
				if (!needCenter)
				{
					var intersects = false;
					var screens = Application.Instance.Screen.AllScreens;
					foreach (var scr in screens)
					{
						if (scr.Bounds.IntersectsWith(bounds))
						{
							intersects = true;
							break;
						}
					}
					needCenter = !intersects;
				}

				if (needCenter)
				{
					Core.Instance.Loggers.Log($"Plugin {plugin.Name} : using old placement algorithms!", LoggingLevel.System);
					HandleFullScreenModeOnPlacement(plugin);
					HandlePositionOnPlacement(plugin);
				}
			}
			catch (Exception e)
			{
				Core.Instance.Loggers.Log(e);
			}
		}

		/// <summary>
		/// Derives the default unit size from the terminal window bounds. Example: 1920x1080 gives
		/// scales 6 and 4, so width 1920/6 = 320 and, with no control center, height (1080-51)/4 =
		/// 257 by integer division.
		/// </summary>
		private static void OnTerminalBoundChanged()
		{
			Rectangle terminalBound = Application.Instance.SettingsManager.ActiveWindowBound;
			Size terminalScale = ConvertScreenSizeToScales(terminalBound.Width, terminalBound.Height);

			DefaultUnitSize.Width = terminalBound.Width / terminalScale.Width;

			var controlCenterHeight = Application.Instance.ControlCenter != null
				? Application.Instance.ControlCenter.Window.Bounds.Height
				: ControlCenterDefaultHeight;

			DefaultUnitSize.Height = (terminalBound.Height - controlCenterHeight) / terminalScale.Height;
		}

		/// <summary>
		/// Height subtracted in OnTerminalBoundChanged when no control center exists yet.
		/// </summary>
		const int ControlCenterDefaultHeight = 51;

		/// <summary>
		/// Picks a column count from the width and a row count from the height, each threshold
		/// being an inclusive upper bound, then adds columns for very wide ratios. Example:
		/// 3440x1440 gives 9 and 6; the ratio is about 2.39, so the width scale becomes 10.
		/// </summary>
		private static Size ConvertScreenSizeToScales(int width, int height)
		{
			int widthScale;
			if (width <= 1366)
				widthScale = 5;
			else if (width <= 1920)
				widthScale = 6;
			else if (width <= 2560)
				widthScale = 8;
			else if (width <= 3440)
				widthScale = 9;
			else if (width <= 3840)
				widthScale = 10;
			else if (width <= 5120)
				widthScale = 12;
			else if (width <= 6144)
				widthScale = 14;
			else if (width <= 7680)
				widthScale = 16;
			else
				widthScale = 18;

			int heightScale;
			if (height <= 1080)
				heightScale = 4;
			else if (height <= 1440)
				heightScale = 6;
			else if (height <= 2160)
				heightScale = 8;
			else if (height <= 2880)
				heightScale = 10;
			else if (height <= 4320)
				heightScale = 14;
			else
				heightScale = 16;

			// The clamp below matters only for width: 18 plus 2 would give 20.
			double aspectRatio = (double)width / height;
			if (aspectRatio >= 3.2)
				widthScale += 2;
			else if (aspectRatio >= 2.2)
				widthScale += 1;

			// можно скорректировать в безопасные пределы
			widthScale = Math.Clamp(widthScale, 5, 18);
			heightScale = Math.Clamp(heightScale, 4, 16);

			return new Size(widthScale, heightScale);
		}

		/// <summary>
		/// Returns the smallest free number starting at 1. Example: with "Workspace #1" and
		/// "Workspace #3" present it returns "Workspace #2".
		/// </summary>
		string GetDefaultWorkspaceName()
		{
			// generating name in new format
			int count = 1;
			while (Workspaces.FirstOrDefault(x => x.Name == $"Workspace #{count.ToString()}") != null)
				count++;
			return "Workspace #" + count.ToString();
		}

		/// <summary>
		/// Each group runs in its own try block, so an exception in one group skips only the rest
		/// of that group. The last block detects when the active workspace's GUI has finished
		/// loading.
		/// </summary>
		void OnSyncTimer()
		{
			try
			{
				if (Workspaces != null)
					foreach (Workspace item in Workspaces)
						item.OnAsyncTimer();
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "There are some errors in timer event in workspaces.");
			}

			try
			{
				if (cachingPluginsCollection != null)
					foreach (KeyValuePair<string, IPlugin> item in cachingPluginsCollection)
						item.Value.OnAsyncTimer();
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "There are some errors in timer event in caching plugins.");
			}

			try
			{
				if (permanentPluginsCollection != null)
					foreach (var plugin in permanentPluginsCollection)
						plugin.OnAsyncTimer();
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "There are some errors in timer event in permanent plugins.");
			}


			try
			{
				if (activeWorkspace != null && !this.isGUILoaded)
					if (this.activeWorkspace.State == WorkspaceState.Initialized)
					{
						// A workspace with no plugins never counts as loaded, so
						// MovePluginsFromOffScreen is not called for it.
						var isAllPluginsLoaded = false;
						foreach (var item in activeWorkspace.Plugins)
						{
							if (item.PluginState >= PluginState.BeforeShow)
								isAllPluginsLoaded = true;
							else
							{
								isAllPluginsLoaded = false;
								break;
							}
						}
						this.isGUILoaded = isAllPluginsLoaded;

						// Invoke is synchronous, so the timer thread waits for the off-screen
						// check to finish.
						if (isAllPluginsLoaded)
							Dispatcher.Invoke(() => ActiveWorkspaceAllPluginsLoaded());
					}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "There are some errors in ActiveWorkspaceAllPluginsLoaded in workspaces.");
			}
		}

		/// <summary>
		/// Same walk as the timer: workspaces, then cached plugins, then permanent plugins, each
		/// collection checked for null.
		/// </summary>
		void OnSettingsChanged()
		{
			if (this.Workspaces != null)
				foreach (Workspace item in Workspaces)
					item.UpdateSettings();

			if (cachingPluginsCollection != null)
				foreach (KeyValuePair<string, IPlugin> item in cachingPluginsCollection)
					item.Value.UpdateSettings();

			if (this.permanentPluginsCollection != null)
				foreach (IPlugin item in this.permanentPluginsCollection)
					item.UpdateSettings();
		}

		/// <summary>
		/// Init settings for plugin.
		/// </summary>
		private static void InitSettings(IPlugin plugin)
		{
			// Settings are taken from the user defaults folder first, then from the shipped
			// defaults. When neither file exists the plugin keeps its current settings.
			if (plugin == null)
				return;

			double xmlVer = 0;

			try
			{
				string pathFile = Path.Combine(FilesHelper.PathUserDefaultPluginSettingsFolder, plugin.PluginInfo.DefaultsFolderName, Constants.DefaultSettings);
				if (!File.Exists(pathFile))
				{
					pathFile = Path.Combine(FilesHelper.PathDefaultsPluginSettingsFolder, plugin.PluginInfo.DefaultsFolderName, Constants.DefaultSettings);
					if (!File.Exists(pathFile))
						return;
				}

				// The file version is written into xmlVer but not used afterwards. Any exception
				// from here on is logged and no settings are assigned.
				var settings = Serializer.DeserializeXML(pathFile, ref xmlVer, GUISettingsItemsFabric.DesserrializationFabric).ConvertAll(x => (SettingItem)x);
				SettingItemGroup themeGroup = settings.GetItemByName("ColorTheme") as SettingItemGroup;

				List<SettingItem> positionGroup = themeGroup?.Value as List<SettingItem>;
				if (positionGroup != null)
				{
					Rectangle bounds = default;

					SettingItem xItem = positionGroup.GetItemByName("X");
					if (xItem != null)
						bounds.X = (int)xItem.Value;

					SettingItem yItem = positionGroup.GetItemByName("Y");
					if (yItem != null)
						bounds.Y = (int)yItem.Value;

					SettingItem widthItem = positionGroup.GetItemByName("Width");
					if (widthItem != null)
						bounds.Width = (int)widthItem.Value;

					SettingItem heightItem = positionGroup.GetItemByName("Height");
					if (heightItem != null)
						bounds.Height = (int)heightItem.Value;

					if (bounds.Width == 0 || bounds.Height == 0)
					{
						bounds = Application.Instance.SettingsManager.ActiveWindowBound;
					}

					// The target area is the terminal bounds minus a strip of the control center's
					// default height at the top.
					var terminalBound = Application.Instance.SettingsManager.ActiveWindowBound;
					terminalBound.Y += Application.Instance.ControlCenter.DefaultSize.Height;
					terminalBound.Height -= Application.Instance.ControlCenter.DefaultSize.Height;

					// The scale factors map the saved bounds onto the current terminal area.
					// Example: a saved width of 1920 on a 2560-wide area gives 2560/1920 ≈ 1.33.
					double scaleX = (double)terminalBound.Width / bounds.Width;
					double scaleY = (double)terminalBound.Height / bounds.Height;

					int sizeW = 0;
					int sizeH = 0;
					int posX = 0;
					int posY = 0;

					SettingItem sizeWItem = positionGroup.GetItemByName("IsMaximized");
					if (sizeWItem != null)
						sizeW = (int)sizeWItem.Value;

					SettingItem sizeHItem = positionGroup.GetItemByName("IsMinimized");
					if (sizeHItem != null)
						sizeH = (int)sizeHItem.Value;

					SettingItem nameFileItem = positionGroup.GetItemByName("IsMinimizedToTaskBar");
					if (nameFileItem != null)
						posX = (int)nameFileItem.Value;

					SettingItem folderNameItem = positionGroup.GetItemByName("MouseX");
					if (folderNameItem != null)
						posY = (int)folderNameItem.Value;

					SettingItem entryMethodItem = positionGroup.GetItemByName("MouseY");
					if (entryMethodItem != null)
						_ = (int)entryMethodItem.Value;

					SettingItem topLimitItem = positionGroup.GetItemByName("TopLimit");
					if (topLimitItem != null)
						_ = (int)topLimitItem.Value;

					SettingItem isFloatingItem = positionGroup.GetItemByName("TopLimit");
					if (isFloatingItem != null)
						_ = (int)isFloatingItem.Value;

					SettingItem floatingItem = positionGroup.GetItemByName("IsFloating");
					if (floatingItem != null)
						_ = (int)floatingItem.Value;

					sizeW = (int)Math.Round(sizeW * scaleX);
					sizeH = (int)Math.Round(sizeH * scaleY);

					// A coordinate is taken relative to the saved origin, scaled, then offset by
					// the area's origin. Example: saved left 0, value 960, scale 1.33, area left 0
					// gives 1280.
					var left = posX - bounds.Left;
					posX = (int)Math.Round(terminalBound.Left + left * scaleX);

					var top = posY - bounds.Top;
					posY = (int)Math.Round(terminalBound.Top + top * scaleY);

					plugin.Window.Bounds = new Rectangle(posX, posY, sizeW, sizeH);
				}

				// Settings are assigned even when the file has no position group.
				plugin.Settings = settings;
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		/// <summary>
		/// Both shortcut methods pass straight to the window factory and need Initialize to have
		/// run.
		/// </summary>
		public string CreateRelativeShortcut(string destinationPath, string name, string argument, string relativeStartupPath)
		{
			return nativeWindowFactory.CreateRelativeShortcut(destinationPath, name, argument, relativeStartupPath);
		}

		public void CreateShortcut(string destinationPath, string name, string argument, string startupPath = "")
		{
			nativeWindowFactory.CreateShortcut(destinationPath, name, argument, startupPath);
		}

		/// <summary>
		/// Raises WindowCreated with the plugin that has just finished initializing.
		/// </summary>
		void InvokeWindowsManagerEvent(IPlugin plugin)
		{
			windowsManagerEventHandler.InvokeSafely(this, new WindowsManagerEventArgs { Plugin = plugin });
		}

		/// <summary>
		/// The collections are used without null checks, so this needs Initialize to have run and
		/// Dispose not yet.
		/// </summary>
		public void Localize()
		{
			foreach (Workspace item in Workspaces)
				item.Localize();

			foreach (IPlugin item in this.permanentPluginsCollection)
				((ILocalizable)item).Localize();

			foreach (KeyValuePair<string, IPlugin> item in this.cachingPluginsCollection)
				((ILocalizable)item.Value).Localize();
		}

		/// <summary>
		/// Order: workspaces, cached plugins, permanent plugins, then the window factory that
		/// created their windows. Each disposal failure is logged and the loop goes on. The control
		/// center is not disposed here.
		/// </summary>
		public void Dispose()
		{
			// Unsubscribing with a new delegate works because delegates compare equal by target
			// and method.
			Application.Instance.OnAsyncTimer -= new System.Action(OnSyncTimer);
			Application.Instance.UpdateSettings -= new System.Action(OnSettingsChanged);

			this.dispatcher = null;

			if (this.Workspaces != null)
			{
				foreach (Workspace item in Workspaces)
					try
					{
						item.Dispose();
					}
					catch (Exception ex)
					{
						Core.Instance.Loggers.Log(ex);
					}
				this.Workspaces.Clear();
				this.Workspaces = null;
			}

			if (cachingPluginsCollection != null)
			{
				foreach (IPlugin item in cachingPluginsCollection.Values)
					try
					{
						// Detached first so PluginBeforeDispose does not build a new collection
						// copy for each plugin disposed.
						item.BeforeDispose -= PluginBeforeDispose;
						item.Dispose();
					}
					catch (Exception ex)
					{
						Core.Instance.Loggers.Log(ex);
					}

				cachingPluginsCollection.Clear();
				cachingPluginsCollection = null;
			}

			if (this.permanentPluginsCollection != null)
			{
				foreach (IPlugin item in this.permanentPluginsCollection)
				{
					if (item != Application.Instance.ControlCenter)
						try
						{
							item.BeforeDispose -= PluginBeforeDispose;
							item.Dispose();
						}
						catch (Exception ex)
						{
							Core.Instance.Loggers.Log(ex);
						}
				}
				this.permanentPluginsCollection.Clear();
				this.permanentPluginsCollection = null;
			}

			// Factory events are detached before the factory is disposed.
			if (this.nativeWindowFactory != null)
			{
				nativeWindowFactory.SystemTimeChanged -= OnTimeChanged;
				nativeWindowFactory.PowerModeChanged -= OnPowerModeChanged;
				nativeWindowFactory.Dispose();
			}
			nativeWindowFactory = null;
		}

		/// <summary>
		/// Runs when a window move ends. If the dragged window is over another plugin's area, it is
		/// bound to it: an existing bread-crumbs plugin is populated with it, and any other area
		/// gets a new bread-crumbs plugin at the target's bounds holding both. The helper window is
		/// closed either way.
		/// </summary>
		void DraggingToArea(INativeWindow win)
		{
			try
			{
				if (draggingPlugin != null &&
					draggingPlugin.Window.WindowState == NativeWindowState.Normal)
				{
					var targetArea = GetAreaToPluginDragging(draggingPlugin.Window, draggingPlugin, draggingPlugin.Window.Mouse.Position);
					if (targetArea == null)
						return;

					if (targetArea.Name == Constants.BreadCrumbsPlugins)
					{
						targetArea.Populate(new PluginParameters(Constants.BreadCrumbsPluginParametersSource, draggingPlugin));
					}
					else
					{
						var createInitialInfo = new CreatePluginInitialInfo();
						createInitialInfo.Bounds = targetArea.Window.Bounds;

						Application.Instance.CommandsProcessor.ProcessApplicationCommand(new ApplicationCommandOpenPlugin
						{
							Name = Constants.BreadCrumbsPlugins,
							CreatePluginInitialInfo = createInitialInfo,
							Parameters = new PluginParameters(Constants.BreadCrumbsPluginParametersSource, new List<IPlugin>() { targetArea, draggingPlugin })
						});
					}
				}

				if (resizingPlugin != null)
				{
					resizingPlugin.Window.Close();
					resizingPlugin = null;
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
			finally
			{
				// Cleared even after an exception, so the next drag starts fresh.
				draggingPlugin = null;
			}
		}

		/// <summary>
		/// Runs when a window move starts. Only a BindAll plugin of the active workspace is
		/// remembered, and only when the bread-crumbs plugin is registered.
		/// </summary>
		void DraggingFromArea(INativeWindow win)
		{
			if (!isNeedCheckFullScreenAfterBind)
				return;

			var workspacePlugin = this.activeWorkspace.Plugins.FirstOrDefault(x => x.Window == win);
			if (workspacePlugin != null && workspacePlugin.PluginInfo.WindowParameters.BindingBehaviour == BindingBehaviour.BindAll)
				draggingPlugin = workspacePlugin;
		}

		/// <summary>
		/// Runs on every location change of the dragged window and keeps one helper plugin
		/// (Constants.BreadCrumbsPlugins_SJ) over the area under the cursor. The branches cover
		/// staying over the same area, leaving an area, entering one from none, and switching
		/// between two.
		/// </summary>
		void ResizingPluginByArea(INativeWindow win)
		{
			try
			{
				if (activeWorkspace == null || draggingPlugin == null)
					return;

				if (win != draggingPlugin.Window)
					return;

				var area = GetAreaToPluginDragging(win, draggingPlugin, draggingPlugin.Window.Mouse.Position);

				// While over the same area, the helper is opened only if none exists yet. It is
				// closed once the cursor is over no area.
				if (area == populateWindow)
				{
					if (area != null && resizingPlugin == null)
					{
						Application.Instance.CommandsProcessor.ProcessApplicationCommand(new ApplicationCommandOpenPlugin
						{
							Name = Constants.BreadCrumbsPlugins_SJ,
							Parameters = new PluginParameters(Constants.BreadCrumbsPluginsBounds_SJ, area.Window.Bounds.Location)
								.Add(Constants.WindowDefaultSizeType.SizePropertyName, area.Window.Bounds.Size),
							CommandCallback = SetFullScreenToPlugin
						});
					}
					else if (area == null && resizingPlugin != null)
					{
						resizingPlugin.Window.Close();
						resizingPlugin = null;
					}
				}
				else if (area == null && populateWindow != null)
				{
					// Leaving an area closes the helper.
					if (resizingPlugin != null)
					{
						resizingPlugin.Window.Close();
						resizingPlugin = null;
					}
				}
				else if (area != null && populateWindow == null)
				{
					// Entering an area from none opens a helper at that area's location and size.
					Application.Instance.CommandsProcessor.ProcessApplicationCommand(new ApplicationCommandOpenPlugin
					{
						Name = Constants.BreadCrumbsPlugins_SJ,
						Parameters = new PluginParameters(Constants.BreadCrumbsPluginsBounds_SJ, area.Window.Bounds.Location)
							.Add(Constants.WindowDefaultSizeType.SizePropertyName, area.Window.Bounds.Size),
						CommandCallback = SetFullScreenToPlugin
					});
				}
				else
				{
					// Moving straight from one area to another opens a helper for the new area.
					// The callback then replaces resizingPlugin.
					Application.Instance.CommandsProcessor.ProcessApplicationCommand(new ApplicationCommandOpenPlugin
					{
						Name = Constants.BreadCrumbsPlugins_SJ,
						Parameters = new PluginParameters(Constants.BreadCrumbsPluginsBounds_SJ, area.Window.Bounds.Location)
							.Add(Constants.WindowDefaultSizeType.SizePropertyName, area.Window.Bounds.Size),
						CommandCallback = SetFullScreenToPlugin
					});
				}

				// Remembered so the next event can tell entering from staying.
				populateWindow = area;
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		/// <summary>
		/// Callback of the helper-open command. It stores the helper and brings the dragged window
		/// back in front of it.
		/// </summary>
		void SetFullScreenToPlugin(IPlugin plugin)
		{
			resizingPlugin = plugin;
			if (draggingPlugin != null)
				draggingPlugin.Window.BringToFront();
		}

		/// <summary>
		/// Holding F7 or F8 disables binding. Candidates must allow binding, share the dragged
		/// window's virtual desktop, and not be the dragged window, a child, the Aurora
		/// bread-crumbs plugin or minimized. The first match in workspace order wins; any exception
		/// is logged and null is returned.
		/// </summary>
		IPlugin GetAreaToPluginDragging(INativeWindow window, IPlugin draggingPlugin, Point cursor)
		{
			IPlugin result = null;
			if (window != null)
				if (window.KeyBoard.IsKeyDown(NativeKey.F7) || window.KeyBoard.IsKeyDown(NativeKey.F8))
					return result;

			try
			{
				var draggingWindowDesktopId = window.GetWindowDesktopId();

				for (var i = 0; i < activeWorkspace.Plugins.Length; i++)
				{
					if (this.activeWorkspace.Plugins[i].PluginInfo.WindowParameters.BindingBehaviour == BindingBehaviour.None)
						continue;
					if (this.activeWorkspace.Plugins[i].Window.GetWindowDesktopId() != draggingWindowDesktopId)
						continue;
					if (window == this.activeWorkspace.Plugins[i].Window)
						continue;
					if (this.activeWorkspace.Plugins[i].ChildMode)
						continue;
					if (this.activeWorkspace.Plugins[i].PluginInfo.Name == Constants.BreadCrumbsPluginsAurora)
						continue;
					if (this.activeWorkspace.Plugins[i].Window.WindowState != NativeWindowState.Minimized)
						if (CheckPluginOnArea(window, this.activeWorkspace.Plugins[i], cursor))
						{
							result = this.activeWorkspace.Plugins[i];
							break;
						}
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}

			return result;
		}

		/// <summary>
		/// Only a strip along the top of the area window counts: 55 px high for the bread-crumbs
		/// plugin, 30 px otherwise, then grown by 10 px on each side. Example: area (100,200) width
		/// 400 gives (90,190,420,50); cursor y 239 is inside, 240 is not.
		/// </summary>
		static bool CheckPluginOnArea(INativeWindow draggingWindow, IPlugin area, Point cursor)
		{
			var dragBounds = draggingWindow.Bounds;
			var areaBounds = area.Window.Bounds;
			if (area.Name == Constants.BreadCrumbsPlugins)
				areaBounds.Height = 55;
			else
				areaBounds.Height = 30;
			areaBounds.Inflate(10, 10);

			if (areaBounds.Contains(cursor))
				return true;
			return false;
		}

		/// <summary>
		/// Runs Add synchronously on the dispatcher. The result is null when the created plugin
		/// does not implement IBrowser.
		/// </summary>
		public IBrowser CreateBrowser(string url = null)
		{
			IBrowser result = null;
			this.dispatcher.Invoke(() => result = this.Add(Constants.WebBrowser, new PluginParameters(Constants.BrowserUrlKey, url)) as IBrowser);
			return result;
		}

		/// <summary>
		/// Called on the dispatcher from the ActiveWorkspace setter, with the file the workspace
		/// was loaded from.
		/// </summary>
		void SetStateActiveToActiveWorkspace()
		{
			this.activeWorkspace.Load(this.activeWorkspace.FileName, false, false);
		}

		/// <summary>
		/// Called from the ActiveWorkspace setter while activeWorkspace still refers to the
		/// outgoing workspace.
		/// </summary>
		void SetStateInnactiveToActiveWorkspace()
		{
			this.activeWorkspace.Save(); // save only for caching
			this.activeWorkspace.Unload();
		}

		/// <summary>
		/// Called once per activation, after OnSyncTimer sees every plugin at BeforeShow or later.
		/// </summary>
		void ActiveWorkspaceAllPluginsLoaded()
		{
			this.MovePluginsFromOffScreen();
		}
	}
}
