/*
 * Shows a top-most singleton window that lists the panels the user may open, grouped by plugin
 * group, with a live filter box, a toggle for hidden panels and a search mode. Populate takes the
 * plugin list, a favorites callback, an optional search string and an update flag, then sets
 * PanelMode, whose setter rebuilds the content and switches footers. General mode builds grouped
 * panel lists. Search mode builds one flat list of panels plus a symbol search for each connected
 * connection and for synthetics. Group collapse state, per-plugin visibility and the show-hidden
 * flag live in static dictionaries shared by all instances and persisted through GeneralSettings.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using SideBarPlugin.ViewControllers;
using SearchPanelPlugin.ViewControllers;

namespace SideBarPlugin
{
    public class SideBarPlugin : Plugin
	{
		#region ID

		private const string EXIT_BUTTON_ID = "exit_button";
		private const string ID_NEW_VERSION = "newVersionButton";
		private const string ID_VERSION = "version";
		private const string ID_SHOW_HIDDEN = "showHidden";
		private const string ID_SEARCH_TEXTBOX = "search";
		private const string CONNECTIONS_COLLAPSERS_CONTAINER = "connections_collapsers_container";
		private const string CANCEL_SEARCH_BTN_ID = "cancel_search";
		private const string CANCEL_SEARCH_FOOTER_ID = "cancel_search_footer";
		private const string SIDE_BAR_FOOTER_ID = "side_bar_footer";
		private const string CSS_CLASS_NONE = "none";
		private const int MAX_PANELS_COUNT = 5;
		private const string CANCEL_SEARCH_EVENT_NAME = "CancelSearch";


		#endregion

		#region Variables & Properties

		private ButtonViewController ShowHiddenButton;
		private TextBoxViewController filterTextBox;
		/// <summary>
		/// Set by each filter keystroke and cleared by OnAsyncTimer, so several keystrokes between
		/// timer ticks lead to a single rebuild.
		/// </summary>
		private bool needRepopulate = false;
		/// <summary>
		/// Held lowercased and trimmed by FilterTextBox_OnTextChanged, so PopulateSideBarPart
		/// compares it against lowercased titles.
		/// </summary>
		private string filterString { get; set; }
		private List<IPluginInfoBase> allPlugins;
		private Action FavoritesUpdateAction;
        private SideBarPanelMode panelMode;
        /// <summary>
        /// Raw search text passed in through Populate; unlike filterString it is not lowercased,
        /// because SearchPanels matches it case-insensitively.
        /// </summary>
        private string SeachFilterString;
        /// <summary>
        /// Static, so every instance shares it; it is loaded and saved through GeneralSettings.
        /// </summary>
        internal static bool ShowHiddenPluginsStatic { get; private set; }

		/// <summary>
		/// Assigning a mode, even the current one, always rebuilds the content, so Initialize and
		/// Populate must have set the controller lists and allPlugins beforehand.
		/// </summary>
		private SideBarPanelMode PanelMode
		{
			get => panelMode;
			set
			{
				panelMode = value;

				switch (panelMode)
				{
					case SideBarPanelMode.General:
                        PopulateSideBarPart();
						Window.Browser.UpdateHtml(CONNECTIONS_COLLAPSERS_CONTAINER, HtmlAction.Hide, CSS_CLASS_NONE);
						Window.Browser.UpdateHtml(CANCEL_SEARCH_FOOTER_ID, HtmlAction.Hide, CSS_CLASS_NONE);
						Window.Browser.UpdateHtml(SIDE_BAR_FOOTER_ID, HtmlAction.Show, CSS_CLASS_NONE);
						break;
					case SideBarPanelMode.Search:
						PopulateSearchPart(SeachFilterString);
						Window.Browser.UpdateHtml(CONNECTIONS_COLLAPSERS_CONTAINER, HtmlAction.Show, CSS_CLASS_NONE);
						Window.Browser.UpdateHtml(SIDE_BAR_FOOTER_ID, HtmlAction.Hide, CSS_CLASS_NONE);
						Window.Browser.UpdateHtml(CANCEL_SEARCH_FOOTER_ID, HtmlAction.Show, CSS_CLASS_NONE);
						break;
				}
			}
		}
		/// <summary>
		/// Width is fixed and height is the smallest working-area height among all screens minus
		/// 100, so screens of 1040 and 1400 pixels give a height of 940.
		/// </summary>
		public override Size DefaultSize => new Size(344, Window.Screen.AllScreens.Min(scr => scr.WorkingArea.Height) - 100);
		private IList<PanelsGroupViewController> PanelGroupsViewControllers { get; set; }
		private IList<SearchPanelPlugin.ViewControllers.ConnectionViewController> ConnectionsViewControllers { get; set; }
		private static readonly Dictionary<PluginGroup, bool> groupCollapsedState = new Dictionary<PluginGroup, bool>();
		private static readonly Dictionary<string, bool> pluginsVisiblity = new Dictionary<string, bool>();

		#endregion

		#region Static

		public static PluginInfo GetInfo()
		{
			var info = new PluginInfo();
			info.Name = "SideBarPlugin";
			// Singleton caching together with Ignore means a second open request reuses the
			// existing window and does nothing more.
			info.WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
											 {
												 CachingBehavior = CachingBehavior.Singleton,
												 SingletonRepeatedClick = SingletonRepeatedClick.Ignore,
												 WindowBehavior = NativeWindowBehavior.TopMost,
												 WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterOfAllScreens,
												 EnableAntiflickerSystem = false,
												 ShowInTaskbar = false
											 };
			// Declares the two events this window raises through RizeEvent, when it is hidden and
			// when search is cancelled.
			info.SupportedEvents = new[] { "PopupClose", CANCEL_SEARCH_EVENT_NAME };
			return info;
		}
        
		public static IList<SettingItem> GeneralSettings
		{
			get
			{
				var result = new List<SettingItem>();

				var itemsGroup = new List<SettingItem>();
				// Group keys are saved by enum name, and the setter turns them back with
				// Enum.Parse, so a renamed enum member makes loading throw.
				foreach (var kv in groupCollapsedState)
				{
					itemsGroup.Add(new SettingItemBoolean(kv.Key.ToString(), kv.Value));
				}
				var groupSettingItem = new SettingItemGroup("CollapsedStateGroup", itemsGroup);
				result.Add(groupSettingItem);

				var pluginsVisibilityItems = new List<SettingItem>();
				foreach (var kv in pluginsVisiblity)
				{
					pluginsVisibilityItems.Add(new SettingItemBoolean(kv.Key, kv.Value));
				}
				var pluginsVisibilityItem = new SettingItemGroup("PluginVisibilityGroup", pluginsVisibilityItems);
				result.Add(pluginsVisibilityItem);

				result.Add(new SettingItemBoolean("IsShowHiddenPlugins", ShowHiddenPluginsStatic));

				return result;
			}
			set
			{
				// The setter adds entries with Dictionary.Add, which throws on a name already
				// present, so it expects to run against empty dictionaries.
				var holder = new SettingsHolder(value);

				if (holder.TryGetValue("CollapsedStateGroup", out var itemsGroup))
				{
					// The group's Value is cast to List<SettingItem>, so a group stored in any
					// other collection type throws here.
					foreach (SettingItem item in (List<SettingItem>)itemsGroup.Value)
					{
						groupCollapsedState.Add((PluginGroup)Enum.Parse(typeof(PluginGroup), item.Name), (bool)item.Value);
					}
				}

				if (holder.TryGetValue("PluginVisibilityGroup", out itemsGroup))
				{
					foreach (SettingItem item in (List<SettingItem>)itemsGroup.Value)
					{
						pluginsVisiblity.Add(item.Name, (bool)item.Value);
					}
				}

				if (holder.TryGetValue("IsShowHiddenPlugins", out var item2))
				{
					ShowHiddenPluginsStatic = (bool)item2.Value;
				}
			}
		}
		
		#endregion

		#region Plugin members overrides

		public override void Initialize()
		{
			base.Initialize();

			// Initialize must run before Populate: it creates the controller lists that
			// PopulateSideBarPart and SearchPanels add to.
			ShowHiddenButton = new ButtonViewController(Window.Browser, ID_SHOW_HIDDEN);
			ShowHiddenButton.Initialize();
			ShowHiddenButton.Click += OnShowHiddenButtonClicked;

			filterTextBox = new TextBoxViewController(Window.Browser, ID_SEARCH_TEXTBOX, true);
			filterTextBox.Initialize();
			filterTextBox.OnTextChanged += FilterTextBox_OnTextChanged;

			Window.Browser.AddEventHandler(EXIT_BUTTON_ID, "onclick", OnCloseButtonClicked);
			Window.Browser.AddEventHandler(ID_NEW_VERSION, "onclick", OnVersionButtonClicked);
			Window.Browser.AddEventHandler(ID_VERSION, "onclick", OnVersionButtonClicked);
			PanelGroupsViewControllers = new List<PanelsGroupViewController>();
			ConnectionsViewControllers = new List<SearchPanelPlugin.ViewControllers.ConnectionViewController>();

			Window.VisibleChangedNative += Window_VisibleChangedNative;
			Window.Browser.AddEventHandler(CANCEL_SEARCH_BTN_ID, "onclick", OnSearchCancelClick);

			comunityButtonViewController = new ButtonViewController(Window.Browser, "community");
			comunityButtonViewController.Initialize();
			comunityButtonViewController.Click += ComunityButtonViewController_Click;
		}

		public override void Localize()
		{
			base.Localize();

			ShowHiddenButton.Tooltip = loc._("Show hidden panels");
			Window.Browser.UpdateHtml(ID_VERSION, HtmlAction.ChangeHtmlContent, loc._("About"));
			Window.Browser.UpdateHtml(EXIT_BUTTON_ID, HtmlAction.ChangeHtmlContent, loc._("Exit").ToUpper());
			Window.Browser.UpdateHtml(ID_NEW_VERSION, HtmlAction.ChangeHtmlContent, loc._("New version").ToUpper());
		}

		public override void Populate(PluginParameters args = null)
		{
            base.Populate(args);

            // A null args fails the pattern match, so Populate then refreshes nothing and keeps
            // the earlier mode and content.
            if (!(args is PluginParameters parameterValueIn))
			{
				return;
			}

			if (ShowHiddenButton != null)
			{
				ShowHiddenButton.Populate();
				ShowHiddenButton.Checked = ShowHiddenPluginsStatic;
			}

			if (filterTextBox != null)
			{
				filterTextBox?.Populate();
				filterTextBox.Text = string.Empty;
				filterTextBox.Focus();
			}

			// Clears the filter before PanelMode is set below, so the general list starts
			// unfiltered.
			filterString = string.Empty;

			// The value must be exactly a List<IPluginInfoBase>; anything else, or a missing
			// entry, leaves an empty list, which gives an empty side bar.
			allPlugins = parameterValueIn.GetParam("PARAMETERS_LIST") as List<IPluginInfoBase> ?? new List<IPluginInfoBase>();

			// Without this parameter the callback from an earlier Populate call is kept.
			if (parameterValueIn.GetParam("UPDATE_ACTION") is Action favoriteUpdateAction)
			{
				FavoritesUpdateAction = favoriteUpdateAction;
			}

			SeachFilterString = string.Empty;
            
            if ((args?.GetParam("PARAMETER") is string searchParameter))
            {
                SeachFilterString = searchParameter;
            }

            // A non-empty PARAMETER string opens the window in search mode; otherwise it shows the
            // grouped general list.
            if (string.IsNullOrEmpty(SeachFilterString))
            {
                PanelMode = SideBarPanelMode.General;
                
            }
            else
            {
                PanelMode = SideBarPanelMode.Search;
                
            }
			var haveUpdate = parameterValueIn.GetParam("haveUpdate");
			if (haveUpdate is bool hasUpdate)
			{
				// The two buttons are mutually exclusive: when an update exists, New version is enabled
				// and About is disabled, and the reverse when there is none.
				Window.Browser.UpdateHtml(ID_VERSION, HtmlAction.SetDisabledAttribute, hasUpdate ? "true" : "false");
				Window.Browser.UpdateHtml(ID_NEW_VERSION, HtmlAction.SetDisabledAttribute, hasUpdate ? "false" : "true");
			}
		}

        private void PopulateSideBarPart()
		{
			// Disposes the old group controllers and empties their container before rebuilding, so
			// groups are not duplicated.
			ClrearPanelGroups();

			var plugins = new Dictionary<PluginGroup, PanelsGroupViewController>();
			foreach (var plugin in allPlugins)
			{
				// Only plugins marked for manual creation and not hidden by branding are listed.
				if (plugin.CustomProperties.ContainsKey("ALLOW_MANUAL_CREATION") && !Application.Instance.BrandingInformation.IsItemHidden("Plugins", plugin.Name))
				{
					// An empty filter lets every plugin through; otherwise the lowercased
					// localized title or short name must contain it, so the filter "ord" matches a
					// title "Order Entry".
					if (!(string.IsNullOrEmpty(filterString) || (plugin.LocalizedTitle.ToLower().Contains(filterString) || plugin.ShortName.ToLower().Contains(filterString))))
						continue;

					// One controller per group, created the first time a plugin of that group is
					// seen.
					if (!plugins.TryGetValue(plugin.Group, out var pg))
					{
						pg = new PanelsGroupViewController(Window.Browser, "panels_group", plugin.Group, FavoritesUpdateAction);
						pg.OnCollapsedStateChanged += Group_OnCollapsedStateChanged;
						plugins[plugin.Group] = pg;
					}

					pg.CurrentGroupPlugins.Add(plugin);
				}
			}

			var listGroups = plugins.Keys.ToList();
			// PluginGroup is an enum, so the groups are ordered by their underlying values.
			listGroups.Sort();
			foreach (var group in listGroups)
			{
				var pg = plugins[group];
				PanelGroupsViewControllers.Add(pg);
				pg.SelectPanel += OnPanelSelect;
				// Records each show or hide the user makes, keyed by plugin name, so it survives
				// rebuilds and is saved in GeneralSettings.
				pg.OnHiddenStatusChanged += arg =>
					{
						if (pluginsVisiblity.ContainsKey(arg.Controller.PluginInfo.Name))
						{
							pluginsVisiblity[arg.Controller.PluginInfo.Name] = arg.Visible;
						}
						else
						{
							pluginsVisiblity.Add(arg.Controller.PluginInfo.Name, arg.Visible);
						}
						UpdateShowHiddenButtonVisibility();
					};
                pg.Initialize();
                pg.Populate();
				// Saved collapse state is applied after Populate, so it overrides whatever state
				// Populate set.
				if (groupCollapsedState.ContainsKey(group))
				{
					pg.Collapsed = groupCollapsedState[group];
				}
				// This query is lazy and runs over all groups added so far, so each pass also
				// reapplies visibility to panels of earlier groups.
				var allPanels = PanelGroupsViewControllers.SelectMany(g => g.PanelControllers);
				List<KeyValuePair<string, bool>> visPlugins = pluginsVisiblity.ToList();
				foreach (var pluginVis in visPlugins)
				{
					var panel = allPanels.FirstOrDefault(c => c.PluginInfo.Name == pluginVis.Key);
					if (panel != null)
					{
						// A panel recorded as hidden is either shown with its hidden mark, when
						// hidden panels are being shown, or removed; panels recorded as visible
						// follow their stored value.
						if (ShowHiddenPluginsStatic && !pluginVis.Value)
						{
							panel.Visible = true;
							panel.IsHidden = true;
						}
						else if (!ShowHiddenPluginsStatic && !pluginVis.Value)
						{
							panel.Remove();
						}
						else
						{
							panel.Visible = pluginVis.Value;
						}
					}
				}
			}

			UpdateShowHiddenButtonVisibility();

		}

		private void Group_OnCollapsedStateChanged(PanelsGroupViewController obj)
		{
			groupCollapsedState[obj.pluginGroup] = obj.Collapsed;
		}

        private void PopulateSearchPart(string searchFilter)
		{
			SearchPanels(searchFilter);
			SearchInstruments(searchFilter);
        }

		/// <summary>
		/// Puts up to MAX_PANELS_COUNT matching panels in a single group with no header.
		/// </summary>
		private void SearchPanels(string filterName)
		{
			List<IPluginInfoBase> pluginsList = allPlugins;
			// pluginsList refers to the same list as allPlugins, so this in-place sort also
			// changes the order that later general-mode rebuilds see.
			pluginsList.Sort();

			ClrearPanelGroups();

			var panelGroup = new PanelsGroupViewController(Window.Browser, "panels_group", null, FavoritesUpdateAction)
			{
				ShowHeader = false
			};

			PanelGroupsViewControllers.Add(panelGroup);

			var count = 0;
			foreach (var plugin in pluginsList)
			{
				// The cap is checked before each plugin, so at most five matches are added and the
				// rest are never tested.
				if (count == MAX_PANELS_COUNT)
					break;

				if (plugin.CustomProperties.ContainsKey("ALLOW_MANUAL_CREATION") && !Application.Instance.BrandingInformation.IsItemHidden("Plugins", plugin.Name))
				{
					// Matches the untranslated Title, not LocalizedTitle, ignoring case with
					// invariant culture rules.
					if (!(string.IsNullOrEmpty(filterName) || plugin.Title.Contains(filterName, StringComparison.InvariantCultureIgnoreCase) ||
						  plugin.ShortName.Contains(filterName, StringComparison.InvariantCultureIgnoreCase)))
					{
						continue;
					}

					panelGroup.CurrentGroupPlugins.Add(plugin);
					count++;
				}
			}

			panelGroup.Initialize();
			panelGroup.Populate();
		}

		private void SearchInstruments(string filterName)
		{
			// An empty search shows panel matches only, with no instrument search.
			if (string.IsNullOrEmpty(filterName))
			{
				return;
			}

			// Only connections in the Connected state get a symbol search section.
			var connections = Core.Instance.Connections.All.Where(x => x.State == ConnectionState.Connected);

			var root = allPlugins;
			// FindAll returns a new list, so sorting it leaves allPlugins unchanged; only plugins
			// that also declare SYMBOL_PROVIDER are offered for found symbols.
			var pluginsList = root.FindAll(plugin => plugin.CustomProperties.ContainsKey("ALLOW_MANUAL_CREATION") && plugin.CustomProperties.ContainsKey("SYMBOL_PROVIDER"));
			pluginsList.Sort();

			ClearConnectionsViewControllers();
			foreach (var connection in connections)
			{
				// The delegate captures this connection's Id, so each controller searches only its
				// own connection for the text it is given.
				var controller = new SearchPanelPlugin.ViewControllers.ConnectionViewController(Window.Browser,
                    new ConnectionObject() { Name = connection.Name, SearchSymbols = arg => Core.Instance.SearchSymbols(new SearchSymbolsRequestParameters() { ConnectionId = connection.Id, FilterName = arg }) }, 
					filterName, pluginsList);
				controller.InstrumentControllerOpened += ConnectionViewController_InstrumentControllerOpened;
				controller.Initialize();
				controller.Populate();
				ConnectionsViewControllers.Add(controller);
			}

			if (Core.Instance.Synthetics.Any())
			{
				var syntheticsController = new SearchPanelPlugin.ViewControllers.ConnectionViewController(Window.Browser,
                    new ConnectionObject() { Name = "Synthetics", SearchSymbols = arg => Core.Instance.Synthetics.Where(s => s.Name.ToLower().Contains(arg.ToLower())).OfType<Symbol>().ToList() }, filterName, root);
				syntheticsController.InstrumentControllerOpened += ConnectionViewController_InstrumentControllerOpened;
				syntheticsController.Initialize();
				syntheticsController.Populate();
				ConnectionsViewControllers.Add(syntheticsController);
			}
		}

	    #endregion

		#region Dispose implementation
		/// <summary>
		/// Both helpers unsubscribe and dispose the child controllers before the base class
		/// disposes the window.
		/// </summary>
		public override void Dispose()
		{
			ClearConnectionsViewControllers();
			ClrearPanelGroups();

			base.Dispose();
		}

		private void ClearConnectionsViewControllers()
		{
			foreach (var c in ConnectionsViewControllers)
			{
				c.InstrumentControllerOpened -= ConnectionViewController_InstrumentControllerOpened;
				c.Dispose();
			}
			ConnectionsViewControllers.Clear();
			// Null-conditional because this also runs from Dispose, when Window may already be
			// gone.
			Window?.Browser.UpdateHtml(CONNECTIONS_COLLAPSERS_CONTAINER, HtmlAction.ChangeHtmlContent, string.Empty);
		}

		private void ClrearPanelGroups()
		{
			// Guards calls that come before Initialize has created the list.
			if (PanelGroupsViewControllers == null)
			{
				return;
			}

			foreach (var p in PanelGroupsViewControllers)
			{
				p.SelectPanel -= OnPanelSelect;
				p.Dispose();
			}
			PanelGroupsViewControllers.Clear();
			Window?.Browser.UpdateHtml("panel_groups_container", HtmlAction.ChangeHtmlContent, string.Empty);
		}
		#endregion      

		#region ON Event Handler

		private void OnCloseButtonClicked(string elementId, object args)
		{
			Window.Close();
			// Closing the side bar also sends a command to close the control center.
			Application.Instance.SendCommand(new ApplicationCommandCloseControlCenter());
		}

		private void OnVersionButtonClicked(string elementId, object args)
		{
			Window.Close();
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin { Name = "AboutScreen", Marker = "one_is_enough" });
		}

		private void OnShowHiddenButtonClicked(object o, EventArgs e)
		{
			// The button state and the shared static flag are flipped together so they stay in
			// step.
			ShowHiddenButton.Checked = !ShowHiddenButton.Checked;
			ShowHiddenPluginsStatic = !ShowHiddenPluginsStatic;

			// Turning the flag on needs a full rebuild, because hidden panels were removed
			// earlier; turning it off only removes the panels now marked hidden.
			if (ShowHiddenPluginsStatic)
			{
				PopulateSideBarPart();
			}
			else
			{
				PanelGroupsViewControllers.SelectMany(g => g.PanelControllers).Where(i => i.IsHidden).ToList().ForEach(i => i.Remove());
			}
		}
		#endregion

	    private void Window_VisibleChangedNative(INativeWindow obj)
		{
			// Becoming invisible raises PopupClose, and becoming visible puts the cursor back in
			// the filter box.
			if (!Window.IsVisibleNative)
			{
				RizeEvent("PopupClose");
			}
			else
			{
				filterTextBox?.Focus();
			}
		}

		private void OnSearchCancelClick(string elementId, object args)
		{
			// Goes back to the grouped list before raising CancelSearch, so listeners see the
			// window already in general mode.
			PanelMode = SideBarPanelMode.General;
			RizeEvent(CANCEL_SEARCH_EVENT_NAME);
		}

		private void ConnectionViewController_InstrumentControllerOpened(SearchPanelPlugin.ViewControllers.ConnectionViewController obj)
		{
			// Keeps at most one connection's instruments expanded by collapsing the other
			// connections.
			foreach (var c in ConnectionsViewControllers)
			{
				if (c != obj)
				{
					c.CollapseAllInstrumentControllers();
				}
			}
		}

		private void OnPanelSelect()
		{
			Window.Close();
		}

		private ButtonViewController comunityButtonViewController;

		private void ComunityButtonViewController_Click(object sender, EventArgs e)
		{
			Window.Close();
			Application.Instance.Environment.OpenInExternalBrowser(Application.Instance.BrandingInformation.OfficialWebSite);
		}

		public void UpdateShowHiddenButtonVisibility()
		{
			// Shown only while at least one plugin is recorded as not visible, so there is
			// something to reveal.
			ShowHiddenButton.Visible = pluginsVisiblity.Any(p => p.Value == false);
		}

		private void FilterTextBox_OnTextChanged()
		{
			filterString = filterTextBox.Text.ToLower().Trim();
			needRepopulate = true;
		}

		/// <summary>
		/// The rebuild is deferred to the timer tick, so typing does not rebuild the DOM on every
		/// keystroke; it always rebuilds the general list.
		/// </summary>
		public override void OnAsyncTimer()
		{
			base.OnAsyncTimer();

			if (needRepopulate)
			{
				needRepopulate = false;
				PopulateSideBarPart();
			}
		}
	}
}
