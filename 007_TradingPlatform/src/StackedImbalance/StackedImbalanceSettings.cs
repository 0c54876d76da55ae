/*
 * Holds the settings of a stacked-imbalance chart plugin and turns them into drawing objects:
 * colors become brushes and pens, and the imbalance levels become a list sorted by ratio with a
 * matching list of styles. The constructor fills in defaults through SetDefaults, which ends in
 * OnThemeChanged, so theme colors replace the empty placeholder colors. The Settings getter builds
 * the platform's setting items from the current values. Its setter reads them back, decides
 * whether a change matters and raises SettingsUpdated when it does. Level styles are rebuilt only
 * when a level reports a change during that setter.
 */
namespace StackedImbalance
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;

	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Utils;
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance;
	using TradingPlatform.PresentationLayer.Renderers.Chart;

	/// <summary>
	/// Gets theme updates through OnThemeChanged and exposes all editable values through the
	/// Settings property.
	/// </summary>
	internal class StackedImbalanceSettings : IThemeChanged, ICustomizable, IDisposable
	{
		internal const string EnabledZonesKey = "EnabledZones";

		/// <summary>
		/// Starts false. The Settings setter assigns it from the EnabledZones switch.
		/// </summary>
		private bool enabled = false;
		public bool Enabled
		{
			get
			{
				return enabled;
			}
			set
			{
				this.enabled = value;
			}
		}

		/// <summary>
		/// Read only by the Settings getter, to pick the step of the filtered value editor. When it
		/// is null the step is 1.
		/// </summary>
		private Symbol currentSymbol;
		public Symbol CurrentSymbol
		{
			get
			{
				return currentSymbol;
			}
			internal set
			{
				currentSymbol = value;
			}
		}

		#region ZeroLevel
		private bool showZeroLevel = false;
		public bool ShowZeroLevel
		{
			get
			{
				return showZeroLevel;
			}

			private set
			{
				this.showZeroLevel = value;
			}
		}

		/// <summary>
		/// Setting a color also replaces ZeroTextBrush. An empty color leaves the brush null
		/// instead of creating one, so code that reads the brush must allow for null.
		/// </summary>
		private Color zeroTextColor;
		private Color ZeroTextColor
		{
			get
			{
				return zeroTextColor;
			}
			set
			{
				zeroTextColor = value;

				if (value.IsEmpty)
				{
					ZeroTextBrush = null;
					return;
				}

				ZeroTextBrush = new SolidBrush(zeroTextColor);
			}
		}

		private Brush zeroTextBrush;
		public Brush ZeroTextBrush
		{
			get
			{
				return zeroTextBrush;
			}
			private set
			{
				zeroTextBrush = value;
			}
		}

		/// <summary>
		/// Follows the same rule as ZeroTextColor, but produces a Pen in ZeroBackPen.
		/// </summary>
		private Color zeroBackColor;
		private Color ZeroBackColor
		{
			get
			{
				return zeroBackColor;
			}
			set
			{
				zeroBackColor = value;

				if (value.IsEmpty)
				{
					ZeroBackPen = null;
					return;
				}

				ZeroBackPen = new Pen(zeroBackColor);
			}
		}

		private Pen zeroBackPen;
		public Pen ZeroBackPen
		{
			get
			{
				return zeroBackPen;
			}
			private set
			{
				zeroBackPen = value;
			}
		}
		#endregion

		#region UnfinishedLevel
		private bool showUnfinishedLevel = true;
		public bool ShowUnfinishedLevel
		{
			get
			{
				return showUnfinishedLevel;
			}
			private set
			{
				this.showUnfinishedLevel = value;
			}
		}

		/// <summary>
		/// Mirrors the zero-level text color: an empty color gives a null UnfinishedTextBrush.
		/// </summary>
		private Color unfinishedTextColor;
		private Color UnfinishedTextColor
		{
			get
			{
				return unfinishedTextColor;
			}
			set
			{
				unfinishedTextColor = value;

				if (value.IsEmpty)
				{
					UnfinishedTextBrush = null;
					return;
				}

				UnfinishedTextBrush = new SolidBrush(unfinishedTextColor);
			}
		}

		private Brush unfinishedTextBrush;
		public Brush UnfinishedTextBrush
		{
			get
			{
				return unfinishedTextBrush;
			}
			private set
			{
				unfinishedTextBrush = value;
			}
		}

		/// <summary>
		/// Mirrors the zero-level back color: an empty color gives a null UnfinishedBackPen.
		/// </summary>
		private Color unfinishedBackColor;
		private Color UnfinishedBackColor
		{
			get
			{
				return unfinishedBackColor;
			}
			set
			{
				unfinishedBackColor = value;

				if (value.IsEmpty)
				{
					UnfinishedBackPen = null;
					return;
				}

				UnfinishedBackPen = new Pen(unfinishedBackColor);
			}
		}

		private Pen unfinishedBackPen;
		public Pen UnfinishedBackPen
		{
			get
			{
				return unfinishedBackPen;
			}
			private set
			{
				unfinishedBackPen = value;
			}
		}
		#endregion

		#region StackedImbalance
		private bool showStackedImbalanceZones = true;
		public bool ShowStackedImbalanceZones
		{
			get
			{
				return showStackedImbalanceZones;
			}
			private set
			{
				this.showStackedImbalanceZones = value;
			}
		}

		/// <summary>
		/// Defaults to All. The settings selector offers only Any and All.
		/// </summary>
		private ImbalanceIntersectionType intersectionType = ImbalanceIntersectionType.All;
		public ImbalanceIntersectionType IntersectionType
		{
			get
			{
				return intersectionType;
			}
			private set
			{
				this.intersectionType = value;
			}
		}

		/// <summary>
		/// Set to 3 by SetDefaults. The editor enforces a minimum of 1, and any change requests an
		/// update.
		/// </summary>
		private int imbalanceZonesCount;
		public int ImbalanceZonesCount
		{
			get
			{
				return imbalanceZonesCount;
			}
			private set
			{
				this.imbalanceZonesCount = value;
			}
		}

		private bool skipZeroValues = false;
		public bool SkipZeroValues
		{
			get
			{
				return skipZeroValues;
			}
			private set
			{
				this.skipZeroValues = value;
			}
		}

		/// <summary>
		/// Defaults to 0. The editor has a minimum of 0, and its step comes from CurrentSymbol.
		/// </summary>
		private double filteredValue = 0d;
		public double FilteredValue
		{
			get
			{
				return filteredValue;
			}
			private set
			{
				this.filteredValue = value;
			}
		}

		/// <summary>
		/// The setter clamps values into 1 to 10000 instead of rejecting them. For example, 0 or
		/// any negative value becomes 1, and 20000 becomes 10000, which matches the editor's
		/// Minimum and Maximum.
		/// </summary>
		private int maxZonesCount;
		public int MaxZonesCount
		{
			get
			{
				return maxZonesCount;
			}
			set
			{
				if (value < 1)
				{
					maxZonesCount = 1;
					return;
				}
				else if (value > 10000)
				{
					maxZonesCount = 10000;
					return;
				}

				maxZonesCount = value;
			}
		}
		#endregion

		#region Levels
		/// <summary>
		/// Levels in the order they were created. The Settings getter and setter both walk this
		/// list, so its order is the order of the levels' setting items.
		/// </summary>
		private List<ImbalanceLevel> imbalanceLevels;
		public List<ImbalanceLevel> ImbalanceLevels
		{
			get
			{
				return imbalanceLevels;
			}
			private set
			{
				imbalanceLevels = value;
			}
		}

		/// <summary>
		/// Holds the same ImbalanceLevel objects as ImbalanceLevels, kept by
		/// UpdateSortedLevelStyles in descending Ratio order.
		/// </summary>
		private List<ImbalanceLevel> sortedImbalanceLevels;
		public List<ImbalanceLevel> SortedImbalanceLevels
		{
			get
			{
				return sortedImbalanceLevels;
			}
			private set
			{
				sortedImbalanceLevels = value;
			}
		}

		/// <summary>
		/// Entry i describes SortedImbalanceLevels[i]. Both lists are rebuilt together, so they
		/// must keep the same length and order.
		/// </summary>
		private List<ImbalanceLevelStyle> sortedImbalanceLevelStyles;
		public List<ImbalanceLevelStyle> SortedImbalanceLevelStyles
		{
			get
			{
				return sortedImbalanceLevelStyles;
			}
			private set
			{
				sortedImbalanceLevelStyles = value;
			}
		}
		#endregion

		/// <summary>
		/// Raised at the end of the Settings setter, and only when updateNeeded or the level change
		/// flag is true.
		/// </summary>
		public event Action SettingsUpdated;

		private bool showHighLowRatio = true;
		public bool ShowHighLowRatio
		{
			get
			{
				return showHighLowRatio;
			}
			private set
			{
				this.showHighLowRatio = value;
			}
		}

		/// <summary>
		/// Created once in the constructor with an empty color. Nothing else in this class assigns
		/// it.
		/// </summary>
		private MultiModeBrush levelMultiBrush;
		internal MultiModeBrush LevelMultiBrush
		{
			get
			{
				return levelMultiBrush;
			}
			set
			{
				levelMultiBrush = value;
			}
		}

		#region Constructor
		/// <summary>
		/// The lists must exist before SetDefaults adds levels to them. The empty colors set here
		/// are replaced by OnThemeChanged at the end of SetDefaults.
		/// </summary>
		public StackedImbalanceSettings()
		{
			ImbalanceLevels = new List<ImbalanceLevel>();
			SortedImbalanceLevels = new List<ImbalanceLevel>();
			SortedImbalanceLevelStyles = new List<ImbalanceLevelStyle>();
			MaxZonesCount = 1000;
			ZeroTextColor = Color.Empty;
			ZeroBackColor = Color.Empty;
			UnfinishedTextColor = Color.Empty;
			UnfinishedBackColor = Color.Empty;
			LevelMultiBrush = new MultiModeBrush(Color.Empty, 2d);
			SetDefaults();
		}

		/// <summary>
		/// Resets the flags and appends three levels with ids 1 to 3 to ImbalanceLevels, then
		/// rebuilds the sorted list and styles and applies the theme colors.
		/// </summary>
		public void SetDefaults()
		{
			ShowZeroLevel = false;
			ShowUnfinishedLevel = true;
			ShowStackedImbalanceZones = true;
			SkipZeroValues = false;
			IntersectionType = ImbalanceIntersectionType.All;
			FilteredValue = 0;
			ImbalanceZonesCount = 3;
			// Only level 1 shows its ratio. The values 3, 6 and 9 are passed as each level's
			// filterValue.
			ImbalanceLevels.Add(CreateImbalanceLevel(1, true, 3, true));
			ImbalanceLevels.Add(CreateImbalanceLevel(2, false, 6, true));
			ImbalanceLevels.Add(CreateImbalanceLevel(3, false, 9, true));
			// This is a new list holding the same level objects, so the sort in
			// UpdateSortedLevelStyles leaves ImbalanceLevels in its original order.
			SortedImbalanceLevels = new List<ImbalanceLevel>(ImbalanceLevels);
			UpdateSortedLevelStyles();

			// Runs last so that the zero and unfinished colors, and their brushes and pens, come
			// from the current theme.
			OnThemeChanged();
		}

		/// <summary>
		/// Sorts by Ratio in descending order, then builds one style per level in that order. For
		/// example, with Ratio values 3, 6 and 9 the order becomes 9, 6, 3, so style 0 belongs to
		/// the highest ratio.
		/// </summary>
		private void UpdateSortedLevelStyles()
		{
			SortedImbalanceLevels.Sort((a, b) => a.Ratio.CompareTo(b.Ratio) * -1);
			List<ImbalanceLevelStyle> styles = new List<ImbalanceLevelStyle>();
			for (int i = 0; i < SortedImbalanceLevels.Count; i++)
			{
				ImbalanceLevel imbalanceLevel = SortedImbalanceLevels[i];
				// New SolidBrush objects are made from each level's buy and sell back colors every
				// time this method runs.
				ImbalanceLevelMultiBrush multiBrush = new ImbalanceLevelMultiBrush()
				{
					BuyBrush = new SolidBrush(imbalanceLevel.BuyBackColor),
					SellBrush = new SolidBrush(imbalanceLevel.SellBackColor)
				};

				styles.Add(new ImbalanceLevelStyle()
				{
					BuyTextColor = imbalanceLevel.BuyTextColor,
					SellTextColor = imbalanceLevel.SellTextColor,
					MultiBrush = multiBrush,
					UseScalingFont = imbalanceLevel.UseScalingFont,
					FontManager = imbalanceLevel.FontManager,
					UseTextColor = imbalanceLevel.UseTextColor
				});
			}
			// The new list replaces the old one instead of being edited in place.
			SortedImbalanceLevelStyles = styles;
		}

		/// <summary>
		/// Both back colors use the theme's buy or sell RGB with an alpha of 50 out of 255. The
		/// text colors use the theme colors unchanged, read from the theme selected at the moment
		/// of the call.
		/// </summary>
		private ImbalanceLevel CreateImbalanceLevel(int id, bool showImbalanceRatio, double filterValue, bool showBackColor)
		{
			Color buyColorTheme = Application.Instance.Themes.SelectedTheme.BuyColor;
			Color sellColorTheme = Application.Instance.Themes.SelectedTheme.SellColor;
			Color buyBackColor = Color.FromArgb(50, buyColorTheme.R, buyColorTheme.G, buyColorTheme.B);
			Color sellBackColor = Color.FromArgb(50, sellColorTheme.R, sellColorTheme.G, sellColorTheme.B);
			Color defaultBuyColor = buyColorTheme;
			Color defaultSellColor = sellColorTheme;
			return new ImbalanceLevel(id, showImbalanceRatio, filterValue, buyBackColor, sellBackColor, defaultBuyColor, defaultSellColor, showBackColor);
		}
		#endregion

		#region Settings
		/// <summary>
		/// The getter builds a new list on every read. The EnabledZones switch comes first, and the
		/// items after it are tied to it through one relation on that switch's value true.
		/// </summary>
		public IList<SettingItem> Settings
		{
			get
			{
				List<SettingItem> settings = new List<SettingItem>();
				settings.Add(new SettingItemBooleanSwitcher(Strings.EnabledZones, Enabled, 0)
				{
					Text = loc._(Strings.EnablePlugin, null, Strings.PluginSettings),
					ValueChangingBehavior = SettingItemValueChangingBehavior.Manual
				});

				// The step is the lot step when the platform shows quantities of this symbol type
				// in lots, and the notional value step otherwise. The editor's decimal places are
				// derived from this step.
				double increment = 1f;
				if (CurrentSymbol != null)
					increment = Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType) ? CurrentSymbol.LotStep : CurrentSymbol.NotionalValueStep;

				// order is not advanced inside the loop, so every level receives 0. The items
				// after the loop are placed at 10, 20, 30 and so on.
				int order = 0;
				SettingItemRelationEnability relation = new SettingItemRelationEnability(Strings.EnabledZones, true);
				foreach (ImbalanceLevel level in ImbalanceLevels)
				{
					settings.AddRange(level.GetSettings(relation, order));
				}

				settings.Add(new SettingItemDouble(Strings.FilteredValue, FilteredValue, order += 10)
				{
					Text = loc._(Strings.FilteredValueDesc, null, Strings.PluginSettings),
					Increment = increment,
					DecimalPlaces = CoreMath.GetValuePrecision((decimal)increment),
					Minimum = 0,
					Relation = relation,
					ValueChangingBehavior = SettingItemValueChangingBehavior.Manual
				});

				settings.Add(new SettingItemBoolean(Strings.SkipZeroValues, SkipZeroValues, order += 10)
				{
					Text = loc._(Strings.SkipZeroValuesDesc, null, Strings.PluginSettings),
					Relation = relation,
					ValueChangingBehavior = SettingItemValueChangingBehavior.Manual
				});

				settings.Add(new SettingItemBoolean(Strings.ShowZoneList, ShowStackedImbalanceZones, order += 10)
				{
					Text = loc._(Strings.ShowStackedImbalanceZoneList, null, Strings.PluginSettings),
					Relation = relation,
				});

				settings.Add(new SettingItemSelectorLocalized(Strings.IntersectionType, new SelectItem(Strings.IntersectionType, (int)IntersectionType), new List<SelectItem>()
				{
					new SelectItem(EnumExtensions.GetDescription(ImbalanceIntersectionType.Any), (int)ImbalanceIntersectionType.Any),
					new SelectItem(EnumExtensions.GetDescription(ImbalanceIntersectionType.All), (int)ImbalanceIntersectionType.All)
				}, order += 10)
				{
					Text = loc._(Strings.IntersectionTypeDesc, null, Strings.PluginSettings),
					ValueChangingBehavior = SettingItemValueChangingBehavior.Manual,
					Relation = relation
				});

				settings.Add(new SettingItemInteger(Strings.ImbalanceZonesCount, ImbalanceZonesCount, order += 10)
				{
					Text = loc._(Strings.ImbalanceZonesCountDesc, null, Strings.PluginSettings),
					Increment = 1,
					Minimum = 1,
					Relation = relation,
					ValueChangingBehavior = SettingItemValueChangingBehavior.Manual
				});

				settings.Add(new SettingItemInteger(Strings.MaxZonesCount, MaxZonesCount, order += 10)
				{
					Text = "Max Zones Count",
					Minimum = 1,
					Maximum = 10000,
					Relation = relation,
					ValueChangingBehavior = SettingItemValueChangingBehavior.Manual
				});

				// The zero-level pair is stored under the UnfinishedImbalanceTextPair key, and the
				// setter reads it back from that same key. The pair's checkbox carries
				// ShowZeroLevel.
				settings.Add(new SettingItemPairColor(Strings.UnfinishedImbalanceTextPair, new PairColor(ZeroTextColor, ZeroBackColor, loc._(Strings.TextColor, null, Strings.PluginSettings), loc._(Strings.BackgroundColor, null, Strings.PluginSettings)), order += 10)
				{
					WithCheckBox = true,
					AllowDisableColor1 = true,
					AllowDisableColor2 = true,
					Text = loc._(Strings.ZeroLevel, null, Strings.PluginSettings),
					Checked = ShowZeroLevel,
					Relation = relation
				});

				settings.Add(new SettingItemPairColor(Strings.UnfinishedPair, new PairColor(UnfinishedTextColor, UnfinishedBackColor, loc._(Strings.TextColor, null, Strings.PluginSettings), loc._(Strings.BackgroundColor, null, Strings.PluginSettings)), order += 10)
				{
					WithCheckBox = true,
					AllowDisableColor1 = true,
					AllowDisableColor2 = true,
					Text = loc._(Strings.UnfinishedLevel, null, Strings.PluginSettings),
					Checked = ShowUnfinishedLevel,
					Relation = relation
				});

				return settings;
			}
			// Applies only items that are present and of the expected type. A missing item leaves
			// its property unchanged.
			set
			{
				SettingsHolder settings = new SettingsHolder(value);
				bool updateNeeded = false;

				if (settings.TryGetValue(Strings.EnabledZones, out SettingItem item))
				{
					Enabled = (bool)item.Value;

					// Turning the plugin on through a manual change requests an update. Turning it
					// off, or a change that is not manual, does not request one by itself.
					if (Enabled && updateNeeded == false)
						updateNeeded = item.ValueChangingReason == SettingItemValueChangingReason.Manual;
				}

				if (settings.TryGetValue(Strings.UnfinishedImbalanceTextPair, out item)
					&& item is SettingItemPairColor zeroLevel)
				{
					ShowZeroLevel = zeroLevel.Checked;
					PairColor color = (PairColor)zeroLevel.Value;
					ZeroTextColor = color.Color1;
					ZeroBackColor = color.Color2;
				}

				if (settings.TryGetValue(Strings.UnfinishedPair, out item)
					&& item is SettingItemPairColor unfinishedLevel)
				{
					ShowUnfinishedLevel = unfinishedLevel.Checked;
					PairColor color = (PairColor)unfinishedLevel.Value;
					UnfinishedTextColor = color.Color1;
					UnfinishedBackColor = color.Color2;
				}

				if (settings.TryGetValue(Strings.FilteredValue, out item)
					&& item is SettingItemDouble filteredValue)
				{
					double newVal = (double)filteredValue.Value;

					// Any change of the filtered value requests an update, whatever the reason for
					// the change.
					updateNeeded |= newVal != FilteredValue;
					FilteredValue = newVal;
				}

				if (settings.TryGetValue(Strings.SkipZeroValues, out item)
					&& item is SettingItemBoolean skipZero)
				{
					bool newVal = (bool)skipZero.Value;

					// Skip-zero, like the intersection type below, requests an update only when
					// the value changed and the change was manual.
					if (newVal != SkipZeroValues)
					{
						SkipZeroValues = newVal;

						if (!updateNeeded)
							updateNeeded = item.ValueChangingReason == SettingItemValueChangingReason.Manual;
					}
				}

				if (settings.TryGetValue(Strings.IntersectionType, out item)
					&& (item?.Value as SelectItem) is SelectItem type)
				{
					// The selected value is cast to the enum, so the select items must carry the
					// enum's integer values, as built in the getter.
					ImbalanceIntersectionType newVal = (ImbalanceIntersectionType)type.Value;

					if (newVal != IntersectionType)
					{
						IntersectionType = newVal;

						if (!updateNeeded)
							updateNeeded = item.ValueChangingReason == SettingItemValueChangingReason.Manual;
					}
				}

				// Changing the zone list visibility never raises SettingsUpdated by itself.
				if (settings.TryGetValue(Strings.ShowZoneList, out item)
					&& item is SettingItemBoolean showZoneList)
					ShowStackedImbalanceZones = (bool)showZoneList.Value;

				if (settings.TryGetValue(Strings.ImbalanceZonesCount, out item)
					&& item is SettingItemInteger zonesCount)
				{
					int newVal = (int)zonesCount.Value;
					updateNeeded |= newVal != ImbalanceZonesCount;
					ImbalanceZonesCount = newVal;
				}
				
				// Each level reads its own items from the full incoming list and may set this
				// shared flag. When the flag is set, the sorted styles are rebuilt below.
				bool updateBuySellBrush = false;
				foreach (ImbalanceLevel level in ImbalanceLevels)
				{
					level.SetSettings(value, ref updateBuySellBrush);
				}

				if(settings.TryGetValue(Strings.MaxZonesCount, out item))
				{
					int max = (int)item.Value;
					// MaxZonesCount is taken whenever the incoming value differs, whatever the
					// reason for the change.
					if (MaxZonesCount != max)
					{
						// The setter clamps the value, so an incoming 20000 is stored as 10000.
						// Because 10000 still differs from 20000, the same incoming value requests
						// an update again on the next assignment.
						MaxZonesCount = max;
						updateNeeded = true;
					}
				}

				// Rebuilding the styles before the event is raised means handlers see the new
				// styles.
				if (updateBuySellBrush)
					UpdateSortedLevelStyles();

				if(updateNeeded || updateBuySellBrush)
				{
					SettingsUpdated?.Invoke();
				}
			}
		}
		#endregion

		/// <summary>
		/// Sets the zero background to the theme's info color at alpha 127 and both text colors to
		/// the theme's primary text color. The unfinished background is a fixed color that does not
		/// follow the theme. Each assignment also rebuilds the matching brush or pen.
		/// </summary>
		public void OnThemeChanged()
		{
			ZeroBackColor = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.InfoColor);
			ZeroTextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
			UnfinishedBackColor = Color.FromArgb(255, 99, 53, 153);
			UnfinishedTextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
		}

		public void Dispose()
		{

		}
	}
}
