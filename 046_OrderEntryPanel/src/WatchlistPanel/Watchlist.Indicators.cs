/*
 * Manages the watchlist's indicator columns. The context menu and dialogs let the user add, edit
 * or remove indicators. Each added indicator is registered in indicatorsCalculationCache and gets
 * one table column per visible line series plus one per label. Removal takes those columns out
 * before it drops the cache entry. The panel's async timer drives the cache, refreshes the table,
 * re-checks symbols after rows are removed and updates two toolbar items. SettingsIndicators saves
 * each indicator's settings with its column ids, and when assigned it rebuilds the indicators
 * through OnApplyIndicator, so restored columns reuse their saved ids.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using loc = TradingPlatform.BusinessLayer.loc;

namespace WatchlistPanel
{
	public abstract partial class Watchlist
	{
		#region Fileds

		#region Menu items

		/// <summary>
		/// Indicators menu item
		/// </summary>
		NativeMenuItem indicatorsMenuItem;

		/// <summary>
		/// Menu item 'Add indicator' in the context menu
		/// </summary>
		NativeMenuItem addIndicatorMenuItem;

		/// <summary>
		/// Menu item 'Remove All Indicators'  in the context menu
		/// </summary>
		NativeMenuItem removeAllIndicatorsMenuItem;

		#endregion Menu items

		#region Indicators

		/// <summary>
		/// Indicators calculation cache
		/// </summary>
		IndicatorsCalculationCache indicatorsCalculationCache = new IndicatorsCalculationCache();

		#endregion Indicators

		/// <summary>
		/// Need to check all row symbols if true
		/// </summary>
		bool needCheckSymbols = false;

		#endregion Fileds

		#region Public methods

		/// <summary>
		/// See <see cref="TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping.ISymbolsMappingDependency.UpdateSymbols"/>.
		/// </summary>
		public void UpdateSymbols(params Symbol[] symbols)
		{
			// Each given symbol is recalculated in the cache on its own; a call with no symbols
			// does nothing.
			foreach (Symbol symbol in symbols)
				indicatorsCalculationCache.RecalculateSymbol(symbol);
		}

		#endregion Public methods

		#region Context menu

		/// <summary>
		/// Initilizes indicators in the context menu
		/// </summary>
		void InitializeIndicators()
		{
			// The add and remove-all items are only created here; ShowContextMenuIndicators places
			// them into the Indicators submenu each time the context menu opens.
			addIndicatorMenuItem = new NativeMenuItem
			{
				Text = loc._("Add indicator"),
				Action = AddIndicatorItemClick,
				ClickType = NativeMenuClickType.LeftButton,
			};

			removeAllIndicatorsMenuItem = new NativeMenuItem
			{
				Text = loc._("Remove all"),
				Action = RemoveAllIndicatorsItemClick,
				ClickType = NativeMenuClickType.LeftButton,
			};

			indicatorsMenuItem = new NativeMenuItem { Text = loc._("Indicators") };

			// Only the separator and the Indicators parent go into the table's own menu; the
			// parent's children are rebuilt on every opening.
			table.ContextMenuItems.Add(new NativeMenuSeparator());
			table.ContextMenuItems.Add(indicatorsMenuItem);

			// Removing a row only raises the flag; the symbol check itself waits for the next
			// async timer tick.
			table.OnRowRemoved += () => needCheckSymbols = true;
		}

		/// <summary>
		/// Add indicator action in the context menu
		/// </summary>
		/// <param name="item"></param>
		private void AddIndicatorItemClick(NativeMenuItem item)
		{
			AddIndicator();
		}

		/// <summary>
		/// Remove all indicators action in the context menu
		/// </summary>
		/// <param name="item"></param>
		private void RemoveAllIndicatorsItemClick(NativeMenuItem item)
		{
			// Removal happens only inside the message box callback, and only for a Yes answer.
			Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
			{
				Message = loc._("Are you sure you want to delete all indicators?"),
				Buttons = MessageBoxButton.YesNo,
				Callback = (result) =>
				{
					if (result == MessageBoxResult.Yes)
						RemoveAllIndicators();
				},
			});
		}

		/// <summary>
		/// Remove indicator action in the context menu
		/// </summary>
		/// <param name="item"></param>
		private void RemoveIndicatorItemClick(NativeMenuItem item)
		{
			object tagOfItem = item.Tag;

			// ShowContextMenuIndicators sets the Tag to the indicator's description; an item
			// without one is ignored.
			if (tagOfItem is not IndicatorDescription indicatorDescription)
				return;

			Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
			{
				Message = string.Format(loc._("Are you sure you want to delete '{0}' indicator?"), indicatorDescription.ShortName),
				Buttons = MessageBoxButton.YesNo,
				Callback = (result) =>
				{
					if (result == MessageBoxResult.Yes)
						RemoveIndicator(indicatorDescription);
				},
			});
		}

		#endregion Context menu

		#region Add / Remove indicators

		/// <summary>
		/// Show indicators list window
		/// </summary>
		private void AddIndicator()
		{
			// The plugin command is sent through the window's InvokeAsync, and the delegate
			// returns true.
			Window.InvokeAsync(() =>
			{
				Rectangle windowRect = Window.Bounds;
				// The picker opens 52 pixels left of the window's right edge and 55 pixels below
				// its top.
				Point location = new Point(windowRect.Right - 52, windowRect.Top + 55);
				// The callback applies the chosen indicator with showSettings true, so its
				// settings window opens right after the columns are added. The filter handler
				// admits only IndicatorInfo entries flagged IsAvailableInWatchlist and rejects
				// everything else.
				Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
				{
					Name = "IndicatorScreenPlugin",
					Parameters = new PluginParameters("CALLBACK", (Action<IndicatorInfo>)(info => OnApplyIndicator(info, true)))
						.Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.Mouse)
						.Add("POSITION", location)
						.Add("PluginDataObjectFilterHandler", new PluginDataObjectFilterHandler(indicatorInfo =>
						{
							if (indicatorInfo is IndicatorInfo scriptInfo)
								return scriptInfo.IsAvailableInWatchlist;
							return false;
						}
						))
					,
				});
				return true;
			});
		}

		/// <summary>
		/// Apply indicator to watchlist panel
		/// </summary>
		/// <param name="info"></param>
		/// <param name="showSettings"></param>
		/// <param name="indicatorSettings"></param>
		private void OnApplyIndicator(IndicatorInfo info, bool showSettings = false, IList<SettingItem> indicatorSettings = null)
		{
			bool licAllowed = false;

			// licAllowed ends true only if every active symbol passes: it is non-null, and either
			// one of the two package rules allows it or it is a fake symbol. The loop stops at the
			// first failure. With no active symbols it stays false, so the licence lookups below
			// decide.
			foreach (Symbol symbol in indicatorsCalculationCache.ActiveSymbols)
			{
				licAllowed = symbol != null && (
					Core.Instance.RulesManager.IsAllowed("ALLINONE_PACKAGE", symbol).Status == TradingOperationStatus.Allowed ||
					Core.Instance.RulesManager.IsAllowed("VOLUMEANALYSIS_PACKAGE", symbol).Status == TradingOperationStatus.Allowed ||
					symbol.State == BusinessObjectState.Fake
					);
				if (!licAllowed)
					break;
			}

			// Three indicators are gated by name. Each is refused with a licence error only when
			// the symbol check failed and none of its listed licence rule items exists; the ??
			// chain yields the first item found. Volume Reversal checks a shorter list than the
			// other two.
			if (!licAllowed && info?.Name == "Dynamic VPOC" &&
				(Core.Instance.Licences.GetLicenceRuleItem("VOLUMEANALYSIS_PACKAGE")
				?? Core.Instance.Licences.GetLicenceRuleItem("MULTI_ASSET_PACKAGE")
				?? Core.Instance.Licences.GetLicenceRuleItem("CRYPTO_PACKAGE")
				?? Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE")) == null)
			{
				Core.Instance.Licences.OnLicenceCheckError($"Your licence does not allow to use 'Dynamic VPOC' indicator.", "VOLUMEANALYSIS_PACKAGE");
				return;
			}

			if (!licAllowed && info?.Name == "COT High/Low" &&
				(Core.Instance.Licences.GetLicenceRuleItem("VOLUMEANALYSIS_PACKAGE") ?? Core.Instance.Licences.GetLicenceRuleItem("MULTI_ASSET_PACKAGE") ?? Core.Instance.Licences.GetLicenceRuleItem("CRYPTO_PACKAGE") ?? Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE")) == null)
			{
				Core.Instance.Licences.OnLicenceCheckError($"Your licence does not allow to use 'COT High/Low' indicator.", "VOLUMEANALYSIS_PACKAGE");
				return;
			}

			if (!licAllowed && info?.Name == "Volume Reversal" &&
				(Core.Instance.Licences.GetLicenceRuleItem("MULTI_ASSET_PACKAGE") ?? Core.Instance.Licences.GetLicenceRuleItem("CRYPTO_PACKAGE") ?? Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE")) == null)
			{
				Core.Instance.Licences.OnLicenceCheckError($"Your licence does not allow to use 'Volume Reversal' indicator.", "MULTI_ASSET_PACKAGE");
				return;
			}

			// A failure while building columns is logged here and not thrown to the caller. A null
			// info returns without adding anything.
			try
			{
				if (info == null)
					return;

				IndicatorDescription d = new()
				{
					IndicatorInfo = info,
				};


				// The description is registered first so that GetIndicatorGroup can return its
				// group. That group's TemplateIndicator supplies the line series and labels that
				// define the columns.
				indicatorsCalculationCache.AddIndicator(d, indicatorSettings);
				var cache = indicatorsCalculationCache.GetIndicatorGroup(d);

				for (int indexLine = 0; indexLine < cache.TemplateIndicator.LinesSeries.Length; indexLine++)
				{
					// Only visible line series get a column. Hidden ones are skipped but keep
					// their index, so the line indices of the columns can have gaps.
					if (cache.TemplateIndicator.LinesSeries[indexLine].Visible)
					{
						string id;

						// On restore, the id saved under ASSIGNED_COLUMNS for this line index (the
						// column's HeaderKey at save time) is reused. Otherwise a new id is built
						// from ShortName, the line index and a GUID in N format (32 hex digits, no
						// dashes), so two copies of the same indicator get different ids.
						if (indicatorSettings?.GetItemByPath(ASSIGNED_COLUMNS, indexLine.ToString()) is SettingItemString
							{
								Value: string existingId,
							})
							id = existingId;
						else
							id = $" {d.ShortName}:{indexLine}:{Guid.NewGuid():N}";

						// Setting DisplayIndex to the current column count places each new column
						// after all existing ones.
						var column = new IndicatorLineColumn(id, table, d, indexLine, cache.TemplateIndicator.LinesSeries[indexLine].Name, indicatorsCalculationCache, cache)
						{
							DisplayIndex = table.columns.Count,
						};

						table.AddCustomColumn(column);
					}
				}

				// Every label gets a column whether visible or not, and its saved id is looked up
				// by label id under ASSIGNED_LABEL_COLUMNS.
				for (int i = 0; i < cache.TemplateIndicator.Labels.Length; i++)
				{
					AdditionalInfoItemBasic label = cache.TemplateIndicator.Labels[i];
					string id;

					if (indicatorSettings?.GetItemByPath(ASSIGNED_LABEL_COLUMNS, label.Id) is SettingItemString
						{
							Value: string existingId,
						})
						id = existingId;
					else
						id = $"{d.ShortName}:Label:{label.Id}:{Guid.NewGuid():N}";

					Indicators.IndicatorLabelColumn column = new(id, label.Id, label.NameKey, label.DataType, table, d, indicatorsCalculationCache, cache)
					{
						DisplayIndex = table.columns.Count,
					};
					table.AddCustomColumn(column);
				}

				// Only the interactive add path passes true; restoring from settings and the
				// public AddIndicator overload do not open the dialog.
				if (showSettings)
					ShowIndicatorSettings(cache);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		/// <summary>
		/// Show indicator settings
		/// </summary>
		/// <param name="indicatorCacheItemsGroup"></param>
		private void ShowIndicatorSettings(IndicatorCacheItemsGroup indicatorCacheItemsGroup)
		{
			// The cache group itself is passed as the ICUSTOMIZABLE parameter, and the window
			// title is the template indicator's name followed by " settings".
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "SettingsScreenPlugin",
				Parameters = new PluginParameters("ICUSTOMIZABLE", (object)indicatorCacheItemsGroup)
								.Add("TITLE", indicatorCacheItemsGroup.TemplateIndicator.Name + " settings"),
			});
		}

		/// <summary>
		/// Remove all indicators
		/// </summary>
		private void RemoveAllIndicators()
		{
			try
			{
				// A snapshot is taken because each RemoveIndicator call removes its own entry from
				// this same Indicators collection.
				var indicators = indicatorsCalculationCache.Indicators.ToArray();
				for (var i = 0; i < indicators.Length; i++)
				{
					RemoveIndicator(indicators[i]);
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		/// <summary>
		/// Remove indicator
		/// </summary>
		/// <param name="indicatorDescription"></param>
		private void RemoveIndicator(IndicatorDescription indicatorDescription)
		{
			try
			{
				// Line and label columns of this description are collected first and removed
				// afterwards, so the column list is not changed while FindAll scans it.
				List<TableColumn> columnsForRemove = table.columns.FindAll(c =>
				(c is IndicatorLineColumn column && column.IndicatorDescription == indicatorDescription) ||
				(c is Indicators.IndicatorLabelColumn label && label.IndicatorDescription == indicatorDescription)
				);

				for (var i = 0; i < columnsForRemove.Count; i++)
				{
					if (columnsForRemove[i] is IndicatorLineColumn indicatorLineColumn)
						table.RemoveCustomColumn(indicatorLineColumn);

					if (columnsForRemove[i] is Indicators.IndicatorLabelColumn indicatorLabelColumn)
						table.RemoveCustomColumn(indicatorLabelColumn);
				}

				// The cache entry is removed only after no column refers to it any longer.
				indicatorsCalculationCache.RemoveIndicator(indicatorDescription);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		#endregion Add / Remove indicators

		/// <summary>
		/// Indicators context menu
		/// </summary>
		/// <param name="contextMenu"></param>
		private void ShowContextMenuIndicators(NativeContextMenu contextMenu)
		{
			// Remove all is offered only when more than one indicator exists; a single indicator
			// has its own Remove entry.
			removeAllIndicatorsMenuItem.Visible = indicatorsCalculationCache.Indicators.Count > 1;
			// The submenu is rebuilt on every opening. It holds Add indicator and a separator,
			// then one entry per indicator whose Edit and Remove children are tagged with its
			// description, then the remove-all block when it is visible.
			indicatorsMenuItem.Items = new List<NativeMenuItem>
			{
				addIndicatorMenuItem,
				new NativeMenuSeparator(),
			};

			for (int i = 0; i < indicatorsCalculationCache.Indicators.Count; i++)
			{
				var item = new NativeMenuItem { Text = indicatorsCalculationCache.Indicators[i].ShortName, };

				item.Items = new List<NativeMenuItem>
				{
					new() {
						Text = loc._("Edit"),
						Action = ShowSettingsIndicatorItemClick,
						Tag = indicatorsCalculationCache.Indicators[i],
					},
					new() {
						Text = loc._("Remove"),
						Action = RemoveIndicatorItemClick,
						Tag = indicatorsCalculationCache.Indicators[i],
					},
				};
				indicatorsMenuItem.Items.Add(item);
			}

			if (removeAllIndicatorsMenuItem.Visible)
			{
				indicatorsMenuItem.Items.Add(new NativeMenuSeparator());
				indicatorsMenuItem.Items.Add(removeAllIndicatorsMenuItem);
			}
		}

		/// <summary>
		/// Show settings action in the context menu
		/// </summary>
		/// <param name="item"></param>
		private void ShowSettingsIndicatorItemClick(NativeMenuItem item)
		{

			if (item.Tag is IndicatorDescription indicatorDescription)
				ShowIndicatorSettings(indicatorsCalculationCache.GetIndicatorGroup(indicatorDescription));
		}

		/// <summary>
		/// Dispose indicators
		/// </summary>
		void DisposeIndicators()
		{
			indicatorsCalculationCache?.Dispose();
		}

		/// <summary>
		/// AsyncTimer event processing
		/// </summary>
		private void OnAsyncTimerIndicators()
		{
			// TickAsync runs first so that HavePrepareToCalculate reflects this tick before the
			// table is asked to update all items.
			indicatorsCalculationCache?.TickAsync();

			if (indicatorsCalculationCache.HavePrepareToCalculate)
				table.UpdateAllItems();

			if (needCheckSymbols)
			{
				needCheckSymbols = false;

				// The set keeps each distinct symbol still shown in a row, so that CheckSymbols
				// can compare the cache against the current table contents.
				HashSet<Symbol> allSymbols = new();

				table.RowsArray.ToList().ForEach(row =>
				{
					if (row.item is WatchListTableItem item && !allSymbols.Contains(item.CurrentSymbol))
					{
						allSymbols.Add(item.CurrentSymbol);
					}
				});

				indicatorsCalculationCache.CheckSymbols(allSymbols);
			}

			UpdateLoadingLable();
			UpdateSuffixOfIndicatorManagerButton();
		}

		/// <summary>
		/// Updates indicator loadig lable
		/// </summary>
		private void UpdateLoadingLable()
		{
			string text = string.Empty;

			if (indicatorsCalculationCache.IsDataLoading && table.RowsArray.Count != 0)
			{
				// Progress is the share of indicator-row pairs that are no longer loading. For
				// example, 2 indicators, 5 rows and 3 loading entries give 1 - 3/10 = 0.7, which
				// the P0 format shows as 70%. An empty table keeps the label blank.
				var indicatorsCalculatedPercentage = 1 - indicatorsCalculationCache.LoadingIndicators.Count / (
					(double)(indicatorsCalculationCache.Indicators.Count * table.RowsArray.Count)
					);

				text = $"{loc._("Loading indicators")} ({indicatorsCalculatedPercentage:P0})";
			}

			if (indicatorLoadingToolbarItem != null)
			{
				indicatorLoadingToolbarItem.Text = text;
				// Marking the toolbar background dirty makes it repaint with the new text; an
				// empty text clears the label once loading ends.
				indicatorLoadingToolbarItem.parentToolbar.BGisDirty();
			}
		}

		/// <summary>
		/// Updates indicator manage button preview
		/// </summary>
		private void UpdateSuffixOfIndicatorManagerButton()
		{
			if (indicatorManagerToolbarItem != null)
			{
				var indicatorsCount = indicatorsCalculationCache.Indicators.Count;
				// The button shows the number of indicators, and no text when there are none.
				indicatorManagerToolbarItem.Text = indicatorsCount > 0 ? indicatorsCount.ToString() : string.Empty;
			}
		}
		#region Settings

		/// <summary>
		/// Saves one group per indicator, named by IndicatorInfo.Name, with the cache group's
		/// settings plus ASSIGNED_COLUMNS (line index to column HeaderKey) and
		/// ASSIGNED_LABEL_COLUMNS (label id to HeaderKey). OnApplyIndicator reads these groups back
		/// to reuse the column ids. The outer group is hidden from the settings UI.
		/// </summary>
		private SettingItem SettingsIndicators
		{
			get
			{
				List<SettingItem> indicators = new();

				foreach (IndicatorDescription indicatorDescription in indicatorsCalculationCache.Indicators)
				{
					IndicatorCacheItemsGroup cache = indicatorsCalculationCache.GetIndicatorGroup(indicatorDescription);
					// An indicator without a cache group is left out of the saved settings.
					if (cache != null)
					{
						IList<SettingItem> settingsIndicators = cache.Settings;
						List<TableColumn> columns = table.columns.FindAll(c =>
						c is IndicatorLineColumn column &&
						column.IndicatorDescription == indicatorDescription
						);

						List<SettingItem> settingsColumns = new();

						foreach (var column in columns)
						{
							if (column is IndicatorLineColumn indicatorLineColumn)
								settingsColumns.Add(new SettingItemString(indicatorLineColumn.LineIndex.ToString(), indicatorLineColumn.HeaderKey));
						}

						settingsIndicators.Add(new SettingItemGroup(ASSIGNED_COLUMNS, settingsColumns));

						columns = table.columns.FindAll(c =>
						c is Indicators.IndicatorLabelColumn label &&
						label.IndicatorDescription == indicatorDescription
						);

						settingsColumns = new List<SettingItem>();

						foreach (var column in columns)
						{
							if (column is Indicators.IndicatorLabelColumn indicatorLabelColumn)
								settingsColumns.Add(new SettingItemString(indicatorLabelColumn.LabelId, indicatorLabelColumn.HeaderKey));
						}

						settingsIndicators.Add(new SettingItemGroup(ASSIGNED_LABEL_COLUMNS, settingsColumns));

						indicators.Add(new SettingItemGroup(indicatorDescription.IndicatorInfo.Name, settingsIndicators));
					}
				}

				return new SettingItemGroup("Indicators", indicators) { VisibilityMode = VisibilityMode.Hidden };
			}
			set
			{
				// Each child group is matched to an installed indicator by name, and a name with
				// no match gives a null info, which OnApplyIndicator ignores. Indicators are
				// applied without opening their settings and with the saved items, which carry the
				// column ids.
				if (value.Value is List<SettingItem> indicators)
				{
					for (int i = 0; i < indicators.Count; i++)
					{
						if (indicators[i] is SettingItemGroup indicatorSettings)
						{
							if (indicatorSettings.Value is List<SettingItem> internalSettings)
							{
								IndicatorInfo info = Core.Instance.Indicators.All.FirstOrDefault(info => info.Name == indicatorSettings.Name);

								OnApplyIndicator(info, false, internalSettings);
							}
						}
					}
				}
			}
		}
		#endregion
	}
}
