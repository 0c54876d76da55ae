/*
 * Hosts a panel that draws the working hours of exchanges in an embedded HTML page and keeps that
 * page up to date. Initialize builds a ServiceCollection and an ExchangeTimesPlugin, hooks the
 * page's context-menu events, and subscribes to viewer, manager and timer events. Each viewer
 * event is sent to the page as a script call that carries the JSON-serialized view model. The
 * Settings getter saves the manager's selected exchanges as hidden groups, and the setter reads
 * them back into the two lists that Populate hands to the plugin. The Settings getter, Populate
 * and Dispose all use plugin or services, so they depend on Initialize having run first.
 */
using ExchangeTimesPanel.Models;
using Exchange = ExchangeTimesPanel.Models.Exchange;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

namespace ExchangeTimesPanel
{
	/// <summary>
	/// Exchanges panel<br/>
	/// Provides working hours of world's exchanges
	/// </summary>
	public sealed class ExchangeTimesPanel : TradingPlatform.PresentationLayer.Plugins.Plugin
	{
		private ExchangeTimesPlugin plugin;

		private ServiceCollection services;

		/// <summary>
		/// The selection that is saved and handed to Populate; the manager's selected and
		/// unselected events keep it in step.
		/// </summary>
		private List<ExchangeInfo> selectedExchanges;

		/// <summary>
		/// Filled only from a "UserCreatedList" settings item; the Settings getter never writes
		/// that item.
		/// </summary>
		private List<ExchangeInfo> userCreatedExchanges;

		/// <summary>
		/// True only while Populate runs, so unselect events raised during that time do not remove
		/// entries from selectedExchanges.
		/// </summary>
		private bool isPopulate;

		/// <inheritdoc/>
		public static TradingPlatform.PresentationLayer.Plugins.PluginInfo GetInfo()
		{
			return new PluginInfo()
			{
				Name = "ExchangeTimesPanel",
				Title = TradingPlatform.BusinessLayer.loc.key("Exchange times"),
				Group = TradingPlatform.PresentationLayer.Plugins.PluginGroup.Miscellaneous,
				ShortName = "ExT",
				SortIndex = 35,
				AllowSettings = false,
				HelpURL = "https://help.example/miscellaneous-panels/exchange-times",
				CustomProperties = new Dictionary<string, object>
				{
					{ "ALLOW_MANUAL_CREATION", true }
				}
			};
		}

		/// <inheritdoc/>
		public override System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem> Settings
		{
			get
			{
				IList<SettingItem> baseItem = base.Settings;
				var items = new List<SettingItem>();

				// Each exchange becomes a hidden group named after the exchange, holding five
				// children. Begin and end are TimeSpans, so they are stored as DateTimes by adding
				// them to DateTime.MinValue: 09:30 becomes 0001-01-01 09:30, and ConvertTo
				// recovers it through TimeOfDay.
				foreach (var ex in this.plugin.ExchangeManager.SelectedExchanges)
				{
					var item = new SettingItemGroup(ex.Info.Name, new List<SettingItem>
					{
						new SettingItemDateTime("begin", DateTime.MinValue + ex.Info.BeginTime),
						new SettingItemDateTime("end", DateTime.MinValue + ex.Info.EndTime),
						new SettingItemTimeZone("timeZone", ex.Info.TimeZone),
						new SettingItemString("groupName", ex.Info.Group),
						new SettingItemString("name", ex.Info.Name)
					})
					{ VisibilityMode = VisibilityMode.Hidden };

					items.Add(item);
				}

				// This group name must match the name the setter looks up, or saved selections are
				// lost on reload.
				baseItem.Add(new SettingItemGroup("SelectedExchangesList", items));


				return baseItem;
			}

			set
			{
				// A missing item leaves its list empty rather than null, so Populate always
				// receives two usable lists.
				SettingItem selectedExchangesItem = value.FirstOrDefault(i => i.Name == "SelectedExchangesList");
				this.selectedExchanges = new List<ExchangeInfo>();

				SettingItem userCreatedItem = value.FirstOrDefault(i => i.Name == "UserCreatedList");
				this.userCreatedExchanges = new List<ExchangeInfo>();

				if (selectedExchangesItem != null)
					this.selectedExchanges = ParseTo(selectedExchangesItem as SettingItemGroup).ToList();

				if (userCreatedItem != null)
					this.userCreatedExchanges = ParseTo(userCreatedItem as SettingItemGroup).ToList();

				base.Settings = value;
			}
		}

		/// <inheritdoc/>
		public override System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem> SettingsToLayout
		{
			get
			{
				IList<SettingItem> baseItem = base.SettingsToLayout;

				return baseItem;
			}
		}

		/// <inheritdoc/>
		public override System.Drawing.Size DefaultSize
		{
			get
			{
				// The default size is two layout units wide and two units high.
				return new System.Drawing.Size(
					this.UnitSize.Width * 2,
					this.UnitSize.Height * 2
				);
			}
		}

		/// <inheritdoc/>
		public override void Initialize()
		{
			// Both handlers listen on the page element "content". The script call below subscribes
			// the page so it raises onItemContextMenu.
			base.Initialize();
			((IHtmlBindable)base.Window.Browser).AddEventHandler(
						"content",
						"oncontextmenu",
						new JavaScriptHandler(this.ShowContextMenu),
						true,
						"value");

			((IHtmlBindable)base.Window.Browser).AddEventHandler(
						"content",
						"onItemContextMenu",
						new JavaScriptHandler(this.OnItemContextMenu),
						true,
						"value");

			((IHtmlBindable)base.Window.Browser).UpdateHtml("", HtmlAction.ExecuteScript, "Subscribe('content', 'onItemContextMenu')");

			this.services = new ServiceCollection();
			services.Timer.OnNextMinute += this.Timer_OnNextMinute;
			services.OnTerminalTimeZoneChanged += this.Service_OnTerminalTimeZoneChanged;

			this.plugin = new ExchangeTimesPlugin(this.services);
			this.plugin.Initialize();
			// The plugin's default repository is the selection until settings supply one.
			this.selectedExchanges = this.plugin.DefaultExchanges.Repository;
			this.userCreatedExchanges = new List<ExchangeInfo>();

			this.plugin.ExchangeViewer.OnExchangeAdded += this.ExchangeViewer_OnExchangeAdded;
			this.plugin.ExchangeViewer.OnExchangeRemoved += this.ExchangeViewer_OnEchangeRemoved;
			this.plugin.ExchangeViewer.OnExchangeUpdated += this.ExchangeViewer_OnExchangeUpdated;
			this.plugin.ExchangeViewer.OnExchangeMoved += this.ExchangeViewer_OnExchangeMoved;

			this.plugin.ExchangeManager.OnExchangeSelected += this.ExchangeManager_OnExchangeSelected;
			this.plugin.ExchangeManager.OnExchangeUnselected += this.ExchangeManager_OnExchangeUnselected;

			// Fires every second to refresh the countdowns of open exchanges.
			services.Timer.OnNextSecond += this.Timer_OnNextSecond;

			this.plugin.ContextMenuService.Localize();

			// The timer starts only after every handler is attached.
			services.Timer.Start();

			// Draws the current-time state at once instead of waiting for the first minute tick.
			SetCurrentTime();
		}

		/// <inheritdoc/>
		public override void Populate(TradingPlatform.PresentationLayer.Plugins.PluginParameters args = null)
		{
			// Raised before plugin.Clear so that unselect events from clearing leave the saved
			// list intact.
			this.isPopulate = true;
			base.Populate(args);

			this.plugin.Clear();

			this.plugin.Populate(this.selectedExchanges, this.userCreatedExchanges);
			this.isPopulate = false;
		}

		/// <inheritdoc/>
		public override void Localize()
		{
			base.Localize();

			base.UpdateTitle();
			this.plugin.ContextMenuService.Localize();
		}

		/// <inheritdoc/>
		public override void Dispose()
		{
			// The timer is stopped first so no tick runs while services and plugin are torn down.
			services.Timer.Stop();
			services.Timer.OnNextMinute -= this.Timer_OnNextMinute;
			services.OnTerminalTimeZoneChanged -= this.Service_OnTerminalTimeZoneChanged;

			this.plugin.ExchangeViewer.OnExchangeAdded -= this.ExchangeViewer_OnExchangeAdded;
			this.plugin.ExchangeViewer.OnExchangeRemoved -= this.ExchangeViewer_OnEchangeRemoved;
			this.plugin.ExchangeViewer.OnExchangeUpdated -= this.ExchangeViewer_OnExchangeUpdated;

			this.plugin.ExchangeManager.OnExchangeSelected -= this.ExchangeManager_OnExchangeSelected;
			this.plugin.ExchangeManager.OnExchangeUnselected -= this.ExchangeManager_OnExchangeUnselected;

			this.services.Dispose();
			this.plugin.Dispose();
			base.Dispose();
		}

		/// <summary>
		/// Opens the shared context-menu plugin at the position the menu itself reports.
		/// </summary>
		private void ShowContextMenu(string elementId, object args)
		{
			var menu = this.plugin.ContextMenuService.GetContextMenu();

			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
			{
				Name = "ContextMenuPlugin",
				Parameters = new PluginParameters("PARAMETER", menu)
					.Add("POSITION", menu.Position)
			});
		}

		private void ExchangeManager_OnExchangeUnselected(Exchange obj)
		{
			// Ignored during Populate; otherwise every entry equal to the exchange's info is
			// removed.
			if (this.isPopulate)
				return;

			this.selectedExchanges.RemoveAll(ex => ex.Equals(obj.Info));
		}

		private void ExchangeManager_OnExchangeSelected(Exchange obj)
		{
			// Equals-based check keeps the list free of duplicates when the same exchange is
			// selected again.
			if (this.selectedExchanges.Any(ex => ex.Equals(obj.Info)))
				return;

			this.selectedExchanges.Add(obj.Info);
		}

		/// <summary>
		/// Sends the new index so the page can reorder the item without rebuilding the list.
		/// </summary>
		private void ExchangeViewer_OnExchangeMoved(ExchangeViewModel exVM, int index)
		{
			((IHtmlBindable)base.Window.Browser).UpdateHtml(string.Empty, HtmlAction.ExecuteScript, $"UpdateContentItemPosition({JsonConvert.SerializeObject(exVM)}, {index})");
		}

		private void OnItemContextMenu(string elementId, object args)
		{
			// Page arguments arrive as an ExpandoObject, and anything else is ignored. If the
			// object lacks group or name, the dynamic reads below throw a RuntimeBinderException.
			var jsObject = args as System.Dynamic.ExpandoObject;
			if (jsObject == null)
				return;

			dynamic argsObj = jsObject;

			string group = argsObj.group;
			string name = argsObj.name;

			var menu = this.plugin.ContextMenuService.GetItemContextMenu(group, name);

			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
			{
				Name = "ContextMenuPlugin",
				Parameters = new PluginParameters("PARAMETER", menu)
					.Add("POSITION", menu.Position)
			});
		}

		/// <summary>
		/// Only open exchanges that have a view model get a countdown. The rest time is the
		/// converted begin plus the working time minus the current time of day, made positive. For
		/// example, begin 09:30 with 06:30 of working time at 14:00 gives 16:00 − 14:00 = 02:00:00.
		/// </summary>
		private void Timer_OnNextSecond()
		{
			for (int i = 0; i < this.plugin.ExchangeManager.SelectedExchanges.Count; i++)
			{
				var ex = this.plugin.ExchangeManager.SelectedExchanges[i];
				if (ex.Status != ExchangeStatus.Open)
					continue;

				var exVM = this.plugin.ExchangeViewer.GetExchangeViewModel(ex);
				if (exVM == null)
					continue;

				// Current time is read once per exchange, so exchanges in one tick can differ by
				// the time the loop takes.
				var currTime = services.TerminalTimeZone.GetCurrentTime();

				var restTime = (ex.ConvertedBeginTime + ex.WorkingTime - currTime.TimeOfDay).Duration();

				((IHtmlBindable)base.Window.Browser).UpdateHtml(string.Empty, HtmlAction.ExecuteScript, $"UpdateContentWorkingTime({JsonConvert.SerializeObject(exVM)}, '{restTime:hh\\:mm\\:ss}')");
			}

		}

		private void ExchangeViewer_OnExchangeUpdated(ExchangeViewModel obj)
		{
			((IHtmlBindable)base.Window.Browser).UpdateHtml(string.Empty, HtmlAction.ExecuteScript, $"UpdateContentItem({JsonConvert.SerializeObject(obj)})");
		}

		private void ExchangeViewer_OnEchangeRemoved(ExchangeViewModel obj)
		{
			((IHtmlBindable)base.Window.Browser).UpdateHtml(string.Empty, HtmlAction.ExecuteScript, $"RemoveContentItem({JsonConvert.SerializeObject(obj)})");
		}

		private void ExchangeViewer_OnExchangeAdded(ExchangeViewModel obj)
		{
			((IHtmlBindable)base.Window.Browser).UpdateHtml(string.Empty, HtmlAction.ExecuteScript, $"SetContentItem({JsonConvert.SerializeObject(obj)})");
		}

		/// <summary>
		/// After a terminal time zone change, converted exchange times are rebuilt before the
		/// current-time marker is redrawn.
		/// </summary>
		private void Service_OnTerminalTimeZoneChanged()
		{
			this.plugin.ExchangeManager.RePopulateSelectedExchanges();

			SetCurrentTime();
		}

		/// <summary>
		/// Open or closed status is recomputed once a minute, which also decides which exchanges
		/// get countdowns each second.
		/// </summary>
		private void Timer_OnNextMinute()
		{
			this.plugin.ExchangeManager.UpdateStatus();

			SetCurrentTime();
		}

		/// <summary>
		/// Asks the viewer for the area state at the terminal's current time of day and sends it to
		/// the page.
		/// </summary>
		private void SetCurrentTime()
		{
			var currTime = services.TerminalTimeZone.GetCurrentTime();
			var stateVM = this.plugin.ExchangeViewer.GetAreaStateByTime(currTime.TimeOfDay);

			((IHtmlBindable)base.Window.Browser).UpdateHtml(string.Empty, HtmlAction.ExecuteScript, "SetCurrentTime(" + JsonConvert.SerializeObject(stateVM) + ")");
		}

		/// <summary>
		/// Rebuilds one ExchangeInfo from a group written by the Settings getter. Unknown child
		/// names are ignored, and a missing child leaves its empty or zero default. Returns null if
		/// the group's value is not a List&lt;SettingItem&gt;.
		/// </summary>
		private ExchangeInfo ConvertTo(SettingItemGroup group)
		{
			string groupName = string.Empty;
			string name = string.Empty;
			TimeSpan beginTime = TimeSpan.Zero;
			TimeSpan endTime = TimeSpan.Zero;
			TradingPlatform.BusinessLayer.TimeZone timeZone = default;

			var value = group.Value as List<SettingItem>;
			if (value == null)
				return null;

			foreach (var item in value)
			{
				if (item.Name == "begin")
					beginTime = ((DateTime)((item as SettingItemDateTime).Value)).TimeOfDay;
				else if (item.Name == "end")
					endTime = ((DateTime)((item as SettingItemDateTime).Value)).TimeOfDay;
				else if (item.Name == "timeZone")
					timeZone = (TradingPlatform.BusinessLayer.TimeZone)(item as SettingItemTimeZone).Value;
				else if (item.Name == "groupName")
					groupName = (item as SettingItemString).Value.ToString();
				else if (item.Name == "name")
					name = (item as SettingItemString).Value.ToString();
			}

			return new ExchangeInfo(groupName, name, beginTime, endTime, timeZone);
		}

		/// <summary>
		/// Converts each child group into an ExchangeInfo in stored order, skipping children that
		/// are not groups. If the group's value is not a list, an empty list is returned.
		/// </summary>
		private IList<ExchangeInfo> ParseTo(SettingItemGroup exchangesGroup)
		{
			var exchanges = new List<ExchangeInfo>();

			var items = exchangesGroup.Value as IList<SettingItem>;
			if (items == null)
				return exchanges;

			foreach (var item in items)
			{
				SettingItemGroup group = item as SettingItemGroup;
				if (group == null)
					continue;

				var exInfo = ConvertTo(group);
				exchanges.Add(exInfo);
			}

			return exchanges;
		}
	}
}
