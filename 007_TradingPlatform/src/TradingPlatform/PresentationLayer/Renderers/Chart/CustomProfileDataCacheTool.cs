/*
 * A two-point chart drawing that holds two volume-profile footprints, main and additional, each
 * driven by its own content settings. It also holds options for a totals box and for POC and
 * value-area extension lines with their labels. The Settings getter builds a list of base items,
 * volume filter, step and delta algorithm, a total group, and two named groups assembled by
 * CreateGroupIfNeeded. The setter reads the same names back into fields and fires
 * OnSettingsChanged for the lock, filter, step and delta items. LoadWithShadow replaces any
 * running profile calculation with a new one over the chosen time range, and the IsTask properties
 * read that task's progress state.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Linq;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Chart;
	using TradingPlatform.BusinessLayer.Utils;
	using TradingPlatform.PresentationLayer.Localization;
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
	using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
	using TradingPlatform.PresentationLayer.Renderers.Chart;
	using TradingPlatform.PresentationLayer.Themes;

	/// <summary>
	/// Min and max point counts are both 2, so the drawing is always defined by exactly two anchor
	/// points; the constructor fills every settings object before InitPoints runs.
	/// </summary>
	public sealed class CustomProfileDataCacheTool : FillableDataCacheTool
	{
		#region static field
		/// <summary>
		/// Group names are used as keys twice: the getter names the groups with them and the setter
		/// looks them up by them, so both sides must use the same constant or the group's values
		/// are silently ignored on apply.
		/// </summary>
		private const string MainContentGroupName = "MainContent";

		private const string AdditionalContentGroupName = "AdditionalContent";
		#endregion

		#region private fields

		/// <summary>
		/// Callback raised by the Settings setter whenever a lock, filter, step or delta item is
		/// present in the applied list; total and color items do not raise it.
		/// </summary>
		private Action onSettingsChanged;

		private VolumeProfileContentSettings mainContentSettings;

		private VolumeProfileFootprint mainVolumeProfileFootprint;

		private VolumeProfileContentSettings additionalContentSettings;

		private VolumeProfileFootprint additionalVolumeProfileFootprint;

		/// <summary>
		/// Set by LoadWithShadow and cleared by StopLoading; all IsTask and TaskWasLoaded checks
		/// read its progress state.
		/// </summary>
		private IVolumeAnalysisCalculationTask currentCalculationTask;

		/// <summary>
		/// Stored at the start of LoadWithShadow, before the calculation request is made, so it
		/// reflects the last requested range even while loading.
		/// </summary>
		private Interval<DateTime> interval;

		/// <summary>
		/// Minimum volume passed into every calculation request; the settings UI keeps it at 0 or
		/// above.
		/// </summary>
		private double filteredVolume;

		/// <summary>
		/// Price step passed into the calculation request; defaults to 1 and the settings UI does
		/// not allow values below 1.
		/// </summary>
		private int customStep;

		private bool showTotal;

		private bool showTotalDataType;

		private Font totalFont;

		private Color totalFontColor;

		private Color totalPositiveFontColor;

		private Color totalNegativeFontColor;

		private Color totalDefaultFontColor;

		private bool useCustomTotalFontColor;

		private bool useCustomTotalBackColor;

		private bool useCustomPositiveTotalFontColor;

		private bool useCustomPositiveTotalBackColor;

		private bool useCustomNegativeTotalFontColor;

		private bool useCustomNegativeTotalBackColor;

		/// <summary>
		/// Starts as default(Color), which equals Color.Empty, so TotalDefaultBackBrush stays null
		/// until a non-empty color is assigned; Dispose uses null-conditional calls for that
		/// reason.
		/// </summary>
		private Color totalDefaultBackColor;

		/// <summary>
		/// Brush fields are public and rebuilt only by the matching color setter, so they are read
		/// by drawing code but should be changed through the color properties.
		/// </summary>
		public Brush TotalDefaultBackBrush;

		private Color totalBackColor;

		public Brush TotalBackBrush;

		private Color totalPositiveBackColor;

		public Brush TotalPositiveBackBrush;

		private Color totalNegativeBackColor;

		public Brush TotalNegativeBackBrush;

		private PriceLevelIntersectionType pocIntersectionType;

		private PriceLevelIntersectionType vaIntersectionType;

		private bool drawPOCExtensionMarker;

		private bool drawVAExtensionMarkers;

		private VolumeProfileLineLabelInfo pocLineLabelInfo;

		private VolumeProfileLineLabelInfo vaHLineLabelInfo;

		private VolumeProfileLineLabelInfo vaLLineLabelInfo;

		private DeltaCalculationTypeWithDefault deltaCalculationType;

		private SymbolVolumeType firstSymbolVolumeType;
		#endregion

		#region public properties
		public override DrawingType Type => DrawingType.VolumeProfileSimple;

		public Action OnSettingsChanged
		{
			get
			{
				return onSettingsChanged;
			}
			set
			{
				onSettingsChanged = value;
			}
		}

		public VolumeProfileContentSettings MainContentSettings
		{
			get
			{
				return mainContentSettings;
			}
			private set
			{
				mainContentSettings = value;
			}
		}

		public VolumeProfileFootprint MainVolumeProfileFootprint
		{
			get
			{
				return mainVolumeProfileFootprint;
			}
			private set
			{
				mainVolumeProfileFootprint = value;
			}
		}

		public VolumeProfileContentSettings AdditionalContentSettings
		{
			get
			{
				return additionalContentSettings;
			}
			private set
			{
				additionalContentSettings = value;
			}
		}

		public VolumeProfileFootprint AdditionalVolumeProfileFootprint
		{
			get
			{
				return additionalVolumeProfileFootprint;
			}
			private set
			{
				additionalVolumeProfileFootprint = value;
			}
		}

		public IVolumeAnalysisCalculationTask CurrentCalculationTask
		{
			get
			{
				return currentCalculationTask;
			}
			private set
			{
				currentCalculationTask = value;
			}
		}

		public Interval<DateTime> Interval
		{
			get
			{
				return interval;
			}
			private set
			{
				interval = value;
			}
		}

		public double FilteredVolume
		{
			get
			{
				return filteredVolume;
			}
			private set
			{
				filteredVolume = value;
			}
		}

		public int CustomStep
		{
			get
			{
				return customStep;
			}
			set
			{
				customStep = value;
			}
		}

		public bool ShowTotal
		{
			get
			{
				return showTotal;
			}
			set
			{
				showTotal = value;
			}
		}

		public bool ShowTotalDataType
		{
			get
			{
				return showTotalDataType;
			}
			private set
			{
				showTotalDataType = value;
			}
		}

		public Font TotalFont
		{
			get
			{
				return totalFont;
			}
			private set
			{
				totalFont = value;
			}
		}

		public Color TotalFontColor
		{
			get
			{
				return totalFontColor;
			}
			private set
			{
				totalFontColor = value;
			}
		}

		public Color TotalPositiveFontColor
		{
			get
			{
				return totalPositiveFontColor;
			}
			private set
			{
				totalPositiveFontColor = value;
			}
		}

		public Color TotalNegativeFontColor
		{
			get
			{
				return totalNegativeFontColor;
			}
			private set
			{
				totalNegativeFontColor = value;
			}
		}

		public Color TotalDefaultFontColor
		{
			get
			{
				return totalDefaultFontColor;
			}
			private set
			{
				totalDefaultFontColor = value;
			}
		}

		public bool UseCustomTotalFontColor
		{
			get
			{
				return useCustomTotalFontColor;
			}
			set
			{
				useCustomTotalFontColor = value;
			}
		}

		public bool UseCustomTotalBackColor
		{
			get
			{
				return useCustomTotalBackColor;
			}
			set
			{
				useCustomTotalBackColor = value;
			}
		}

		public bool UseCustomPositiveTotalFontColor
		{
			get
			{
				return useCustomPositiveTotalFontColor;
			}
			set
			{
				useCustomPositiveTotalFontColor = value;
			}
		}

		public bool UseCustomPositiveTotalBackColor
		{
			get
			{
				return useCustomPositiveTotalBackColor;
			}
			set
			{
				useCustomPositiveTotalBackColor = value;
			}
		}

		public bool UseCustomNegativeTotalFontColor
		{
			get
			{
				return useCustomNegativeTotalFontColor;
			}
			set
			{
				useCustomNegativeTotalFontColor = value;
			}
		}

		public bool UseCustomNegativeTotalBackColor
		{
			get
			{
				return useCustomNegativeTotalBackColor;
			}
			set
			{
				useCustomNegativeTotalBackColor = value;
			}
		}

		private Color TotalDefaultBackColor
		{
			get
			{
				return totalDefaultBackColor;
			}
			set
			{
				// Skipping equal values avoids building a new brush on every settings apply; on a
				// fresh instance, assigning Color.Empty is equal to the initial value and leaves
				// the brush null.
				if (totalDefaultBackColor.Equals(value))
				{
					return;
				}

				totalDefaultBackColor = value;
				TotalDefaultBackBrush = new SolidBrush(value);
			}
		}

		private Color TotalBackColor
		{
			get
			{
				return totalBackColor;
			}
			set
			{
				if (totalBackColor.Equals(value))
				{
					return;
				}

				totalBackColor = value;
				TotalBackBrush = new SolidBrush(value);
			}
		}

		public Color TotalPositiveBackColor
		{
			get
			{
				return totalPositiveBackColor;
			}
			set
			{
				if (totalPositiveBackColor.Equals(value))
				{
					return;
				}

				totalPositiveBackColor = value;
				TotalPositiveBackBrush = new SolidBrush(value);
			}
		}

		public Color TotalNegativeBackColor
		{
			get
			{
				return totalNegativeBackColor;
			}
			set
			{
				if (totalNegativeBackColor.Equals(value))
				{
					return;
				}

				totalNegativeBackColor = value;
				TotalNegativeBackBrush = new SolidBrush(value);
			}
		}

		/// <summary>
		/// While set to DoNot, RelationMethod hides the POC marker and POC label items, whatever
		/// the highlight setting is.
		/// </summary>
		internal PriceLevelIntersectionType POCIntersectionType
		{
			get
			{
				return pocIntersectionType;
			}
			set
			{
				pocIntersectionType = value;
			}
		}

		/// <summary>
		/// While set to DoNot, RelationMethod2 hides the value-area marker and the VAH and VAL
		/// label items.
		/// </summary>
		internal PriceLevelIntersectionType VAIntersectionType
		{
			get
			{
				return vaIntersectionType;
			}
			set
			{
				vaIntersectionType = value;
			}
		}

		public bool DrawPOCExtensionMarker
		{
			get
			{
				return drawPOCExtensionMarker;
			}
			private set
			{
				drawPOCExtensionMarker = value;
			}
		}

		public bool DrawVAExtensionMarkers
		{
			get
			{
				return drawVAExtensionMarkers;
			}
			private set
			{
				drawVAExtensionMarkers = value;
			}
		}

		internal VolumeProfileLineLabelInfo POCLineLabelInfo
		{
			get
			{
				return pocLineLabelInfo;
			}
			private set
			{
				pocLineLabelInfo = value;
			}
		}

		internal VolumeProfileLineLabelInfo VAHLineLabelInfo
		{
			get
			{
				return vaHLineLabelInfo;
			}
			private set
			{
				vaHLineLabelInfo = value;
			}
		}

		internal VolumeProfileLineLabelInfo VALLineLabelInfo
		{
			get
			{
				return vaLLineLabelInfo;
			}
			private set
			{
				vaLLineLabelInfo = value;
			}
		}

		public DeltaCalculationTypeWithDefault DeltaCalculationType
		{
			get
			{
				return deltaCalculationType;
			}
			private set
			{
				deltaCalculationType = value;
			}
		}

		/// <summary>
		/// Backing field has a different name than the property; the getter and
		/// GetLocalizedSettings calls read this value to localize both content groups.
		/// </summary>
		public SymbolVolumeType SymbolVolumeType
		{
			get
			{
				return firstSymbolVolumeType;
			}
			set
			{
				firstSymbolVolumeType = value;
			}
		}

		public override int MaxPointsCount => 2;

		public override int MinPointsCount => 2;
		#endregion

		/// <summary>
		/// Only the main content starts enabled; the additional content is disabled, half-width,
		/// placed on the right, and its position and value alignment cannot be changed by the user.
		/// </summary>
		public CustomProfileDataCacheTool()
		{
			this.DeltaCalculationType = DeltaCalculationTypeWithDefault.Default;
			this.SymbolVolumeType = SymbolVolumeType.Default;

			this.AllowIsBackgroundProperty = true;

			this.CustomStep = 1;

			// Main content shows a histogram with solid fill and left-aligned values, with labels
			// and totals turned off but value settings allowed.
			this.MainContentSettings = new VolumeProfileContentSettings(1)
			{
				Enabled = true,
				ShowSideLine = false,
				AllowTotal = false,
				VisualizationMode = VolumeProfileVisualizationMode.Histogram,
				VisualizationFillType = VolumeProfileVisualizationFillType.Solid,
				ValueAligment = NativeAlignment.Left,
				LabelOffset = 2.5f,
				ValueAreaView = VolumeProfileValueAreaView.FullView,
				AllowLabels = false,
				AllowValueSettings = true,
			};

			this.MainVolumeProfileFootprint = new VolumeProfileFootprint();
			// The content settings must be added to the footprint here, because later settings
			// changes are applied through MainContentSettings and the footprint reads its
			// ContentSettings list.
			this.MainVolumeProfileFootprint.ContentSettings.Add(this.MainContentSettings);

			// Additional content disables POC and value-area intersection info, so only the main
			// group offers the extension-line options.
			this.AdditionalContentSettings = new VolumeProfileContentSettings(1)
			{
				Enabled = false,
				ShowSideLine = false,
				AllowTotal = false,
				VisualizationMode = VolumeProfileVisualizationMode.Histogram,
				VisualizationFillType = VolumeProfileVisualizationFillType.Solid,
				WidthOfHistogramPercent = 50,
				ValueAligment = NativeAlignment.Right,
				Position = HistogramPosition.Right,
				AllowPositionSettings = false,
				LabelOffset = 2.5f,
				ValueAreaView = VolumeProfileValueAreaView.FullView,
				EnabledPOCAndVAIntersectionInfo = false,
				AllowLabels = false,
				AllowValueSettings = true,
				AllowValueAlignment = false,
			};

			this.AdditionalVolumeProfileFootprint = new VolumeProfileFootprint();
			this.AdditionalVolumeProfileFootprint.ContentSettings.Add(this.AdditionalContentSettings);

			this.ShowTotal = true;
			// Line color comes from the theme accent at construction time; fill stays empty and no
			// ray is drawn beyond the points.
			this.Color = Application.Instance.Themes.SelectedTheme.AccentColor;
			this.Style = LineStyle.Dash;
			this.FillColor = Color.Empty;
			this.RayType = DrawingRayType.NoRay;

			// Both extension types start at DoNot, so the marker and label items are hidden until
			// the user picks Top, Middle or Bottom.
			this.VAIntersectionType = PriceLevelIntersectionType.DoNot;
			this.POCIntersectionType = PriceLevelIntersectionType.DoNot;
			this.DrawPOCExtensionMarker = false;
			this.DrawVAExtensionMarkers = false;
			this.POCLineLabelInfo = new VolumeProfileLineLabelInfo(ConstantsLoader.DefaultString_POC, Application.Instance.Themes.SelectedTheme.WarningColor, new Font(ConstantsLoader.DefaultFontName_SegoeUI, 10F, FontStyle.Regular));
			this.VAHLineLabelInfo = new VolumeProfileLineLabelInfo(ConstantsLoader.DefaultString_Neutral_VAH, Color.FromArgb(0, 86, 108), new Font(ConstantsLoader.DefaultFontName_SegoeUI, 10F, FontStyle.Regular));
			this.VALLineLabelInfo = new VolumeProfileLineLabelInfo(ConstantsLoader.DefaultString_Neutral_VAL, Color.FromArgb(0, 86, 108), new Font(ConstantsLoader.DefaultFontName_SegoeUI, 10F, FontStyle.Regular));

			this.InitPoints(8);
		}


		/// <summary>
		/// Builds the settings each time it is read, so the items reflect current field values; the
		/// base list is extended in place and returned.
		/// </summary>
		public override IList<SettingItem> Settings
		{
			get
			{
				IList<SettingItem> settings = base.Settings;
				SettingsHolder settingsDictionary = new SettingsHolder(settings);
				SettingItemSeparatorGroup separatorGroupForVolume = new SettingItemSeparatorGroup(string.Empty, 5);
				SettingItemSeparatorGroup separatorGroupForHeader = new SettingItemSeparatorGroup(Strings.AdditionalSeparatorGroup, 50);

				// Without a symbol the increment falls back to 1.0; with one, it uses the lot step
				// when quantities are shown in lots, else the notional value step, and
				// DecimalPlaces follows that step.
				var lotStepOrNotionalStep = 1.0;
				if (this.Symbol is not null)
				{
					lotStepOrNotionalStep = Application.Instance.NeedDisplayQuantityInLots(this.Symbol.SymbolType) ? this.Symbol.LotStep : this.Symbol.NotionalValueStep;
				}

				// settings for the entire custom volume profile tool
				settings.Add(new SettingItemDouble(nameof(FilteredVolume), this.FilteredVolume)
				{
					Text = loc._("Filter minimum volume (lots)", negative: Strings.DefaultIfMissing_EnterNegative),
					Increment = lotStepOrNotionalStep,
					DecimalPlaces = CoreMath.GetValuePrecision((decimal)lotStepOrNotionalStep),
					Minimum = 0,
					ValueChangingBehavior = SettingItemValueChangingBehavior.Partially,
					SeparatorGroup = separatorGroupForVolume
				});
				// Increment and minimum of 1 keep the step a positive whole number of price steps.
				settings.Add(new SettingItemInteger(nameof(this.CustomStep), this.CustomStep)
				{
					Text = loc._("Price step", negative: Strings.DefaultIfMissing_EnterNegative),
					Increment = 1,
					Minimum = 1,
					ValueChangingBehavior = SettingItemValueChangingBehavior.Partially,
					SeparatorGroup = separatorGroupForVolume
				});
				// Selector value is a SelectItem carrying the current enum as int, which the
				// setter unwraps through SelectItem.Value back into
				// DeltaCalculationTypeWithDefault.
				settings.Add(new SettingItemSelectorLocalized(nameof(this.DeltaCalculationType), new SelectItem(DeltaCalculationTypeWithDefault.Default.ToString(), (int)DeltaCalculationType), VolumeProfileUtils.GetLocalizedDeltaCalculationType(this.Symbol))
				{
					Text = loc._("Algo Type", negative: Strings.DefaultIfMissing_EnterNegative),
					ValueChangingBehavior = SettingItemValueChangingBehavior.Partially,
					SeparatorGroup = separatorGroupForVolume
				});

				// settings for the total section
				var totalGroup = new SettingItemSeparatorGroup("Total", 30) { ItemsEnabilitySettingName = nameof(this.ShowTotal) };
				settings.Add(new SettingItemBooleanSwitcher(nameof(this.ShowTotal), this.ShowTotal)
				{
					Text = loc._("Show total", negative: Strings.DefaultIfMissing_EnterNegative),
					SeparatorGroup = totalGroup,
				});

				// One relation object is shared by the data-type checkbox and all three color
				// pairs, so each of them is enabled only while ShowTotal is true.
				var showTotalGroupRelation = new SettingItemRelationEnability(nameof(this.ShowTotal), true);

				settings.Add(new SettingItemBoolean(nameof(this.ShowTotalDataType), this.ShowTotalDataType)
				{
					Text = loc._("Show cached total tick data", negative: Strings.DefaultIfMissing_EnterNegative),
					Relation = showTotalGroupRelation,
					SeparatorGroup = totalGroup,
				});

				// Either color in a pair may be disabled; the setter turns a disabled (empty)
				// color into a false UseCustom flag for that part.
				settings.Add(new SettingItemPairColor(nameof(this.TotalFontColor), new PairColor(this.TotalFontColor, this.TotalBackColor, ConstantsLoader.DefaultString_Color, ConstantsLoader.DefaultString_Background))
				{
					Text = loc._("Default text and background color", negative: Strings.DefaultIfMissing_EnterNegative),
					AllowDisableColor1 = true,
					AllowDisableColor2 = true,
					Relation = showTotalGroupRelation,
					SeparatorGroup = totalGroup,
				});

				settings.Add(new SettingItemPairColor(nameof(this.TotalPositiveFontColor), new PairColor(this.TotalPositiveFontColor, this.TotalPositiveBackColor, ConstantsLoader.DefaultString_Color, ConstantsLoader.DefaultString_Background))
				{
					Text = loc._("Positive text and background color", negative: Strings.DefaultIfMissing_EnterNegative),
					AllowDisableColor1 = true,
					AllowDisableColor2 = true,
					Relation = showTotalGroupRelation,
					SeparatorGroup = totalGroup,
				});

				settings.Add(new SettingItemPairColor(nameof(this.TotalNegativeFontColor), new PairColor(this.TotalNegativeFontColor, this.TotalNegativeBackColor, ConstantsLoader.DefaultString_Color, ConstantsLoader.DefaultString_Background))
				{
					Text = loc._("Negative text and background color", negative: Strings.DefaultIfMissing_EnterNegative),
					AllowDisableColor1 = true,
					AllowDisableColor2 = true,
					Relation = showTotalGroupRelation,
					SeparatorGroup = totalGroup,
				});

				// setting for the main content section of custom volume profile
				var mainContentSettings = this.MainContentSettings.GetLocalizedSettings(this.SymbolVolumeType);
				// Hides the highlight-POC item from the main group, although RelationMethod still
				// reads MainContentSettings.HighlightPOCValue to decide POC item visibility.
				if (mainContentSettings.TryGetItemByName(VolumeProfileContentSettings.HighlightPOCValueSettingName, out var highlightPOCValueItem))
				{
					highlightPOCValueItem.VisibilityMode = VisibilityMode.NotVisible;
				}

				// One option list serves both the POC and the value-area selectors.
				var labelIntersection = new List<SelectItem>()
				{
					new SelectItem(PriceLevelIntersectionType.DoNot.GetDescription(), PriceLevelIntersectionType.DoNot),
					new SelectItem(PriceLevelIntersectionType.Top.GetDescription(), PriceLevelIntersectionType.Top),
					new SelectItem(PriceLevelIntersectionType.Middle.GetDescription(), PriceLevelIntersectionType.Middle),
					new SelectItem(PriceLevelIntersectionType.Bottom.GetDescription(), PriceLevelIntersectionType.Bottom),
				};

				var pocIntersectionSelectItem = new SettingItemSelectorLocalized(nameof(this.POCIntersectionType), new SelectItem(this.POCIntersectionType.GetDescription(), this.POCIntersectionType), labelIntersection)
				{
					Text = loc._("Non-intersecting POC extension", negative: Strings.DefaultIfMissing_EnterNegative),
					SortIndex = 100
				};

				// The relation watches POCIntersectionType and delegates the visibility decision
				// to RelationMethod; the marker checkbox and every POC label item share it.
				var pocIntersectionRelation = new SettingItemRelation(new Dictionary<string, System.Collections.Generic.IEnumerable<object>>() { { nameof(this.POCIntersectionType), null } }, RelationMethod);
				var pocExtensionMarkerCheckBox = new SettingItemBoolean(nameof(this.DrawPOCExtensionMarker), this.DrawPOCExtensionMarker)
				{
					Text = loc._("Extension line marker", negative: Strings.DefaultIfMissing_EnterNegative),
					SortIndex = 101,
					Relation = pocIntersectionRelation
				};

				// Label items start at SortIndex 102, after the selector at 100 and the marker at
				// 101.
				var labelForPOCLineGroup = this.POCLineLabelInfo.GetSettings(102, pocIntersectionRelation);

				var valueAreaIntersectionSelectItem = new SettingItemSelectorLocalized(nameof(this.VAIntersectionType), new SelectItem(this.VAIntersectionType.GetDescription(), this.VAIntersectionType), labelIntersection)
				{
					Text = loc._("Non-intersecting value area extension", negative: Strings.DefaultIfMissing_EnterNegative),
					SortIndex = 100
				};

				var valueAreaIntersectionRelation = new SettingItemRelation(new Dictionary<string, System.Collections.Generic.IEnumerable<object>> { { nameof(this.VAIntersectionType), null } }, RelationMethod2);
				var valueAreaExtensionMarkersCheckBox = new SettingItemBoolean(nameof(this.DrawVAExtensionMarkers), this.DrawVAExtensionMarkers)
				{
					Text = loc._("Extension line markers", negative: Strings.DefaultIfMissing_EnterNegative),
					SortIndex = 101,
					Relation = valueAreaIntersectionRelation
				};

				// VAH labels start at 102 and VAL labels at 202, so all VAL items sort after the
				// VAH items within the same group.
				var labelForVAHGroup = this.VAHLineLabelInfo.GetSettings(102, valueAreaIntersectionRelation);
				var labelForVALGroup = this.VALLineLabelInfo.GetSettings(202, valueAreaIntersectionRelation);

				// Main group receives every extra item; groupType 1 distinguishes it from the
				// additional group, which uses 2.
				var mainContenGroup = this.CreateGroupIfNeeded(
					groupName: MainContentGroupName,
					items: mainContentSettings,
					pocIntersectionSelectItem: pocIntersectionSelectItem,
					valueAreaIntersectionSelectItem: valueAreaIntersectionSelectItem,
					labelForPOCLineGroup: labelForPOCLineGroup,
					labelForVAHGroup: labelForVAHGroup,
					labelForVALGroup: labelForVALGroup,
					pocExtensionMarkerCheckBox: pocExtensionMarkerCheckBox,
					valueAreaExtensionMarkersCheckBox: valueAreaExtensionMarkersCheckBox,
					groupType: 1);
				mainContenGroup.Text = Strings.Values;
				settings.Add(mainContenGroup);

				// setting for the additional content section of custom volume profile
				var additionalContentSettings = this.AdditionalContentSettings.GetLocalizedSettings(this.SymbolVolumeType);

				// With every extra passed as null, CreateGroupIfNeeded only prunes the fill-color
				// selector and wraps the items.
				var additionalContentGroup = this.CreateGroupIfNeeded(
					groupName: AdditionalContentGroupName,
					items: additionalContentSettings,
					pocIntersectionSelectItem: null,
					valueAreaIntersectionSelectItem: null,
					labelForPOCLineGroup: null,
					labelForVAHGroup: null,
					labelForVALGroup: null,
					pocExtensionMarkerCheckBox: null,
					valueAreaExtensionMarkersCheckBox: null,
					groupType: 2);
				additionalContentGroup.Text = Strings.Volume;
				settings.Add(additionalContentGroup);

				// pretending that we're setting the default bar width, since that's what the base class does
				if (settingsDictionary.TryGetValue(nameof(this.CustomStep), out var customStepSettingItem))
				{
					// Only the item found under the CustomStep name is relabeled and moved into
					// the header separator group; nothing happens if the lookup fails.
					customStepSettingItem.Text = loc._("Custom bar width", negative: Strings.DefaultIfMissing_EnterNegative);
					customStepSettingItem.SeparatorGroup = separatorGroupForHeader;
				}

				// Fill color is relabeled as background and moved into the header group with a
				// high SortIndex of 1000.
				if (settingsDictionary.TryGetValue(nameof(FillColor), out var fillColorSettingItem))
				{
					if (fillColorSettingItem is SettingItemColor fillColorSetting)
					{
						fillColorSetting.ColorText = loc._(ConstantsLoader.DefaultString_Background, negative: Strings.DefaultIfMissing_EnterNegative);
					}

					fillColorSettingItem.Text = loc._("Background", negative: Strings.DefaultIfMissing_EnterNegative);
					fillColorSettingItem.SeparatorGroup = separatorGroupForHeader;
					fillColorSettingItem.SortIndex = 1000;
				}

				return settings;
			}
			// Base settings are applied first, then each known name is read back; names missing
			// from the list leave their fields unchanged.
			set
			{
				base.Settings = value;
				var settingsDictionary = new SettingsHolder(value);

				// The lock item only raises the callback here; its value is handled by the base
				// setter.
				if (settingsDictionary.ContainsKey("Lock"))
				{
					this.OnSettingsChanged?.Invoke();
				}

				if (settingsDictionary.TryGetValue(nameof(FilteredVolume), out var filteredVolumeItem))
				{
					// Direct casts require the boxed values to be exactly double, int or a
					// SelectItem; any other type throws InvalidCastException out of the setter.
					this.FilteredVolume = (double)filteredVolumeItem.Value;
					this.OnSettingsChanged?.Invoke();
				}

				if (settingsDictionary.TryGetValue(nameof(CustomStep), out var settingItem))
				{
					this.CustomStep = (int)settingItem.Value;
					this.OnSettingsChanged?.Invoke();
				}

				if (settingsDictionary.TryGetValue(nameof(DeltaCalculationType), out var deltaCalculationTypeSettingItem))
				{
					this.DeltaCalculationType = (DeltaCalculationTypeWithDefault)(int)((SelectItem)deltaCalculationTypeSettingItem.Value).Value;
					this.OnSettingsChanged?.Invoke();
				}

				// Total display items are stored without raising OnSettingsChanged, unlike the
				// filter, step and delta items above.
				if (settingsDictionary.TryGetValue(nameof(this.ShowTotal), out var showTotalSetting))
				{
					this.ShowTotal = (bool)showTotalSetting.Value;
				}

				if (settingsDictionary.TryGetValue(nameof(this.ShowTotalDataType), out var ShowTotalDataTypeSetting))
				{
					this.ShowTotalDataType = (bool)ShowTotalDataTypeSetting.Value;
				}

				// Color1 of the pair is the text color and Color2 the background. For example, a
				// pair with a red text color and a disabled background sets
				// UseCustomTotalFontColor true and UseCustomTotalBackColor false.
				if (settingsDictionary.TryGetValue(nameof(TotalFontColor), out var totalFontSize))
				{
					if (totalFontSize is SettingItemPairColor totalFontColorSetting)
					{
						var pairColor = (PairColor)totalFontColorSetting.Value;
						this.TotalFontColor = pairColor.Color1;
						// Goes through the private setter so TotalBackBrush is rebuilt whenever
						// the background color actually changes.
						this.TotalBackColor = pairColor.Color2;

						this.UseCustomTotalFontColor = this.TotalFontColor != Color.Empty;
						this.UseCustomTotalBackColor = this.TotalBackColor != Color.Empty;
					}
				}

				if (settingsDictionary.TryGetValue(nameof(TotalPositiveFontColor), out var totalPositiveFontSize))
				{
					if (totalPositiveFontSize is SettingItemPairColor totalPositiveFontColorSetting)
					{
						var pairColor = (PairColor)totalPositiveFontColorSetting.Value;
						this.TotalPositiveFontColor = pairColor.Color1;
						this.TotalPositiveBackColor = pairColor.Color2;

						this.UseCustomPositiveTotalFontColor = this.TotalPositiveFontColor != Color.Empty;
						this.UseCustomPositiveTotalBackColor = this.TotalPositiveBackColor != Color.Empty;
					}
				}

				if (settingsDictionary.TryGetValue(nameof(TotalNegativeFontColor), out var totalNegativeFontSize))
				{
					if (totalNegativeFontSize is SettingItemPairColor totalNegativeFontColorSetting)
					{
						var pairColor = (PairColor)totalNegativeFontColorSetting.Value;
						this.TotalNegativeFontColor = pairColor.Color1;
						this.TotalNegativeBackColor = pairColor.Color2;

						this.UseCustomNegativeTotalFontColor = this.TotalNegativeFontColor != Color.Empty;
						this.UseCustomNegativeTotalBackColor = this.TotalNegativeBackColor != Color.Empty;
					}
				}

				// apply settings to main content
				if (settingsDictionary.TryGetValue(MainContentGroupName, out var mainGroupSettingItem))
				{
					// Extension options are pulled out of the main group's list before the whole
					// list, extra items included, is handed to MainContentSettings.Settings.
					if (mainGroupSettingItem is SettingItemGroup mainGroupSetting)
					{
						if (mainGroupSetting.Value is IList<SettingItem> mainSettings)
						{
							if (mainSettings.TryGetItemByName(nameof(POCIntersectionType), out var pocIntersectionSetting))
							{
								if (pocIntersectionSetting is SettingItemSelectorLocalized pocIntersectionSelectorSetting)
								{
									// Expects the selector's Value to be a SelectItem whose Value
									// is the PriceLevelIntersectionType; the enum is read back
									// from the item, not from its text.
									this.POCIntersectionType = (PriceLevelIntersectionType)(pocIntersectionSelectorSetting.Value as SelectItem).Value;
								}
							}

							if (mainSettings.TryGetItemByName(nameof(DrawPOCExtensionMarker), out var pocMarkerSetting))
							{
								if (pocMarkerSetting is SettingItemBoolean pocMarkerSettingItemBoolean)
								{
									this.DrawPOCExtensionMarker = (bool)pocMarkerSettingItemBoolean.Value;
								}
							}

							// Each label info finds its own items by name within the same main
							// list.
							this.POCLineLabelInfo.ApplySettings(mainSettings);

							// --- VA --- //
							if (mainSettings.TryGetItemByName(nameof(VAIntersectionType), out var vaIntersectionSetting))
							{
								if (vaIntersectionSetting is SettingItemSelectorLocalized vaIntersectionSelectorSetting)
								{
									this.VAIntersectionType = (PriceLevelIntersectionType)(vaIntersectionSelectorSetting.Value as SelectItem).Value;
								}
							}

							if (mainSettings.TryGetItemByName(nameof(DrawVAExtensionMarkers), out var vaMarkersSetting))
							{
								if (vaMarkersSetting is SettingItemBoolean vaMarkersSettingItemBoolean)
								{
									this.DrawVAExtensionMarkers = (bool)vaMarkersSettingItemBoolean.Value;
								}
							}

							// VAH and VAL label infos read from the same list; their sort indexes
							// 102 and 202 keep their items apart in the UI.
							this.VAHLineLabelInfo.ApplySettings(mainSettings);
							this.VALLineLabelInfo.ApplySettings(mainSettings);

							this.MainContentSettings.Settings = mainSettings;
						}
					}
				}

				// apply settings to additional content
				if (settingsDictionary.TryGetValue(AdditionalContentGroupName, out var additionalGroupSettingItem))
				{
					if (additionalGroupSettingItem is SettingItemGroup additionalGroupSetting)
					{
						if (additionalGroupSetting.Value is IList<SettingItem> additionalSettings)
						{
							// Additional group carries only content settings, so its list goes
							// straight to AdditionalContentSettings.
							this.AdditionalContentSettings.Settings = additionalSettings;
						}
					}
				}
			}
		}

		/// <summary>
		/// Always returns a new group, despite the name, and adds items to the list it is given. It
		/// removes one fill-color option and attaches the POC items to the separator group of the
		/// calculation-type item. The value-area items go to the separator group of the
		/// visualization-mode item, so they appear under those items.
		/// </summary>
		private SettingItemGroup CreateGroupIfNeeded(string groupName, IList<SettingItem> items, SettingItemSelectorLocalized pocIntersectionSelectItem, SettingItemSelectorLocalized valueAreaIntersectionSelectItem, IList<SettingItem> labelForPOCLineGroup, IList<SettingItem> labelForVAHGroup, IList<SettingItem> labelForVALGroup, SettingItemBoolean pocExtensionMarkerCheckBox, SettingItemBoolean valueAreaExtensionMarkersCheckBox, int groupType)
		{
			if (items.TryGetItemByName(nameof(FillColor), out var fillColorSetting))
			{
				if (fillColorSetting is SettingItemSelectorLocalized fillColorSelector)
				{
					// Takes the first selector option whose Value compares equal to 1 and removes
					// it from the list.
					var donCustomFillColorSelectedItem = fillColorSelector.Items.FirstOrDefault(x => x.Value.CompareTo(1) == 0);
					fillColorSelector.Items.Remove(donCustomFillColorSelectedItem);
				}
			}

			// for sorting calculated type bools
			SettingItemSeparatorGroup dochChildSeparatorGroup = null;
			SettingItemRelation dochChildRelation = null;
			// When no calculation-type item exists, the group and relation stay null, so POC items
			// end up with no separator group.
			if (items.TryGetItemByName(VolumeProfileContentSettings.CalculationTypeSettingName, out var calculationTypeItem))
			{
				dochChildSeparatorGroup = calculationTypeItem.SeparatorGroup;
				dochChildRelation = calculationTypeItem.Relation;
			}

			if (pocIntersectionSelectItem is not null)
			{
				// Only the selector takes the anchor's relation; the marker checkbox and labels
				// keep the intersection relation set in the getter, so they follow the selector's
				// value.
				pocIntersectionSelectItem.Relation = dochChildRelation;
				pocIntersectionSelectItem.SeparatorGroup = dochChildSeparatorGroup;
				items.Add(pocIntersectionSelectItem);
			}

			if (pocExtensionMarkerCheckBox is not null)
			{
				pocExtensionMarkerCheckBox.SeparatorGroup = dochChildSeparatorGroup;
				items.Add(pocExtensionMarkerCheckBox);
			}

			if (labelForPOCLineGroup is not null)
			{
				foreach (var setting in labelForPOCLineGroup)
				{
					setting.SeparatorGroup = dochChildSeparatorGroup;
					items.Add(setting);
				}
			}

			// for sorting visualization bools
			SettingItemSeparatorGroup hMarkerChildSeparatorGroup = null;
			SettingItemRelation hMarkerChildRelation = null;
			if (items.TryGetItemByName(VolumeProfileContentSettings.VisualizationModeSettingName, out var visualizationModeItem))
			{
				hMarkerChildSeparatorGroup = visualizationModeItem.SeparatorGroup;
				hMarkerChildRelation = visualizationModeItem.Relation;
			}

			if (valueAreaIntersectionSelectItem is not null)
			{
				// Value-area selector is shown under the same conditions as the visualization-mode
				// item, because it copies that item's relation.
				valueAreaIntersectionSelectItem.Relation = hMarkerChildRelation;
				valueAreaIntersectionSelectItem.SeparatorGroup = hMarkerChildSeparatorGroup;
				items.Add(valueAreaIntersectionSelectItem);
			}

			if (valueAreaExtensionMarkersCheckBox is not null)
			{
				valueAreaExtensionMarkersCheckBox.SeparatorGroup = hMarkerChildSeparatorGroup;
				items.Add(valueAreaExtensionMarkersCheckBox);
			}

			if (labelForVAHGroup is not null)
			{
				foreach (var setting in labelForVAHGroup)
				{
					setting.SeparatorGroup = hMarkerChildSeparatorGroup;
					items.Add(setting);
				}
			}

			if (labelForVALGroup is not null)
			{
				foreach (var setting in labelForVALGroup)
				{
					setting.SeparatorGroup = hMarkerChildSeparatorGroup;
					items.Add(setting);
				}
			}

			return new SettingItemGroup(groupName, items, groupType);
		}

		/// <summary>
		/// Only one calculation is kept at a time: the previous task is aborted and disposed before
		/// a new request replaces it. The request carries the tool's current step, filter and
		/// per-symbol delta type. A NaN tick size is passed through as it is, and price levels are
		/// requested, which IsTaskResultEmpty counts.
		/// </summary>
		internal void LoadWithShadow(Symbol symbol, DateTime from, DateTime to, bool forceReload, double customTickSize = double.NaN, ISessionsContainer sessionsContainer = null)
		{
			this.StopLoading();
			this.Interval = new Interval<DateTime>(from, to);

			this.CurrentCalculationTask = Core.Instance.VolumeAnalysis.CalculateProfile(new VolumeAnalysisCalculationRequest()
			{
				Symbol = symbol,
				From = from,
				To = to,
				CustomStep = this.CustomStep,
				FilteredVolume = this.FilteredVolume,
				DeltaCalculationType = VolumeProfileUtils.ConvertToDeltaCalculationType(this.DeltaCalculationType, symbol),
				CustomTickSize = customTickSize,
				ForceReload = forceReload,
				SessionsContainer = sessionsContainer,
				CalculatePriceLevels = true,
			});
		}

		/// <summary>
		/// Aborts, disposes and clears the task in that order; calling it again with no task does
		/// nothing, so Dispose and LoadWithShadow can both call it.
		/// </summary>
		internal void StopLoading()
		{
			if (this.CurrentCalculationTask is not null)
			{
				this.CurrentCalculationTask.Progress.AbortLoading();
				this.CurrentCalculationTask.Dispose();
				this.CurrentCalculationTask = null;
			}
		}

		/// <summary>
		/// Each state property returns false when no task exists, so all three can be false at
		/// once.
		/// </summary>
		public bool IsTaskLoading
		{
			get
			{
				return this.CurrentCalculationTask is not null && this.CurrentCalculationTask.Progress.State == VolumeAnalysisCalculationState.Loading;
			}
		}

		public bool TaskWasLoaded
		{
			get
			{
				return this.CurrentCalculationTask is not null && this.CurrentCalculationTask.Progress.State == VolumeAnalysisCalculationState.Loaded;
			}
		}

		public bool IsTaskWaiting
		{
			get
			{
				return this.CurrentCalculationTask is not null && this.CurrentCalculationTask.Progress.State == VolumeAnalysisCalculationState.Waiting;
			}
		}

		/// <summary>
		/// Returns false when there is no task, so "not empty" is also reported before any load;
		/// otherwise it counts Result.PriceLevels without checking the progress state.
		/// </summary>
		public bool IsTaskResultEmpty
		{
			get
			{
				if (this.CurrentCalculationTask is null)
				{
					return false;
				}

				return this.CurrentCalculationTask.Result.PriceLevels.Count == 0;
			}
		}

		protected override void InitBlock()
		{
			// Runs after base initialization so these values override it: the drawing is forced to
			// background and the option the constructor enabled is turned off again.
			base.InitBlock();

			this.IsBackground = true;
			this.AllowIsBackgroundProperty = false;
			this.FillColor = Color.Empty;
		}

		/// <summary>
		/// Resets all custom total colors to Color.Empty and takes the defaults from the new theme.
		/// The back-color setters rebuild brushes only for colors that actually change, so the
		/// default back brush follows the theme's secondary back color.
		/// </summary>
		public override void ThemeChanged(bool applyToTable)
		{
			base.ThemeChanged(applyToTable);
			// Null-conditional because base.ThemeChanged may run before the constructor has
			// created MainContentSettings.
			this.MainContentSettings?.OnThemeChanged();
			this.TotalFont = new Font(ConstantsLoader.DefaultFontName_SegoeUI, 10F);
			this.FillColor = Color.Empty;

			this.TotalDefaultFontColor = Application.Instance.Themes.SelectedTheme.AccentTextColor;
			this.TotalFontColor = Color.Empty;
			this.TotalPositiveFontColor = Color.Empty;
			this.TotalNegativeFontColor = Color.Empty;

			this.TotalDefaultBackColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
			this.TotalBackColor = Color.Empty;
			this.TotalPositiveBackColor = Color.Empty;
			this.TotalNegativeBackColor = Color.Empty;
		}

		public override void Dispose()
		{
			// Stops loading first so the running calculation is aborted and disposed before the
			// brushes and font are released.
			this.StopLoading();

			this.TotalFont?.Dispose();
			this.TotalDefaultBackBrush?.Dispose();
			this.TotalBackBrush?.Dispose();
			this.TotalPositiveBackBrush?.Dispose();
			this.TotalNegativeBackBrush?.Dispose();

			this.POCLineLabelInfo.Dispose();

			base.Dispose();
		}

		#region private methods

		/// <summary>
		/// Returns whether the dependent item's visibility changed. For example, with
		/// HighlightPOCValue true and type Top, visible is true, and an item that was hidden flips
		/// and reports true. Update runs only when the item is shown; an exception is logged and
		/// the value reached so far is returned.
		/// </summary>
		private bool RelationMethod(SettingItemRelationParameters settingItemRelationParameters)
		{
			var isChanged = false;
			try
			{
				// Both conditions are needed: the POC line must be highlighted and an intersection
				// type other than DoNot chosen.
				var visible = this.MainContentSettings.HighlightPOCValue && this.POCIntersectionType != PriceLevelIntersectionType.DoNot;

				isChanged = settingItemRelationParameters.DependentItem.Visible != visible;
				settingItemRelationParameters.DependentItem.Visible = visible;
				if (visible)
				{
					settingItemRelationParameters.DependentItem.Update();
				}
			}
			catch (Exception e)
			{
				Core.Instance.Loggers.Log(e);
			}

			return isChanged;
		}

		/// <summary>
		/// Same pattern as RelationMethod, but visibility depends on ShowValueArea and
		/// VAIntersectionType, and it drives the value-area marker and the VAH and VAL label items.
		/// </summary>
		private bool RelationMethod2(SettingItemRelationParameters settingItemRelationParameters)
		{
			var isChanged = false;
			try
			{
				// Hides the value-area extension items whenever the value area itself is not
				// shown, even if an intersection type is selected.
				var visible = this.MainContentSettings.ShowValueArea && this.VAIntersectionType != PriceLevelIntersectionType.DoNot;

				isChanged = settingItemRelationParameters.DependentItem.Visible != visible;
				settingItemRelationParameters.DependentItem.Visible = visible;
				if (visible)
				{
					settingItemRelationParameters.DependentItem.Update();
				}
			}
			catch (Exception e)
			{
				Core.Instance.Loggers.Log(e);
			}

			return isChanged;
		}
		#endregion
	}
}
