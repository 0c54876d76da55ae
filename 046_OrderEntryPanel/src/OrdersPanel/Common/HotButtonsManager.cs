/*
 * Builds one text button on a toolbar for each entry of a hot-button description, plus a checkable
 * context-menu entry for each of those buttons that shows or hides it. Clicking a button logs the
 * click and runs its action, after a Yes/No prompt when that is enabled. Initialize must run
 * before the other members, because it creates both lookup dictionaries that the rest index into.
 * Button visibility and sort order are saved and restored through Settings. Reordering from the
 * settings or from the priority plugin always ends in OrganizeItems, which sorts the toolbar and
 * rebuilds the whole context menu from it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
namespace OrdersPanel.Common
{
	public class HotButtonsManager : IDisposable
	{
		public const string ID_BUTTONS_CONTAINER = "buttonsContainer";
		private const string ID_HIDER_BUTTON = "hiderButton";
		/// <summary>
		/// Menu entries keyed by the description key; rebuilt on every GenerateMenuItems call, so
		/// it is null until Initialize runs.
		/// </summary>
		private Dictionary<string, NativeMenuItem> menuItems;
		/// <summary>
		/// Toolbar buttons keyed by the description key; the same objects live in
		/// ToolBarRenderer.Items, so changing one here changes the toolbar.
		/// </summary>
		private Dictionary<string, ToolBarRendererButtonItem> hotButtons;
		private ToolBarRenderer ToolBarRenderer;
		private Table Table;
		private HotButtonsDescription buttonsDescription;
		/// <summary>
		/// A per-instance GUID passed as the plugin marker when the priority manager is opened from
		/// this panel.
		/// </summary>
		private readonly string priorityManagerMarker;

		private string PanelDescriptor { get; set; }

		/// <summary>
		/// The getter yields one boolean per menu entry, named by its description key, and one
		/// integer per toolbar item, named by its Id plus " sort index" (Id "buy" gives "buy sort
		/// index"). The setter reads those same names back.
		/// </summary>
		public IList<SettingItem> Settings
		{
			get
			{
				IList<SettingItem> items = new List<SettingItem>();
				foreach (KeyValuePair<string, NativeMenuItem> keyValuePair in menuItems)
				{
					items.Add(new SettingItemBoolean(keyValuePair.Key, keyValuePair.Value.Checked, 0));
				}
				new SettingItemGroup
				{
					Name = "SortIndex"
				};
				foreach (ToolBarRendererBaseItem toolBarRendererBaseItem in ToolBarRenderer.Items)
				{
					items.Add(new SettingItemInteger(toolBarRendererBaseItem.Id + " sort index", toolBarRendererBaseItem.SortIndex, 0));
				}
				return items;
			}
			set
			{
				foreach (SettingItem settingItem in value)
				{
					// Only keys that have a menu entry change visibility; the casts require the
					// value to be a bool, and the button with the same key must exist in
					// hotButtons.
					if (menuItems.ContainsKey(settingItem.Name))
					{
						menuItems[settingItem.Name].Checked = (bool)settingItem.Value;
						hotButtons[settingItem.Name].Visible = (bool)settingItem.Value;
					}
					// Every setting is compared with every toolbar item, so a setting named after
					// no item's sort index is ignored.
					foreach (ToolBarRendererBaseItem toolBarRendererBaseItem in ToolBarRenderer.Items)
					{
						if (settingItem.Name == toolBarRendererBaseItem.Id + " sort index")
						{
							toolBarRendererBaseItem.SortIndex = (int)settingItem.Value;
						}
					}
				}
				// Re-sorts the toolbar and rebuilds the menu so that the restored order and
				// checked states appear together.
				OrganizeItems();
			}
		}

		public HotButtonsManager(ToolBarRenderer toolBarRenderer, Table table, HotButtonsDescription buttonsDescription)
		{
			ToolBarRenderer = toolBarRenderer;
			Table = table;
			this.buttonsDescription = buttonsDescription;
			priorityManagerMarker = Guid.NewGuid().ToString();
		}

		/// <summary>
		/// Buttons must be generated before menu items, because GenerateMenuItems walks
		/// ToolBarRenderer.Items to find them.
		/// </summary>
		public void Initialize(string panelDescriptor)
		{
			GenerateButtons(buttonsDescription.HotButtons);
			GenerateMenuItems(buttonsDescription.HotButtons);
			PanelDescriptor = panelDescriptor;
		}

		/// <summary>
		/// Removes the given keys from the context menu and the toolbar but leaves them in both
		/// dictionaries. Keys that are not present are skipped.
		/// </summary>
		internal void ExcludeButtons(List<string> excludedButtonKeys)
		{
			foreach (string key in excludedButtonKeys)
			{
				if (menuItems.ContainsKey(key))
				{
					ToolBarRenderer.ContextMenuItems.Remove(menuItems[key]);
				}
				if (hotButtons.ContainsKey(key))
				{
					ToolBarRenderer.RemoveItem(hotButtons[key]);
				}
			}
		}

		/// <summary>
		/// Disposes the renderer passed to the constructor.
		/// </summary>
		public void Dispose()
		{
			ToolBarRenderer.Dispose();
		}

		public void Populate()
		{
		}

		/// <summary>
		/// Refreshes the description, copies each Enabled flag onto its button, then relocalizes so
		/// that changed texts or Info suffixes show. Every description key must already have a
		/// button, or the indexer throws.
		/// </summary>
		public void UpdateHotButtonsEnability()
		{
			buttonsDescription.UpdateHotButtons();
			UpdateButtons(buttonsDescription.HotButtons);
			Localize();
		}

		/// <summary>
		/// The menu Tag holds the description's ID, while hotButtons is keyed by the description
		/// key, so this lookup requires the two to match for each button.
		/// </summary>
		private void OnMenuItemClick(NativeMenuItem item)
		{
			string text = item.Tag.ToString();
			hotButtons[text].Visible = item.Checked;
		}

		private void GenerateButtons(Dictionary<string, HotButtonDescription> buttonsDescription)
		{
			hotButtons = new Dictionary<string, ToolBarRendererButtonItem>();
			using (Dictionary<string, HotButtonDescription>.Enumerator enumerator = buttonsDescription.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					KeyValuePair<string, HotButtonDescription> description = enumerator.Current;
					ToolBarRendererButtonItem toolBarRendererButtonItem = new ToolBarRendererButtonItem
					{
						ContentType = ToolBarRendererButtonItemContentType.Text,
						Text = description.Value.Text,
						Tooltip = description.Value.ToolTip,
						Visible = description.Value.Visible,
						Enabled = description.Value.Enabled,
						Font = Resources.Fonts.UbuntuBold10,
						Padding = 5,
						Height = 20,
						TextCorrectionY = -2,
						Id = description.Value.ID,
						SkipMouseDoubleClick = true
					};
					// The handler captures the loop-local pair, so each button runs its own
					// description's action and confirmation builder.
					toolBarRendererButtonItem.OnMouseClick += delegate(ToolBarRendererBaseItem arg)
					{
						Core.Instance.Loggers.Log(PanelDescriptor + " trading button clicked " + description.Value.Text, LoggingLevel.Trading, null);
						DoWithConfirmation(description.Value.Action, description.Value.BuildConfirmation);
					};
					ToolBarRenderer.AddItem(toolBarRendererButtonItem);
					hotButtons.Add(description.Key, toolBarRendererButtonItem);
				}
			}
		}

		/// <summary>
		/// Clears the whole context menu and puts "Priority manager" and a separator first. It then
		/// adds one checkable entry per toolbar item, in the toolbar's current order, so it follows
		/// the last sort.
		/// </summary>
		private void GenerateMenuItems(Dictionary<string, HotButtonDescription> buttonsDescription)
		{
			menuItems = new Dictionary<string, NativeMenuItem>();
			ToolBarRenderer.ContextMenuItems.Clear();
			ToolBarRenderer.ContextMenuItems.Add(new NativeMenuItem
			{
				Text = "Priority manager",
				Action = new NativeMenuItemHandler(OnPriorityClick)
			});
			ToolBarRenderer.ContextMenuItems.Add(new NativeMenuSeparator());
			foreach (ToolBarRendererBaseItem toolBarRendererBaseItem in ToolBarRenderer.Items)
			{
				// FirstOrDefault on a dictionary returns a pair with a null Value when no
				// description has this Id, so toolbar items without a description get no menu
				// entry.
				KeyValuePair<string, HotButtonDescription> keyValuePair = buttonsDescription.FirstOrDefault((KeyValuePair<string, HotButtonDescription> b) => b.Value.ID == toolBarRendererBaseItem.Id);
				if (keyValuePair.Value != null)
				{
					NativeMenuItem nativeMenuItem = new NativeMenuItem
					{
						Text = keyValuePair.Value.Text,
						IsCheckable = true,
						Checked = toolBarRendererBaseItem.Visible,
						Tag = keyValuePair.Value.ID,
						Action = new NativeMenuItemHandler(OnMenuItemClick),
						ClickType = NativeMenuClickType.Left,
						TooltipKey = keyValuePair.Value.ToolTip
					};
					menuItems.Add(keyValuePair.Key, nativeMenuItem);
					ToolBarRenderer.ContextMenuItems.Add(nativeMenuItem);
				}
			}
		}

		private void UpdateButtons(Dictionary<string, HotButtonDescription> buttonsDescription)
		{
			foreach (KeyValuePair<string, HotButtonDescription> v in buttonsDescription)
			{
				hotButtons[v.Key].Enabled = v.Value.Enabled;
			}
		}

		/// <summary>
		/// Uppercases the button text and appends the Info suffix, so Text "Buy" and Info "MKT"
		/// give "BUY MKT". The menu entry gets the translated text without the suffix.
		/// </summary>
		public void Localize()
		{
			foreach (KeyValuePair<string, HotButtonDescription> hotButton in buttonsDescription.HotButtons)
			{
				if (hotButtons.ContainsKey(hotButton.Key))
				{
					string text = loc._(hotButton.Value.Text, null);
					hotButtons[hotButton.Key].Tooltip = loc._(hotButton.Value.ToolTip, null);
					hotButtons[hotButton.Key].Text = text.ToUpper() + " " + hotButton.Value.Info;
					if (menuItems.ContainsKey(hotButton.Key))
					{
						menuItems[hotButton.Key].Text = text;
					}
				}
			}
		}

		/// <summary>
		/// Asks first only when the "ConfirmHotButtonAction" setting is a bool set to true and a
		/// message builder is given; otherwise the action runs at once.
		/// </summary>
		public void DoWithConfirmation(Action action, Func<string> buildConfirmation)
		{
			if (Application.Instance.Settings.GetSettingValue("ConfirmHotButtonAction") is bool flag && flag && buildConfirmation != null)
			{
				AskConfirmation(action, buildConfirmation);
				return;
			}
			action();
		}

		private void AskConfirmation(Action action, Func<string> buildConfirmation)
		{
			MessageBoxParameters messageBoxParams = new MessageBoxParameters
			{
				Message = loc._(buildConfirmation(), null),
				Buttons = MessageBoxButton.YesNo,
				AllowShowNextTime = true,
				NotShowNextTime = false
			};
			// The setting is written from the "don't show again" box whatever the answer, so
			// ticking it and choosing No still turns off later prompts; the action runs only on
			// Yes.
			messageBoxParams.Callback = delegate(MessageBoxResult obj)
			{
				Application.Instance.Settings.SetSettingValue("ConfirmHotButtonAction", !messageBoxParams.NotShowNextTime);
				if (obj == MessageBoxResult.Yes)
				{
					action();
				}
			};
			Application.Instance.Notifications.ShowMessageBox(messageBoxParams, null);
		}

		/// <summary>
		/// Sends the plugin a copy of each button item's Id, Name, RowIndex and Visible, along with
		/// a callback that applies the edited order.
		/// </summary>
		private void OnPriorityClick(NativeMenuItem menuItem)
		{
			PluginParameters pluginParameters = new PluginParameters();
			pluginParameters.Add("CALLBACK", new Action<IEnumerable<IVisualPriority>>(delegate(IEnumerable<IVisualPriority> output)
			{
				// A null result leaves the toolbar as it was.
				if (output == null)
				{
					return;
				}
				foreach (IVisualPriority visualPriority in output.ToList<IVisualPriority>())
				{
					// Each returned Id must match a toolbar item, because Find gives null
					// otherwise and the next line would throw.
					ToolBarRendererBaseItem toolBarRendererBaseItem = ToolBarRenderer.Items.Find((ToolBarRendererBaseItem i) => i.Id == visualPriority.Id);
					toolBarRendererBaseItem.SortIndex = visualPriority.SortIndex;
					toolBarRendererBaseItem.RowIndex = visualPriority.RowIndex;
					toolBarRendererBaseItem.Visible = visualPriority.Visible;
				}
				// The menu rebuild reads Visible again, so checked states follow the visibility
				// that came back from the plugin.
				OrganizeItems();
			}));
			List<IVisualPriority> list = new List<IVisualPriority>();
			foreach (ToolBarRendererBaseItem toolBarRendererBaseItem in from i in ToolBarRenderer.Items
			where i is ToolBarRendererButtonItem
			select i)
			{
				list.Add(new ToolBarRendererBaseItem
				{
					Id = toolBarRendererBaseItem.Id,
					Name = toolBarRendererBaseItem.Name,
					RowIndex = toolBarRendererBaseItem.RowIndex,
					Visible = toolBarRendererBaseItem.Visible
				});
			}
			pluginParameters.Add("PARAMETER", list);
			pluginParameters.Add("PARAMETER2", 1);
			pluginParameters.Add("PARAMETER3", true);
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "PriorityPlugin",
				Marker = priorityManagerMarker,
				Parameters = pluginParameters
			});
		}

		/// <summary>
		/// Sorts ascending by SortIndex, then rebuilds the menu so its order matches the toolbar.
		/// </summary>
		private void OrganizeItems()
		{
			ToolBarRenderer.SortItems((ToolBarRendererBaseItem t1, ToolBarRendererBaseItem t2) => t1.SortIndex.CompareTo(t2.SortIndex));
			GenerateMenuItems(buttonsDescription.HotButtons);
		}
	}
}
