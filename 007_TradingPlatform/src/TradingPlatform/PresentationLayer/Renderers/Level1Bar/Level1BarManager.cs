/*
 * Builds and runs a level-1 market data bar: one toolbar item per quote field (last price, trade
 * time, spread, OHLC, volumes, ATR figures and more), each followed by a separator inside a
 * Level1ToolbarRenderer. Initialize must run first, because it creates the renderer and item list
 * that nearly every other member reads. Assigning Symbol subscribes to its quote, last and day-bar
 * events, which only raise a needRefresh flag; OnTimerTick does the repaint, so a burst of ticks
 * becomes one refresh per timer tick. The Settings getter and setter carry colors, fonts, label
 * placement and each item's own settings between the panel and a settings store. Item order, row
 * and visibility changes, from settings or from the items-position plugin callback, all pass
 * through UpdateItemsLayout, which sorts, recounts rows and rebuilds the renderer.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Level1Bar;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace TradingPlatform.PresentationLayer.Renderers.Level1Bar
{
	public class Level1BarManager : IThemeChanged, ICustomizable
	{
		#region constants
		/// <summary>
		/// Unused by the code shown; each item sets its own Padding of 5 directly.
		/// </summary>
		private const int ItemPadding = 5;
		/// <summary>
		/// Height reported by PanelHeight when no item exists yet or no visible item gives a row
		/// count.
		/// </summary>
		private const int DefaultPanelHeight = 45;
		/// <summary>
		/// Passed to the items-position plugin as the most rows a user may spread the items over.
		/// </summary>
		private const int MaxRowsCount = 3;
        /// <summary>
        /// The names below serve two purposes: they are the keys of settings entries, and they are
        /// the keys passed to the localization helper under LocalizationContext.
        /// </summary>
        private const string VisiblePanelName = "VisiblePanel";
		private const string HeaderColorName = "HeaderColor";
		private const string ValueColorName = "ValueColor";
		private const string BackgroundColorName = "BackgroundColor";
		private const string SeparatorColorName = "SeparatorColor";
		private const string FontLabelName = "FontLabel";
		private const string FontValueName = "FontValue";
		private const string LabelPlacementName = "LabelPlacement";
		private const string ItemsPositionName = "ItemsPosition";
		/// <summary>
		/// Also matched as a substring of per-item setting names in the Settings setter to decide
		/// whether a relayout is needed.
		/// </summary>
		private const string VisibleName = "Visible";
		private const string RowIndexName = "RowIndex";
		private const string SortIndexName = "SortIndex";
		private const string LocalizationContext = "Level1Bar";
		#endregion constants
		#region private fields
		/// <summary>
		/// Current header and value colors, set from settings or reset from the theme in
		/// OnThemeChanged.
		/// </summary>
		private Color headerColor;
		private Color headerBackgroundColor;
		private Color valueColor;
		private Color valueBackgroundColor;
		/// <summary>
		/// Color for every separator brush; kept so the Settings getter can report it.
		/// </summary>
		private Color separatorColor;
		private bool visible = true;
		/// <summary>
		/// Random per-instance identifier sent with the items-position plugin command, so each bar
		/// opens its own copy of that plugin.
		/// </summary>
		private readonly string marker;
		private Level1barLabelPlacement labelPlacement;
		#endregion private fields
		#region public proprties
		/// <summary>
		/// Raised from the "Settings" context menu entry; the host decides what opening settings
		/// means.
		/// </summary>
		public System.Action OpenSettings; 
		/// <summary>
		/// Raised when a font change or a restored item arrangement may change the bar's size, so
		/// the host can lay it out again.
		/// </summary>
		public System.Action LayoutUpdateRequest;
		public Level1barLabelPlacement LabelPlacement
		{
			get
			{
				return labelPlacement;
			}
			set
			{
				labelPlacement = value;
			}
		}
		/// <summary>
		/// Height needed for all visible rows, based on the first item's metrics on the assumption
		/// that every item has the same height.
		/// </summary>
		public int PanelHeight
		{
			get
			{
				var item = items.FirstOrDefault();
				if (rowsCount != 0 && item != null)
				{
					// Example: Height 20, rowsCount 2, margins 3 and 4, Padding 5 gives 20*2 + 3 +
					// 4 + 5 + 5*1 = 57, so the result carries one padding per row.
					return item.Height * rowsCount + (int)item.TopMargin + (int)item.BottomMargin + item.Padding + item.Padding * (rowsCount - 1);
				}
				return DefaultPanelHeight;
			}
		}
		public Font DefaultFont
		{
			set
			{
				// Only the value font is compared, so assigning the font that is already in use
				// does not trigger a layout request.
				if (renderer.DefaultValueFont != value)
				{
					renderer.DefaultValueFont = value;
					// Header and value text share the default font.
					renderer.DefaultHeaderFont = value;
					LayoutUpdateRequest?.Invoke();
				}
			}
		}
		public bool AbrreviateVolumes
		{
			get
			{
				return abbreviateVolumes;
			}
			set
			{
				abbreviateVolumes = value;
			}
		}
		public IFormattedValueProvider FormattedValueProvider
		{
			get
			{
				return formattedValueProvider;
			}
			set
			{
				formattedValueProvider = value;
			}
		}
		/// <summary>
		/// Setting this also shows or hides the renderer, so Initialize must have run before it is
		/// assigned.
		/// </summary>
		public bool Visible
		{
			get
			{
				return visible;
			}
			set
			{
				visible = renderer.Visible = value;
			}
		}
		/// <summary>
		/// Each item's RequestValue lambda reads this property on every refresh, so swapping the
		/// symbol redirects all items without rebuilding them.
		/// </summary>
		public Symbol Symbol
		{
			get
			{
				return symbol;
			}
			set
			{
				// Handlers come off the previous symbol before the swap. Without this, the old
				// symbol would keep setting needRefresh. Reassigning the same symbol detaches and
				// re-attaches once, so handlers are not doubled.
				if (symbol != null)
				{
					symbol.NewQuote -= OnNewQuote;
					symbol.NewLast -= OnNewLast;
					symbol.NewDayBar -= OnNewDayBar;
				}
				symbol = value;
				// A null symbol is allowed: no events are attached, and the items fall back to
				// empty text because their lambdas check for null.
				if (symbol != null)
				{
					symbol.NewQuote += OnNewQuote;
					symbol.NewLast += OnNewLast;
					symbol.NewDayBar += OnNewDayBar;
				}
				// Refreshes right away instead of waiting for the timer, and resets item sizes so
				// widths measured for the previous symbol's values do not carry over.
				RefreshItems();
				ResetItemsSize();
			}
		}
        public IList<SettingItem> Settings
        {
            // Builds a fresh list on every read: first the panel-wide entries, then one group
            // entry per item, in current item order.
            get
            {
				var settings = new List<SettingItem>();

				// One relation object is shared by all panel-wide entries, tying their enabled
				// state to the VisiblePanel switch.
				var settingItemRelationEnability = new SettingItemRelationEnability(VisiblePanelName, true);

				var labelPlacements = new List<SelectItem>();
				// Offers every Level1barLabelPlacement value, with its description as the key and
				// its integer value as the select value. The setter turns that integer back into
				// the enum.
				foreach (Level1barLabelPlacement item in Enum.GetValues(typeof(Level1barLabelPlacement)))
				{
					labelPlacements.Add(new SelectItem(item.GetDescription(), (int)item) { Text = loc._(item.GetDescription(), null, LocalizationContext) });
				}

				settings.Add(new SettingItemBooleanSwitcher(VisiblePanelName, Visible) { Text = loc._(VisibleName, null, LocalizationContext) });
				// Each pair-color entry stores foreground in Color1 and background in Color2,
				// which the setter unpacks in the same order.
				settings.Add(new SettingItemPairColor(HeaderColorName, new PairColor(headerColor, headerBackgroundColor, loc._(ValueColorName, null, LocalizationContext), loc._(BackgroundColorName, null, LocalizationContext))) { Text = loc._(HeaderColorName, null, LocalizationContext), Relation = settingItemRelationEnability });
				settings.Add(new SettingItemPairColor(ValueColorName, new PairColor(valueColor, valueBackgroundColor, loc._(ValueColorName, null, LocalizationContext), loc._(BackgroundColorName, null, LocalizationContext))) { Text = loc._(ValueColorName, null, LocalizationContext), Relation = settingItemRelationEnability });
				settings.Add(new SettingItemFont(FontLabelName, renderer.HeaderFont) { Text = loc._(FontLabelName, null, LocalizationContext), Relation = settingItemRelationEnability, UseGeneral = true });
				settings.Add(new SettingItemFont(FontValueName, renderer.ValueFont) { Text = loc._(FontValueName, null, LocalizationContext), Relation = settingItemRelationEnability, UseGeneral = true });
				settings.Add(new SettingItemColor(BackgroundColorName, renderer.BackGroundColor) { Text = loc._(BackgroundColorName, null, LocalizationContext), Relation = settingItemRelationEnability });
				settings.Add(new SettingItemColor(SeparatorColorName, separatorColor) { Text = loc._(SeparatorColorName, null, LocalizationContext), Relation = settingItemRelationEnability });
				settings.Add(new SettingItemSelectorLocalized(LabelPlacementName, labelPlacements.GetItemByValue((int)LabelPlacement), labelPlacements) { Text = loc._(LabelPlacementName, null, LocalizationContext), Relation = settingItemRelationEnability });
				// The group entry is keyed by item.Id, and the setter looks up the same Id to
				// route the nested list back to that item.
				foreach (var item in items)
				{
					// Separator group order starts at 100 plus the item's SortIndex, so the groups
					// follow the bar's item order.
					var group = new SettingItemSeparatorGroup(item.DefaultHeader, 100 + item.SortIndex++) { ItemsEnabilitySettingName = item.VisibleSettingId };
					var itemSettings = item.Settings;
					foreach (var settingItem in itemSettings)
					{
						settingItem.SeparatorGroup = group;
					}
					settings.Add(new SettingItemGroup(item.Id, itemSettings));
				}
				return settings;
			}
            set
            {
                // A null list is ignored. Keys missing from a non-null list leave their current
                // values in place.
                if (value == null)
                {
                    return;
                }
                // Indexes the list by setting name so each key below is a lookup instead of a
                // scan.
                var indexedSettings = new SettingsHolder(value);
                if (indexedSettings.TryGetValue(VisiblePanelName, out SettingItem item))
                {
                    // Casts without checking; the VisiblePanel entry must hold a bool.
                    Visible = (bool)item.Value;
                }
                // Colors are stored in the fields and also pushed into every item, since the items
                // draw with their own copies.
                if (indexedSettings.TryGetValue(HeaderColorName, out item) && item.Value is PairColor pairColor)
                {
                    headerColor = pairColor.Color1;
                    headerBackgroundColor = pairColor.Color2;
                    foreach (ToolbarRendererLevel1Item headerItem in items)
                    {
                        headerItem.HeaderColor = headerColor;
                        headerItem.HeaderBackgroundColor = headerBackgroundColor;
                    }
                }
                if (indexedSettings.TryGetValue(ValueColorName, out item) && item.Value is PairColor pairColor2)
                {
                    valueColor = pairColor2.Color1;
                    valueBackgroundColor = pairColor2.Color2;
                    foreach (ToolbarRendererLevel1Item valueItem in items)
                    {
                        valueItem.DefaultValueColor = valueColor;
                        valueItem.DefaultValueBackgroundColor = valueBackgroundColor;
                    }
                }
                if (indexedSettings.TryGetValue(FontLabelName, out item))
                {
                    // Font and color entries are cast directly, so their values must already be of
                    // those types.
                    renderer.HeaderFont = (Font)item.Value;
                }
                if (indexedSettings.TryGetValue(FontValueName, out item))
                {
                    renderer.ValueFont = (Font)item.Value;
                }
                if (indexedSettings.TryGetValue(BackgroundColorName, out item))
                {
                    renderer.BackGroundColor = (Color)item.Value;
                }
                // Tracks whether any per-item setting could change order, row or visibility; only
                // then is the costly rebuild done.
                bool needRelayout = false;
                foreach (ToolbarRendererLevel1Item level1Item in items)
                {
                    if (indexedSettings.TryGetValue(level1Item.Id, out item))
                    {
                        // Each item's group entry carries its nested settings as a
                        // List<SettingItem>, matching what the getter produces through
                        // SettingItemGroup.
                        List<SettingItem> itemSettings = (List<SettingItem>)item.Value;
                        level1Item.Settings = itemSettings;
                        // Once a relayout is known to be needed, later items skip the name scan
                        // but still get their settings applied.
                        if (!needRelayout)
                        {
                            foreach (SettingItem setting in itemSettings)
                            {
                                // A substring match, so any name containing "Visible", "RowIndex"
                                // or "SortIndex" counts. For example, "ItemVisibleX" would also
                                // trigger a relayout.
                                if (setting.Name.Contains(RowIndexName) || setting.Name.Contains(SortIndexName) || setting.Name.Contains(VisibleName))
                                {
                                    needRelayout = true;
                                    break;
                                }
                            }
                        }
                    }
                }
                if (indexedSettings.TryGetValue(SeparatorColorName, out item))
                {
                    separatorColor = (Color)item.Value;
                    // One brush instance is shared by all separators.
                    var separatorBrush = new SolidBrush(separatorColor);
                    foreach (ToolBarRendererBaseItem rendererItem in renderer.Items)
                    {
                        if (rendererItem is ToolBarRendererSeparatorItem punkt)
                        {
                            punkt.SeparatorBrush = separatorBrush;
                        }
                    }
                }
                if (indexedSettings.TryGetValue(LabelPlacementName, out item))
                {
                    // The select item holds a boxed int, so it is unboxed to int first and then
                    // cast to the enum; a direct cast to the enum would fail on the boxed int.
                    LabelPlacement = (Level1barLabelPlacement)(int)((SelectItem)item.Value).Value;
                    foreach (ToolbarRendererLevel1Item placementItem in items)
                    {
                        placementItem.LabelPlacement = LabelPlacement;
                    }
                }
                // Relayout runs after all item settings are applied, so sorting and row counting
                // see the new values.
                if (needRelayout)
                {
                    UpdateItemsLayout();
                }
                // The repaint itself waits for the next OnTimerTick.
                needRefresh = true;
            }
        }
		#endregion public proprties
		#region private proprties
		private readonly INativeWindow window;
		/// <summary>
		/// Display order of the items; UpdateItemsLayout keeps it sorted by SortIndex, and
		/// RebuildItems copies that order into the renderer.
		/// </summary>
		private List<ToolbarRendererLevel1Item> items;
		/// <summary>
		/// Number of distinct row indices among visible items; zero makes PanelHeight fall back to
		/// its default.
		/// </summary>
		private int rowsCount;
		private Level1ToolbarRenderer renderer;
		/// <summary>
		/// Set by the symbol event handlers and the Settings setter, and cleared by OnTimerTick
		/// after a refresh.
		/// </summary>
		private bool needRefresh;
		private bool abbreviateVolumes;
		private IFormattedValueProvider formattedValueProvider;
		private Symbol symbol;
		#endregion private proprties
		#region constructor
		public Level1BarManager(INativeWindow window)
		{
			// The window is only stored here; the renderer that uses it is created in Initialize.
			this.window = window;
			marker = Guid.NewGuid().ToString();
		}
		#endregion constructor
		#region public methods
		/// <summary>
		/// Creates the renderer, its context menu and the built-in items. It must run before
		/// Symbol, Visible, DefaultFont, Settings, AddItem or Dispose are used.
		/// </summary>
		public void Initialize()
		{
			items = [];
			renderer = new Level1ToolbarRenderer(window)
			{
				Padding = new NativeThickness(10, 5, 10, 11),
				AllowScrolling = true
			};
			// The first menu entry is wired to OnItemsPositionMenuItemClick, which opens the
			// items-position plugin; the second raises OpenSettings.
			renderer.ContextMenuReady += OnContextMenuReady;
			renderer.ContextMenuItems.Add(new NativeMenuItem
			{
				Text = "Open DOM",
				Action = OnItemsPositionMenuItemClick
			});
			renderer.ContextMenuItems.Add(new NativeMenuItem
			{
				Text = "Settings",
				Action = OnSettingsMenuItemClick
			});
			// Gives each built-in item a SortIndex in creation order, so the first sort in
			// UpdateItemsLayout keeps this sequence.
			int sort = 0;
            ToolbarRendererLevel1Item item;
            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("Last"),
                Id = "Last",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null && !Symbol.Last.IsNanOrDefault())
                    {
                        str = Symbol.FormatPrice(Symbol.Last);
                        value = Symbol.Last;
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1DateItem
            {
                DefaultHeader = loc.key("Time"),
                Id = "Time",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null)
                    {
                        // A default LastDateTime means no trade time has arrived yet, so the item
                        // stays empty.
                        if (Symbol.LastDateTime != default)
                        {
                            // Symbol times are UTC and are shown in the user's selected time zone.
                            var dateTime = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(Symbol.LastDateTime);
                            value = dateTime;
                            str = Core.Instance.TimeUtils.GetFormatedDateTime(dateTime);
                        }
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("Spread"),
                Id = "Spread",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null && !Symbol.Spread.IsNanOrDefault())
                    {
                        // Spread is formatted with no decimals, followed by a localized unit
                        // suffix.
                        str = Symbol.Spread.Format(0) + " " + loc._("in points", null, LocalizationContext);
                        value = Symbol.Spread;
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("Change, %"),
                Id = "ChangePercent",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null && !Symbol.ChangePercentage.IsNanOrDefault())
                    {
                        str = Symbol.ChangePercentage.Format(2);
                        value = Symbol.ChangePercentage;
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("Open"),
                Id = "Open",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null && !Symbol.Open.IsNanOrDefault())
                    {
                        str = Symbol.FormatPrice(Symbol.Open);
                        value = Symbol.Open;
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("High"),
                Id = "High",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null && !Symbol.High.IsNanOrDefault())
                    {
                        str = Symbol.FormatPrice(Symbol.High);
                        value = Symbol.High;
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("Low"),
                Id = "Low",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null && !Symbol.Low.IsNanOrDefault())
                    {
                        str = Symbol.FormatPrice(Symbol.Low);
                        value = Symbol.Low;
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("Close Prev"),
                Id = "ClosePrev",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null && !Symbol.PrevClose.IsNanOrDefault())
                    {
                        str = Symbol.FormatPrice(Symbol.PrevClose);
                        value = Symbol.PrevClose;
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("Settlement Prev"),
                Id = "SettlementPrev",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    // Only NaN is excluded here, unlike the other fields, which also exclude the
                    // default value, so a previous settlement of zero is still shown.
                    if (Symbol != null && !double.IsNaN(Symbol.PrevSettlement))
                    {
                        str = Symbol.FormatPrice(Symbol.PrevSettlement);
                        value = Symbol.PrevSettlement;
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("Volume"),
                Id = "Volume",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    // Volume needs FormattedValueProvider as well; until one is assigned, the item
                    // shows empty text.
                    if (FormattedValueProvider != null && Symbol != null && !Symbol.Volume.IsNanOrDefault())
                    {
                        // Whether volume is shown in lots depends on the symbol's type, as decided
                        // by the application.
                        str = FormattedValueProvider.FormatQuantity(Symbol.Volume, Symbol, Application.Instance.NeedDisplayQuantityInLots(Symbol.SymbolType));
                        value = Symbol.Volume;
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("VolumeIn"),
                Id = "VolumeIn",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (FormattedValueProvider != null && Symbol != null && !Symbol.QuoteAssetVolume.IsNanOrDefault())
                    {
                        str = FormattedValueProvider.FormatValue(Symbol.QuoteAssetVolume);
                        value = Symbol.QuoteAssetVolume;
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1DateItem
            {
                DefaultHeader = loc.key("Current time"),
                Id = "CurrentTime",
                RequestValue = () =>
                {
                    // Does not depend on the symbol, so this item always has a value.
                    var dateTime = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(Core.Instance.TimeUtils.DateTimeUtcNow);
                    string str = Core.Instance.TimeUtils.GetFormatedDateTime(dateTime);
                    return new ToolbarRendererLevel1DataItem(dateTime, str);
                },
                Padding = 5,
                Visible = false,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("Bid"),
                Id = "Bid",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null && !Symbol.Bid.IsNanOrDefault())
                    {
                        str = Symbol.FormatPrice(Symbol.Bid);
                        value = Symbol.Bid;
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                Visible = false,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("Ask"),
                Id = "Ask",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null && !Symbol.Ask.IsNanOrDefault())
                    {
                        str = Symbol.FormatPrice(Symbol.Ask);
                        value = Symbol.Ask;
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                Visible = false,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("Change"),
                Id = "Change",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null && !Symbol.Change.IsNanOrDefault())
                    {
                        str = Symbol.FormatPrice(Symbol.Change);
                        value = Symbol.Change;
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                Visible = false,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("OI"),
                Id = "OI",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null && !Symbol.OpenInterest.IsNanOrDefault())
                    {
                        // Open interest uses plain ToString, not price or quantity formatting.
                        str = Symbol.OpenInterest.ToString();
                        value = Symbol.OpenInterest;
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                Visible = false,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("DayATR"),
                Id = "DayATR",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    // Day range items need both High and Low, because the range is their
                    // difference.
                    if (Symbol != null && !Symbol.High.IsNanOrDefault() && !Symbol.Low.IsNanOrDefault())
                    {
                        var tickSize = Symbol.TickSize;
                        // Converts the day's high-low range into a count of ticks. Example: High
                        // 101.5, Low 100 and TickSize 0.25 give 1.5 / 0.25 = 6.
                        var dayATRinPoints = (Symbol.High - Symbol.Low) / tickSize;
                        var dayATRInTicksRounded = Symbol.RoundPriceToTickSize(dayATRinPoints);
                        // The rounded tick count is multiplied by the cost of one tick, giving the
                        // day range in money terms.
                        value = Symbol.GetTickCost(tickSize) * dayATRInTicksRounded;
                        str = value.ToString();
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                Visible = false,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("DayATR(ticks)"),
                Id = "DayATR(ticks)",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null && !Symbol.High.IsNanOrDefault() && !Symbol.Low.IsNanOrDefault())
                    {
                        var tickSize = Symbol.TickSize;
                        var dayATRinPoints = (Symbol.High - Symbol.Low) / tickSize;
                        // Same tick count as DayATR, shown without the tick cost.
                        value = Symbol.RoundPriceToTickSize(dayATRinPoints);
                        str = value.ToString();
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                Visible = false,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("DayATR(points)"),
                Id = "DayATR(points)",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null && !Symbol.High.IsNanOrDefault() && !Symbol.Low.IsNanOrDefault())
                    {
                        // The raw price range, rounded, without dividing by tick size. With the
                        // example above it starts from 1.5.
                        value = Symbol.RoundPriceToTickSize(Symbol.High - Symbol.Low);
                        str = value.ToString();
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                Visible = false,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("Tickcost"),
                Id = "TickCost",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    // Built from Change rather than the day range: the change is divided by tick
                    // size, rounded, and multiplied by the cost of one tick.
                    if (Symbol != null && !Symbol.Change.IsNanOrDefault())
                    {
                        var pointsRounded = Symbol.RoundPriceToTickSize(Symbol.Change / Symbol.TickSize);
                        value = Symbol.GetTickCost(Symbol.TickSize) * pointsRounded;
                        str = value.ToString();
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                Visible = false,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

            item = new ToolbarRendererLevel1Item
            {
                DefaultHeader = loc.key("Points"),
                Id = "Points",
                RequestValue = () =>
                {
                    string str = string.Empty;
                    object value = null;
                    if (Symbol != null && !Symbol.Change.IsNanOrDefault())
                    {
                        // Change expressed in ticks. Example: Change 0.75 with TickSize 0.25 gives
                        // 3 before rounding.
                        value = Symbol.RoundPriceToTickSize(Symbol.Change / Symbol.TickSize);
                        str = value.ToString();
                    }
                    return new ToolbarRendererLevel1DataItem(value, str);
                },
                Padding = 5,
                Visible = false,
                SortIndex = sort++
            };
            renderer.AddItem(item);
            items.Add(item);
			renderer.AddItem(CreateSeparator());

			// Sorts, counts rows and rebuilds the renderer; the renderer contents added above are
			// cleared and re-added here.
			UpdateItemsLayout();
        }
        /// <summary>
        /// Appends a caller-defined item after the current last item. items must not be empty, so
        /// Initialize must have run first.
        /// </summary>
        public void AddItem(string name, Func<ToolbarRendererLevel1DataItem> updateFunc, bool visible, Level1BarItemType type)
        {
            var last = items.Last();
            var item = CreateItem(type);
            // The display name is also the localization key.
            item.DefaultHeader = loc.key(name);
            // The Id is the name with spaces removed, e.g. "Open Interest" becomes "OpenInterest".
            // Two names that differ only in spaces would produce the same Id.
            item.Id = name.Replace(" ", "");
            item.RequestValue = updateFunc;
            item.Padding = 5;
            item.Visible = visible;
            // Placed after the current last item: it takes the next SortIndex and shares that
            // item's row.
            item.SortIndex = last.SortIndex + 1;
            item.RowIndex = last.RowIndex;
            items.Add(item);
            // The item is not added to the renderer directly; the rebuild inside UpdateItemsLayout
            // adds it along with a separator.
            UpdateItemsLayout();
        }
        /// <summary>
        /// Each call creates its own brush from the current theme; UpdateSeparatorsBrush later
        /// replaces it with one built from separatorColor.
        /// </summary>
        public static ToolBarRendererSeparatorItem CreateSeparator()
        {
            return new ToolBarRendererSeparatorItem
            {
                StartCoord = 5,
                Size = 30,
                SeparatorBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBorderColor),
                Padding = 5
            };
        }
        /// <summary>
        /// Detaches from the symbol and the renderer's context menu event before disposing the
        /// renderer, so no handler keeps this manager alive through those objects.
        /// </summary>
        public void Dispose()
        {
            if (symbol != null)
            {
                symbol.NewQuote -= OnNewQuote;
                symbol.NewLast -= OnNewLast;
                symbol.NewDayBar -= OnNewDayBar;
            }
            renderer.ContextMenuReady -= OnContextMenuReady;
            renderer.Dispose();
        }
        /// <summary>
        /// Applies the host's margin, column span and height to the renderer. It is skipped before
        /// Initialize, while the renderer is still null.
        /// </summary>
        public void OnLayoutUpdated(NativeThickness NonClientMargin, int columnSpan = 1, double height = 45.0)
        {
            if (renderer != null)
            {
                renderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                renderer.Layout.Margin = NonClientMargin;
                renderer.Layout.ColumnSpan = columnSpan;
                renderer.Layout.Height = height;
                // Separators are sized from the first item. Example: item Height 20 and Padding 5
                // give separators 25 tall.
                var size = items.FirstOrDefault();
                foreach (var item in renderer.Items)
                {
                    if (item is ToolBarRendererSeparatorItem punkt)
                    {
                        punkt.Size = size.Height + size.Padding;
                    }
                }
            }
        }
		/// <summary>
		/// Only level-1 items are localized; separators in the renderer are skipped by OfType.
		/// </summary>
		public void Localize()
		{
			renderer.Items.OfType<ToolbarRendererLevel1Item>().ToList().ForEach(a => a.Localize());
		}
		#endregion public methods
		#region private methods
		private void RefreshItems()
		{
			renderer.RefreshItems();
		}
		#endregion private methods
		#region on-event methods
		/// <summary>
		/// The three market data handlers only set the flag, so a burst of ticks between timer
		/// ticks becomes a single refresh.
		/// </summary>
		private void OnNewLast(Symbol sender, Last last)
		{
			needRefresh = true;
		}
		private void OnNewQuote(Symbol sender, Quote quote)
		{
			needRefresh = true;
		}
		private void OnNewDayBar(Symbol sender, DayBar dayBar)
		{
			needRefresh = true;
		}
		/// <summary>
		/// Replaces the panel colors with the theme's colors, overriding any colors chosen in
		/// settings. Only the separators are re-brushed here; item header and value colors are not
		/// pushed to the items.
		/// </summary>
		public void OnThemeChanged()
		{
			renderer?.OnThemeChanged();
			separatorColor = Application.Instance.Themes.SelectedTheme.SecondaryBorderColor;
			valueColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            valueBackgroundColor = Color.Transparent;
            headerColor = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
            headerBackgroundColor = Color.Transparent;
			UpdateSeparatorsBrush();
		}
        #endregion
        #region super refresh
        /// <summary>
        /// Gives each separator its own new brush in separatorColor.
        /// </summary>
        private void UpdateSeparatorsBrush()
        {
            foreach (var item in renderer.Items)
            {
                if (item is ToolBarRendererSeparatorItem punkt)
                {
                    punkt.SeparatorBrush = new SolidBrush(separatorColor);
                }
            }
        }
        /// <summary>
        /// Clears the renderer and re-adds the items in list order, each followed by a separator,
        /// so renderer.Items alternates item and separator and ends with a separator.
        /// </summary>
        private void RebuildItems()
        {
            renderer.ClearAll();
            foreach (var item in items)
            {
                renderer.AddItem(item);
                renderer.AddItem(CreateSeparator());
            }
        }
        #endregion
        #region public on-event methods
        /// <summary>
        /// The host timer drives repainting; a refresh runs only when something changed since the
        /// last tick.
        /// </summary>
        public void OnTimerTick()
		{
			if (needRefresh)
			{
				RefreshItems();
				// The flag is cleared after the refresh, so a change flagged during the refresh is
				// shown on a later tick.
				needRefresh = false;
			}
		}
        #endregion public on-event methods
        #region private on-event methods
        /// <summary>
        /// Hands the menu and its position to the "Customize Context Menu" plugin instead of
        /// showing it here; a null menu is ignored.
        /// </summary>
        private void OnContextMenuReady(NativeContextMenu contextMenu)
		{
			if (contextMenu == null)
			{
				return;
			}
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "Customize Context Menu",
				Parameters = new PluginParameters { { "Data", contextMenu }, { "Position", contextMenu.Position } }
			});
		}
        /// <summary>
        /// Sends the plugin a snapshot of each item's Id, name, visibility and row. Sort order is
        /// implied by list order, and the plugin reports its result back through
        /// RestoreItemsPositions.
        /// </summary>
        private void OnItemsPositionMenuItemClick(NativeMenuItem menuItem)
        {
            var parameters = new PluginParameters();
            parameters.Add("Callback", new System.Action<IEnumerable<IVisualPriority>>(RestoreItemsPositions));
            var priorities = new List<IVisualPriority>();
            foreach (var item in items)
            {
                priorities.Add(new ToolBarRendererBaseItem { Id = item.Id, Name = item.Name, Visible = item.Visible, RowIndex = item.RowIndex });
            }
            parameters.Add("Data", priorities);
            parameters.Add("MaxRowsCount", MaxRowsCount);
            parameters.Add("AllowRows", true);
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = ItemsPositionName,
                Marker = marker,
                Parameters = parameters
            });
        }
        /// <summary>
        /// The single path for order, row and visibility changes: sort, recount rows, rebuild the
        /// renderer and re-brush the separators.
        /// </summary>
        private void UpdateItemsLayout()
        {
            // List.Sort is not stable, so items with equal SortIndex may end up in either order.
            items.Sort((a, b) => a.SortIndex.CompareTo(b.SortIndex));
            // Counts distinct rows among visible items only. Example: visible items on rows 0, 0
            // and 1, plus a hidden item on row 2, give rowsCount 2.
            rowsCount = items.Where(a => a.Visible).Select(a => a.RowIndex).Distinct().Count();
            RebuildItems();
            UpdateSeparatorsBrush();
        }
        /// <summary>
        /// Used after a symbol change so each item measures itself again against the new symbol's
        /// values.
        /// </summary>
        private void ResetItemsSize()
        {
            foreach (var item in items)
            {
                item.ResetSize();
            }
        }
        /// <summary>
        /// Maps the item type to a renderer item class; any unlisted type falls back to the
        /// numerical item.
        /// </summary>
        private ToolbarRendererLevel1Item CreateItem(Level1BarItemType type)
        {
            switch (type)
            {
                case Level1BarItemType.Numerical:
                    return new ToolbarRendererLevel1Item();
                case Level1BarItemType.DateTime:
                    return new ToolbarRendererLevel1DateItem();
            }
            return new ToolbarRendererLevel1Item();
        }
        private void OnSettingsMenuItemClick(NativeMenuItem menuItem)
        {
            OpenSettings?.Invoke();
        }
        #endregion private on-event methods
        #region restore
        /// <summary>
        /// Callback from the items-position plugin. A null result is ignored; otherwise each
        /// returned entry is matched to an item by Id.
        /// </summary>
        private void RestoreItemsPositions(IEnumerable<IVisualPriority> priorities)
        {
            if (priorities == null)
            {
                return;
            }
            // Iterates a snapshot of the returned sequence.
            foreach (var item in priorities.ToList())
            {
                var found = items.Find(a => a.Id == item.Id);
                found.SortIndex = item.SortIndex;
                found.Visible = item.Visible;
                found.RowIndex = item.RowIndex;
            }
            // Relayout applies the new order and rows; the host is then asked to lay out again,
            // because a changed rowsCount changes PanelHeight.
            UpdateItemsLayout();
            LayoutUpdateRequest?.Invoke();
        }
        #endregion
    }
}
