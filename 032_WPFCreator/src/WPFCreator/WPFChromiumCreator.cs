/*
 * Supplies the platform's native layer on WPF with an embedded Chromium browser: windows, dialogs,
 * dispatchers, sound, context menus, combo popups, screenshots, shortcuts and system events. A
 * static constructor starts Chromium once and loads the shared menu and combo style dictionaries,
 * which OnThemeChanged later rewrites in place. SetParent and ResetParent move a window's root
 * grid into and out of a parent window's content and pair their event subscriptions. CreateMenu
 * builds WPF menus from platform menu items, including an overflow submenu and lazily loaded
 * children. The instance subscribes to static system events in its constructor and unsubscribes in
 * Dispose.
 */
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using TradingPlatform.BusinessLayer;
using Application = TradingPlatform.PresentationLayer.Plugins.Application;
using CefSharp;
using CefSharp.Wpf;
using Microsoft.Win32;
using NAudio.Wave;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;
using System.Windows.Threading;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using WPFChromiumCreator;
using Color = System.Windows.Media.Color;
using ContextMenu = System.Windows.Controls.ContextMenu;
using Core = TradingPlatform.BusinessLayer.Core;
using FontFamily = System.Windows.Media.FontFamily;
using ListView = System.Windows.Controls.ListView;
using ListViewItem = System.Windows.Controls.ListViewItem;
using Path = System.IO.Path;
using Clipboard = System.Windows.Clipboard;

namespace WPFCreator
{
	public sealed partial class WPFChromiumCreator : INativeWindowFactory, IPlaySound, IDisposable, IThemeChanged, IMakeScreenshot
	{
		/// <summary>
		/// Same Ubuntu family as the static combo entry, built per instance and applied to every
		/// MenuItem created in CreateMenu.
		/// </summary>
		private readonly FontFamily menuFontFamily;
		/// <summary>
		/// Owned by this instance and released in Dispose.
		/// </summary>
		private readonly SoundSystem soundSystem;

		/// <summary>
		/// Static, so the instance properties below read and write one value shared by all
		/// creators.
		/// </summary>
		internal static bool useSoftwareRenderMode = false;
		internal static bool independentWindows = false;

		/// <summary>
		/// Null when the embedded XAML resource is missing; the display methods then leave their
		/// default styles in place.
		/// </summary>
		internal static ResourceDictionary ContextMenuResourceDictionaryStyle { get; set; }
		internal static ResourceDictionary ComboBoxResourceDictionaryStyle { get; set; }

		/// <summary>
		/// Runs once per application domain before first use, so Chromium is set up before any
		/// browser window can be created.
		/// </summary>
		static WPFChromiumCreator()
		{
			InitializeCef();
			ContextMenuResourceDictionaryStyle = LoadStyle("WPFChromiumCreator.NorriRiaContextMenu.xaml");
			ComboBoxResourceDictionaryStyle = LoadStyle("WPFChromiumCreator.NorriRiaComboBox.xaml");
			var ubuntuFamily = new FontFamily(new Uri("file:///" + Path.GetDirectoryName(FilesHelper.UbuntuBFontFile).Replace("\\", "/") + "/"), "./#Ubuntu");
			ComboBoxResourceDictionaryStyle["UbuntuRegular"] = ubuntuFamily;
		}


		/// <summary>
		/// Builds the Chromium settings and calls Cef.Initialize once; the IsInitialized check
		/// makes later calls return at once.
		/// </summary>
		private static void InitializeCef()
		{
			if (Cef.IsInitialized == true) return;

			var cefSettings = new CefSettings();

			cefSettings.SetOffScreenRenderingBestPerformanceArgs();

			cefSettings.CefCommandLineArgs.Add("enable-experimental-web-platform-features", "1");
			cefSettings.CefCommandLineArgs.Add("disable-extensions", "1");
			cefSettings.CefCommandLineArgs.Add("disable-pdf-extension", "1");
			cefSettings.CefCommandLineArgs.Add("allow-file-access-from-files", "1");

			// Chromium logs verbosely only when the platform's own log level is Verbose.
			cefSettings.LogSeverity = Core.Instance.Loggers.CurrentLogLevel == LoggingLevel.Verbose
				? LogSeverity.Verbose
				: LogSeverity.Default;

			// Goes from the parent of the executing folder up two more levels, then into Logs\Cef,
			// creating the folder when absent.
			string logsPath = Path.Combine(Directory.GetParent(Const.EXECUTING_FOLDER).FullName, "..\\..\\", "Logs", "Cef");
			if (!Directory.Exists(logsPath))
				Directory.CreateDirectory(logsPath);
			cefSettings.LogFile = Path.Combine(logsPath, "CefLogs.log");
			cefSettings.CefCommandLineArgs.Add("disable-direct-write", "1");

			cefSettings.CefCommandLineArgs.Add("disable-features", "PrivateNetworkAccessForNavigations");
			var currentLoc = Assembly.GetExecutingAssembly().Location;
			// The browser subprocess is expected next to this assembly, not next to the host
			// executable.
			cefSettings.BrowserSubprocessPath = Path.Combine(Path.GetDirectoryName(currentLoc), "CefSharp.BrowserSubprocess.exe");
			cefSettings.RootCachePath = Path.Combine(Const.TEMP_PATH, "CefCache");
			cefSettings.ChromeRuntime = false;

			Cef.Initialize(cefSettings);
		}

		/// <summary>
		/// Reads an embedded XAML resource by its manifest name; returns null when the resource is
		/// absent or does not parse into a ResourceDictionary.
		/// </summary>
		static ResourceDictionary LoadStyle(string xamlSource)
		{
			var stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(xamlSource);
			return stream == null ? null : System.Windows.Markup.XamlReader.Load(stream) as ResourceDictionary;
		}

		/// <summary>
		/// Reverses SetParent: it unhooks the parent's StateChanged and Closed handlers, takes the
		/// grid out of the parent's content, and makes it the window's own content again.
		/// </summary>
		internal static void ResetParent(MitanoWPFWindow wpfWin)
		{
			if (wpfWin.Layout == null)
				throw new ArgumentException("SetParent error: Window has not child content");

			var parentWindow = System.Windows.Window.GetWindow((DependencyObject)((WPFLayout)wpfWin.Layout).FrameworkElement);
			// Read before the grid moves and written back at the end, so the detached window keeps
			// the bounds it reported while embedded.
			var oldBounds = wpfWin.Bounds;

			if (parentWindow != null)
			{
				parentWindow.StateChanged -= wpfWin.OnParentWindowStateChanged;
				parentWindow.Closed -= wpfWin.OnParentWindowClosed;
				((Grid)parentWindow.Content).Children.Remove(((WPFLayout)wpfWin.Layout).FrameworkElement);
			}

			// Drops any margin binding first; otherwise the binding would keep overriding the
			// reset margin on the next line.
			System.Windows.Data.BindingOperations.ClearBinding(((WPFLayout)wpfWin.Layout).FrameworkElement, FrameworkElement.MarginProperty);
			wpfWin.Layout.Margin = new NativeThickness();
			wpfWin.Content = ((WPFLayout)wpfWin.Layout).FrameworkElement;
			// Layout is cleared only after its element has been put back, since the element is
			// reached through Layout.
			wpfWin.Layout = null;
			wpfWin.Bounds = oldBounds;
			wpfWin.ChildMode = false;
		}

		internal static System.Windows.Media.SolidColorBrush GetBrush(System.Drawing.Color color)
		{
			// Copies the alpha and the RGB channels one to one into a frozen-free WPF brush.
			return new System.Windows.Media.SolidColorBrush(Color.FromArgb(color.A, color.R, color.G, color.B));
		}

		public event Action SystemTimeChanged;
		public event Action<PowerModes> PowerModeChanged;
		public bool UseSoftwareRenderMode { get => useSoftwareRenderMode; set => useSoftwareRenderMode = value; }
		public bool IndependentWindows { get => independentWindows; set => independentWindows = value; }
		public INativeScreens Screen => WPFScreen.Instance;

		/// <summary>
		/// Subscribes to static SystemEvents, which keep this instance reachable until Dispose
		/// unsubscribes.
		/// </summary>
		public WPFChromiumCreator()
		{
			SystemEvents.TimeChanged += SystemEvents_TimeChanged;
			SystemEvents.PowerModeChanged += SystemEvents_PowerModeChanged;
			menuFontFamily = new FontFamily(new Uri("file:///" + Path.GetDirectoryName(FilesHelper.UbuntuBFontFile).Replace("\\", "/") + "/"), "./#Ubuntu");
			soundSystem = new SoundSystem();
		}

		public long GetLastInputTime()
		{
			return IdleTimeFinder.GetIdleTime();
		}

		public INativeDispatcher CreateNativeDispatcher()
		{
			return new WindowsDispatcher();
		}

		public IOpenFileDialogNative CreateNativeOpenFileDialog()
		{
			return new OpenFileDialogNative();
		}

		public ISaveFileDialogNative CreateNativeSaveFileDialog()
		{
			return new SaveFileDialogNative();
		}

		public INativeSystemParameters CreateSystemParameters()
		{
			return new WindowsSystemParameters();
		}

		/// <summary>
		/// Checks run in order: Popup, then PopupMenu, then resizable containers; any other
		/// parameters give a plain MitanoWPFWindow.
		/// </summary>
		public INativeWindow CreateNativeWindow(NativeWindowParameters windowParameters)
		{
			if (windowParameters.WindowBehavior == NativeWindowBehavior.Popup)
				return new WPFPopupEditingWindow(windowParameters);
			else if (windowParameters.WindowBehavior == NativeWindowBehavior.PopupMenu)
				return new WPFPopupWindow(windowParameters);
			else if (windowParameters.ContainerPluginWithResizeChilds)
				return new BindResizableWindow(windowParameters);
			else
				return new MitanoWPFWindow(windowParameters);
		}

		/// <summary>
		/// Acts only on a change of state: closing when a full-screen window exists and fullscreen
		/// is false, creating one when none exists and fullscreen is true; other calls do nothing.
		/// </summary>
		public void SetFullScreenMode(IPlugin win, bool fullscreen)
		{
			if (FullScreenWindow.Instance != null && !fullscreen)
			{
				FullScreenWindow.Instance.Close();
			}
			else if (FullScreenWindow.Instance == null && fullscreen)
			{
				FullScreenWindow.Instance = new FullScreenWindow(win);
				FullScreenWindow.Instance.Show();
				FullScreenWindow.Instance.Activate();
			}
		}

		/// <summary>
		/// Embeds a window's root grid into the parent's ActualContent, or detaches it when parent
		/// is null.
		/// </summary>
		public void SetParent(IPlugin win, IPlugin parent)
		{
			var window = (MitanoWPFWindow)win.Window;
			// When parent is null, this cast gives null and the window is detached below.
			// Otherwise both windows must be MitanoWPFWindow, or the cast throws.
			var parentWin = (MitanoWPFWindow)parent?.Window;

			if (parent == null)
			{
				ResetParent(window);
				return;
			}

			// setting window handler
			try
			{
				// Loads the window's native side first when needed; errors here are swallowed so
				// embedding still proceeds.
				if (!window.IsLoaded)
					window.CallWindowLoadedNative();
			}
			catch { }

			if (window.Content == null)
				throw new ArgumentException("SetParent error: Window has not content");

			// The grid is wrapped and then removed from the window, because a WPF element can have
			// only one parent before it is added elsewhere.
			window.Layout = new WPFLayout((Grid)window.Content);
			window.Content = null;
			// These subscriptions are the ones ResetParent removes, so the two methods must stay
			// in step.
			parentWin.StateChanged += window.OnParentWindowStateChanged;
			parentWin.Closed += window.OnParentWindowClosed;

			var element = ((WPFLayout)window.Layout).FrameworkElement;
			// The element carries its layout in Tag, linking the visual tree back to the wrapper.
			element.Tag = window.Layout;

			parentWin.ActualContent.Children.Add(element);
			window.ChildMode = true;
		}

		public void SetPluginAsTaskBar(IPlugin plugin, PluginInTaskBarState state)
		{
			var window = (MitanoWPFWindow)plugin.Window;

			// Enable docks the window as an app bar at the top edge; any other state passes None.
			WpfAppBar.AppBarFunctions.SetAppBar(window, state == PluginInTaskBarState.Enable ? WpfAppBar.ABEdge.Top : WpfAppBar.ABEdge.None, null, true);
		}

		public void PlaySound(string filepath)
		{
			soundSystem.PlaySound(filepath);
		}

		public void SaveScreentshotToClipboard(INativeWindow window)
		{
			try
			{
				// Only MitanoWPFWindow with content is captured; any other window returns without
				// touching the clipboard.
				if (window is MitanoWPFWindow wpfWindow && wpfWindow.ActualContent != null)
				{
					var element = wpfWindow.ActualContent;
					PresentationSource source = PresentationSource.FromVisual(element);

					// Size is the render size truncated to whole pixels at 96 DPI, so a 300.7 by
					// 200.4 element gives a 300 by 200 bitmap.
					var bmp = new RenderTargetBitmap((int)element.RenderSize.Width, (int)element.RenderSize.Height, 96, 96, PixelFormats.Default);
					var brush = new VisualBrush(element);
					var visual = new DrawingVisual();

					// The element is painted through a VisualBrush into a DrawingVisual, which
					// renders it at the origin rather than at its offset inside the window.
					var drawingContext = visual.RenderOpen();
					using (drawingContext)
					{
						drawingContext.DrawRectangle(brush, null, new System.Windows.Rect(new System.Windows.Point(0, 0),
							new System.Windows.Point(element.RenderSize.Width, element.RenderSize.Height)));
					}
					bmp.Render(visual);
					Clipboard.SetImage(bmp);
				}
			}
			catch (Exception e)
			{
				// Failures are logged and not rethrown.
				Core.Instance.Loggers.Log(e, "WPFChromiumCreator.SaveScreentshotToClipboard");
			}
		}

		public List<IPlugin> SelectPlugins(List<IPlugin> plugins, IPlugin initiator = null)
		{
			return PluginSelectorSystem.Select(plugins, initiator);
		}

		public void DisplayComboBox(IList<ComboItem> comboItems, System.Drawing.Point position, System.Drawing.Size size, Action callback)
		{
			// With nothing to show, the callback runs at once so the caller is not left waiting
			// for a close that never comes.
			if (comboItems == null || comboItems.Count == 0)
			{
				callback?.Invoke();
				return;
			}

			// StaysOpen false closes the popup on an outside click, and Escape closes it via the
			// KeyUp handler below.
			var popup = new Popup
			{
				Placement = PlacementMode.Absolute,
				HorizontalOffset = position.X,
				VerticalOffset = position.Y,
				PopupAnimation = PopupAnimation.None,
				StaysOpen = false,
				AllowsTransparency = true,
			};
			popup.KeyUp += (o, e) =>
			{
				if (e.Key == Key.Escape)
				{
					popup.IsOpen = false;
				}
			};

			var list = new ListView();
			if (ComboBoxResourceDictionaryStyle != null)
			{
				list.Resources.MergedDictionaries.Clear();
				list.Resources.MergedDictionaries.Add(ComboBoxResourceDictionaryStyle);
			}

			list.MinWidth = size.Width;
			list.MaxHeight = 500;

			// Closes the popup first, then either runs the item's action or asks for confirmation;
			// only OK or Yes runs the action, any other result does nothing.
			Action<ComboItem> onItemSelected = (comboItem) =>
			{
				popup.IsOpen = false;
				if (comboItem.SelectConfirmation != null)
				{
					comboItem.SelectConfirmation.Callback = (result) =>
					{
						switch (result)
						{
							case TradingPlatform.PresentationLayer.Plugins.MessageBoxResult.OK:
							case TradingPlatform.PresentationLayer.Plugins.MessageBoxResult.Yes:
								comboItem.Action?.Invoke();
								return;
						}
					};

					Application.Instance.Notifications.ShowMessageBox(comboItem.SelectConfirmation, null);
				}
				else
				{
					comboItem.Action?.Invoke();
				}
			};

			// Grouped items come first, ordered by each group's SortIndex; ungrouped items are
			// appended last without a separator before them.
			var withGroup = comboItems
				.Where(i => i.SeparatorGroup != null)
				.GroupBy(i => i.SeparatorGroup)
				.OrderBy(i => i.Key.SortIndex);
			IEnumerable<ComboItem> withoutGroup = comboItems
				.Where(i => i.SeparatorGroup == null);

			ListViewItem CreateSeparator()
			{
				var listViewItem = new ListViewItem();
				listViewItem.Content = new Line();
				listViewItem.Padding = new Thickness(0, 5, 0, 5);
				listViewItem.IsEnabled = false;
				return listViewItem;
			}

			ListViewItem CreateItem(ComboItem comboItem)
			{
				var item = new ListViewItem();
				// Lets Enter reach the item's KeyUp handler instead of being consumed by keyboard
				// navigation.
				KeyboardNavigation.SetAcceptsReturn(item, true);
				item.Content = comboItem.Title;
				item.IsEnabled = comboItem.Enabled;
				item.IsSelected = comboItem.Selected;

				item.Tag = comboItem.Tag;

				item.KeyUp += (o, e) =>
				{
					// Enter acts only on the selected item, matching a mouse click on it.
					if (e.Key == Key.Enter && ((ListViewItem)o).IsSelected)
						onItemSelected(comboItem);
				};
				item.MouseLeftButtonUp += (sender, e) => onItemSelected(comboItem);

				return item;
			}

			// Counts items placed so far across all groups, so a separator follows a group only
			// while items remain.
			int count = 0;
			foreach (var group in withGroup)
			{
				foreach (var comboItem in group)
				{
					list.Items.Add(CreateItem(comboItem));

					count++;
				}

				// For groups of 2 and 1 plus one ungrouped item (4 in all), the count reaches 2
				// and then 3, both below 4, so both groups get a separator; with no ungrouped
				// items the last group reaches the total and gets none.
				if (count < comboItems.Count)
				{
					list.Items.Add(CreateSeparator());
				}
			}

			foreach (var comboItem in withoutGroup)
			{
				list.Items.Add(CreateItem(comboItem));
			}

			list.ScrollIntoView(list.SelectedItem);
			// Showing is deferred to the dispatcher queue; the callback is attached to Closed, so
			// it fires on any close, including after a selection.
			System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
				{
					popup.Child = list;

					popup.IsOpen = true;
					list.Focus();

					popup.Closed += (o, e) => callback?.Invoke();
				}
				), Array.Empty<object>());
		}

		public void DisplayContextMenu(NativeContextMenu nativeMenu)
		{
			// A null or empty menu shows nothing and does not call OnClosedCallback.
			if (nativeMenu == null || nativeMenu.Items.Count == 0)
				return;

			var menu = new ContextMenu();
			CreateMenu(menu.Items, nativeMenu.Items);
			if (ContextMenuResourceDictionaryStyle != null)
			{
				menu.Resources.MergedDictionaries.Clear();
				menu.Resources.MergedDictionaries.Add(ContextMenuResourceDictionaryStyle);
			}
			// An explicit position is used only when set and different from the current mouse
			// position; otherwise the menu opens at the default placement.
			if (!nativeMenu.Position.IsEmpty && nativeMenu.Position != WPFMouse.Instance.Position)
			{
				menu.Placement = PlacementMode.Absolute;
				menu.VerticalOffset = nativeMenu.Position.Y;
				menu.HorizontalOffset = nativeMenu.Position.X;
			}
			menu.IsOpen = true;
			menu.Closed += (_, _) =>
			{
				// In case user closed ContextMenu (click somewhere else or press ESC), we need to notify Platform
				nativeMenu.OnClosedCallback?.InvokeSafely();
			};
		}

		/// <summary>
		/// Writes new brushes into the shared dictionaries, so menus and combo lists opened
		/// afterwards pick up the selected theme.
		/// </summary>
		public void OnThemeChanged()
		{
			var theme = Application.Instance.Themes.SelectedTheme;
			ContextMenuResourceDictionaryStyle["BackGroundColor"] = GetBrush(theme.ContextMenuBackColor);
			ContextMenuResourceDictionaryStyle["DisabledColor"] = GetBrush(theme.ContextMenuDisabledTextColor);
			ContextMenuResourceDictionaryStyle["HoverColor"] = GetBrush(theme.ContextMenuBackHoverColor);
			ContextMenuResourceDictionaryStyle["ForegroundTextColor"] = GetBrush(theme.ContextMenuTextColor);
			ContextMenuResourceDictionaryStyle["IconHoverColor"] = GetBrush(theme.ContextMenuTextColor);
			ContextMenuResourceDictionaryStyle["IconDisabledColor"] = GetBrush(theme.ContextMenuDisabledTextColor);
			ContextMenuResourceDictionaryStyle["CheckIconColor"] = GetBrush(theme.ContextMenuTextColor);
			ContextMenuResourceDictionaryStyle["CheckIconHoveredColor"] = GetBrush(theme.ContextMenuTextColor);
			ContextMenuResourceDictionaryStyle["CheckBoxHoveredColor"] = GetBrush(theme.ContextMenuBackColor);
			ContextMenuResourceDictionaryStyle["ChevronColor"] = GetBrush(theme.ContextMenuBackHoverColor);
			ContextMenuResourceDictionaryStyle["ChevronHoveredColor"] = GetBrush(theme.ContextMenuBackColor);

			ComboBoxResourceDictionaryStyle["Item.MouseOver.Background"] = GetBrush(theme.ContextMenuBackHoverColor);
			ComboBoxResourceDictionaryStyle["Item.SelectedInactive.Background"] = GetBrush(theme.ContextMenuBackColor);
			ComboBoxResourceDictionaryStyle["Item.SelectedActive.Background"] = GetBrush(theme.ContextMenuBackHoverColor);
			// Same hover colour at alpha 140 of 255, roughly 55 percent opaque, for keyboard
			// selection.
			ComboBoxResourceDictionaryStyle["Item.SelectedActiveByKeyboard.Background"] = GetBrush(System.Drawing.Color.FromArgb(140, theme.ContextMenuBackHoverColor));
			ComboBoxResourceDictionaryStyle["ListItem.Background"] = GetBrush(theme.ContextMenuBackColor);
			ComboBoxResourceDictionaryStyle["ForegroundTextColor"] = GetBrush(theme.ContextMenuTextColor);
		}

		/// <summary>
		/// Unsubscribing the static SystemEvents handlers drops the references they hold to this
		/// instance.
		/// </summary>
		public void Dispose()
		{
			soundSystem.Dispose();
			SystemEvents.TimeChanged -= SystemEvents_TimeChanged;
			SystemEvents.PowerModeChanged -= SystemEvents_PowerModeChanged;
		}

		/// <summary>
		/// Builds a .lnk that launches explorer.exe with the target as its argument, replacing any
		/// existing file of that name, and returns its path or null on error.
		/// </summary>
		public string CreateRelativeShortcut(string folderForShortCut, string shortCutName, string shortCutTarget, string iconPath)
		{
			try
			{
				var shortcutPath = Path.Combine(folderForShortCut, shortCutName + ".lnk");
				if (File.Exists(shortcutPath))
					File.Delete(shortcutPath);

				// CreateShortcut logs its own failures, so only errors from combining the path or
				// deleting the old file reach the null return.
				CreateShortcut("explorer.exe", shortcutPath, iconPath, shortCutTarget);

				return shortcutPath;
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
				return null;
			}
		}

		/// <summary>
		/// Uses the shell's COM link object; the working directory is the target's folder, and the
		/// first icon in iconPath is used.
		/// </summary>
		public void CreateShortcut(string targetPath, string shortCutPath, string iconPath, string arguments = "")
		{
			try
			{
				IShellLink link = (IShellLink)new ShellLink();
				link.SetPath(targetPath);
				link.SetWorkingDirectory(Path.GetDirectoryName(targetPath));
				link.SetIconLocation(iconPath, 0);
				link.SetArguments(arguments);
				((System.Runtime.InteropServices.ComTypes.IPersistFile)link).Save(shortCutPath, false);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		/// <summary>
		/// Joins three serial-number lookups, for baseboard, processor and operating system, with
		/// hyphens, in that fixed order.
		/// </summary>
		public string GetDeviceId()
		{
			var baseBoardSN = GetProcessorID("SerialNumber", "Win32_BaseBoard");
			var processorsSN = GetProcessorID("SerialNumber", "Win32_Processor");
			var osSN = GetProcessorID("SerialNumber", "Win32_OperatingSystem");

			var result = $"{baseBoardSN}-{processorsSN}-{osSN}";

			return result;
		}

		/// <summary>
		/// Fills a WPF item collection from platform items, recursing into children; callers pass
		/// the top-level menu's collection and receive nested submenus.
		/// </summary>
		private void CreateMenu(ItemCollection menuItems, List<NativeMenuItem> nativeItems)
		{
			// Item height is taken as about 28 pixels on the screen under the mouse, or on the
			// primary screen; for a 1080-pixel screen the overflow point is 1080 / 28 = 38.
			var screen = Screen.AllScreens.SingleOrDefault(s => s.Bounds.Contains(WPFMouse.Instance.Position));
			var height = screen != null ? screen.Bounds.Height : Screen.PrimaryScreen.Bounds.Height;
			// Close to MaxVisibleMenuItems
			int showInMoreIndex = height / 28;
			for (int i = 0; i < nativeItems.Count; i++)
			{
				var menuItem = nativeItems[i];
				// Skips hidden items and items whose children are all hidden; a non-null but empty
				// child list also counts as all hidden, so that item is skipped.
				if (!menuItem.Visible || (menuItem.Items != null && menuItem.Items.All(x => !x.Visible)))
				{
					continue;
				}

				// Show 'More' menu item if number of items higher that showInMoreIndex
				if (i == showInMoreIndex)
				{
					var moreMenuItem = new MenuItem();
					moreMenuItem.FontFamily = menuFontFamily;
					moreMenuItem.Header = "More...";
					menuItems.Add(moreMenuItem);
					menuItems = moreMenuItem.Items;
				}

				// Separator
				if (menuItem is NativeMenuSeparator)
				{
					var item = new Separator();
					menuItems.Add(item);
				}
				else
				{
					// Create MenuItem
					var item = new MenuItem();
					item.FontFamily = menuFontFamily;
					item.Header = menuItem.Text;
					item.Tag = menuItem.Tag;
					item.IsChecked = menuItem.Checked;
					item.IsEnabled = menuItem.Enabled;
					item.ToolTip = menuItem.TooltipKey;
					item.StaysOpenOnClick = menuItem.ClickType == NativeMenuClickType.KeepMenuOpen;
					item.IsCheckable = menuItem.IsCheckable;
					if (menuItem.ImagePath != null)
					{
						if(File.Exists(menuItem.ImagePath))
						{
							item.Icon = new System.Windows.Controls.Image()
							{
								Source = new BitmapImage(new Uri(menuItem.ImagePath)),
							};
						}
					}
					// Toggles Checked before running the action so the action sees the new state;
					// Handled stops the click bubbling to parent menu items.
					item.Click += (sender, e) =>
					{
						if (menuItem.IsCheckable)
						{
							menuItem.Checked = !menuItem.Checked;
						}

						menuItem.ExecuteAction();
						e.Handled = true;
					};
					item.MouseEnter += (sender, e) => menuItem.Focused = true;
					item.MouseLeave += (sender, e) => menuItem.Focused = false;	
					// Keeps the WPF check mark in sync when Checked changes from elsewhere.
					menuItem.PropertyChanged += (_, args) =>
					{
						if (args.PropertyName == nameof(menuItem.Checked))
							item.IsChecked = menuItem.Checked;
					};

					if (menuItem.Items?.Count > 0)
					{
						CreateMenu(item.Items, menuItem.Items);
						// A submenu left empty after filtering is not added, since continue skips
						// the Add at the end.
						if (item.Items.Count == 0)
							continue;
					}
					else if (menuItem.ItemsInitizalizationFunc != null)
					{
						// Children are loaded off the UI thread, and the header shows a loading
						// suffix until they arrive.
						var originalText = menuItem.Text;
						item.Header = $"{originalText} (Loading...)";

						System.Threading.Tasks.Task.Run(() =>
						{
							var subItems = menuItem.ItemsInitizalizationFunc();

							// Results are marshalled back to the dispatcher, because WPF items may
							// only be changed on their owning thread; a null or empty result
							// disables the item.
							System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
							{
								try
								{
									item.Header = originalText;

									// If there were any results, fill the submenu
									if (subItems != null && subItems.Count > 0)
									{
										CreateMenu(item.Items, subItems);
									}
									else
									{
										item.IsEnabled = false;
									}
								}
								catch { }
							}), Array.Empty<object>());
						});
					}

					menuItems.Add(item);
				}
			}
		}

		/// <summary>
		/// Forwards the system clock change to platform subscribers without its arguments.
		/// </summary>
		private void SystemEvents_TimeChanged(object sender, EventArgs e)
		{
			SystemTimeChanged?.Invoke();
		}

		/// <summary>
		/// Forwards only the new power mode from the event arguments.
		/// </summary>
		private void SystemEvents_PowerModeChanged(object sender, PowerModeChangedEventArgs e)
		{
			PowerModeChanged?.Invoke(e.Mode);
		}
	}
}
