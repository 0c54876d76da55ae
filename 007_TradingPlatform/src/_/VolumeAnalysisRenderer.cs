/*
 * Draws one column of volume analysis values beside the price rows of 낒날넎, with a bar per price
 * scaled to the largest absolute value, and colours that mark the point of control (POC) and the
 * value area. TickAsync drives the state: it advances the time range, turns pending or delayed
 * reload requests into a LoadData call, and recalculates POC and value area on a timer. LoadData
 * disposes any previous calculation task and starts a new one; its finished result lands in
 * VolumeAnalysisResult, which Draw reads. Reload requests merge by keeping the highest ReloadType.
 * The Settings getter builds the settings list and the setter reads the same keys back into
 * fields, brushes and the range.
 */
namespace 냤
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Linq;

	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Utils;
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
	using TradingPlatform.PresentationLayer.Renderers;
	using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;

	using 너;
	using 난;

	/// <summary>
	/// Scalper item: volume profile for symbol (target = symbol) based on selected range and field type.
	/// </summary>
	partial class VolumeAnalysisRenderer : VolumeAnalysisRendererBase
	{
		public override string ColumnId => "929A57A4-33E3-497F-8B62-007C32C5297C";

		/// <summary>
		/// Calculated volume profile or <see langword="null"/>.
		/// </summary>
		internal VolumeAnalysisData VolumeAnalysisResult { get; private set; }

		private StringFormat SF0;
		private StringFormat SF2;
		/// <summary>
		/// Rebuilt each time LTSContentAligment is assigned, and passed to 낿 when the last traded
		/// price overlay is drawn at the end of Draw.
		/// </summary>
		protected StringFormat LTSStringFormat;
		/// <summary>
		/// Background colours come in pairs: the in-value-area one has alpha 127 and the outside
		/// one alpha 64 after a theme change, while the settings setter makes the outside one half
		/// the alpha of the in-area one. The text colours hold a plain colour. GetBrushes picks
		/// among them by cell mode, sign and value-area membership.
		/// </summary>
		private readonly ColorResource volume_brush_bg_same = new ColorResource();
		private readonly ColorResource volume_brush_bg_diff = new ColorResource();
		private readonly ColorResource volume_brush_fg = new ColorResource();
		private readonly ColorResource sell_brush_va = new ColorResource();
		private readonly ColorResource sell_brush_not_va = new ColorResource();
		private readonly ColorResource sell_brush = new ColorResource();
		private readonly ColorResource buy_brush_va = new ColorResource();
		private readonly ColorResource buy_brush_not_va = new ColorResource();
		private readonly ColorResource buy_brush = new ColorResource();
		private readonly ColorResource sell_brush_va_alt = new ColorResource();
		private readonly ColorResource sell_brush_not_va_alt = new ColorResource();
		private readonly ColorResource sell_brush_alt = new ColorResource();
		private readonly ColorResource poc_brush_bg = new ColorResource();
		private readonly ColorResource poc_brush_fg = new ColorResource();
		/// <summary>
		/// Set only by CalculateValueArea and compared by exact equality with row prices in Draw;
		/// all three stay 0 until the first calculation and keep their old values when a
		/// calculation yields no valid index.
		/// </summary>
		private double pocPrice;
		private double valueAreaTopPrice;
		private double valueAreaBottomPrice;

		/// <summary>
		/// GetBrushes consults it before the built-in brushes, and its pair wins whenever both of
		/// its brushes are non-null; it also adds its own settings, reads them back, follows theme
		/// changes and is disposed with this column.
		/// </summary>
		private readonly VolumeAnalysisColors _presentationProcessor;

		/// <summary>
		/// 특정 볼륨 프로파일 필드 떄문에 VA, POC 계산 실행함.
		/// </summary>
		internal VolumeAnalysisField FieldType { get; set; }

		/// <summary>
		/// Value Area percent.
		/// </summary>
		internal double ValueAreaPercent { get; private set; }

		/// <summary>
		/// Show Value Area.
		/// </summary>
		internal bool ShowValueArea { get; private set; }

        /// <summary>
        /// Show POC level.
        /// </summary>
        internal bool ShowPOC { get; private set; }

		/// <summary>
		/// Starts at DateTime.MinValue, so the first tick that has a visible result always runs
		/// CalculateValueArea.
		/// </summary>
		private DateTime LastValueAreaCalculationUtcTime;

        /// <summary>
        /// Updates periodically to determine a default range for calculation.
        /// </summary>
        internal DateTimeRange Range
		{
			get { return _range; }
			private set
			{
				// Ranges count as equal by From and To alone, so assigning a new object with the
				// same bounds queues nothing; any other assignment, including null, queues a full
				// reload.
				if (_range != null && value != null && _range.From == value.From && _range.To == value.To)
				{
					return;
				}
				_range = value;
				RequestReload(ReloadType.Full);
			}
		}

		internal Alignment Alignment { get; private set; }

		internal bool ShowOnlyCurrentSession { get; private set; }

        internal int UniqueID { get; set; }
		/// <summary>
		/// Besides storing the request, the setter records whether the last request other than None
		/// was Update or Local; resetting to None leaves that flag as it was, so a later delayed
		/// reload can still choose Local.
		/// </summary>
		private ReloadType ReloadRequest
		{
			get { return _reloadRequest; }
			set
			{
				_reloadRequest = value;
				if (value != ReloadType.None)
				{
					IsReloadReset = value == ReloadType.Update || value == ReloadType.Local;
				}
			}
		}

		/// <summary>
		/// True only while a task exists and reports the LoadingData state; a finished or absent
		/// task reads as not loading.
		/// </summary>
		public override bool IsLoading => VolumeAnalysisTask != null && VolumeAnalysisTask.Progress.State == VolumeAnalysisCalculationState.LoadingData;
		private ReloadType _reloadRequest;
		private DateTimeRange _range;
		private ISessionsContainer _innerSessionContainer;

		/// <summary>
		/// Custom sessions container used for calculation.
		/// If absent, the sessions container of the DOM is used.
		/// </summary>
		internal ISessionsContainer InnerSessionContainer
		{
			get { return _innerSessionContainer; }
			private set
			{
				// Compared by reference; only a different container triggers a Global reload,
				// which is the only kind that sets ForceReload on the request.
				if (_innerSessionContainer == value)
				{
					return;
				}
				_innerSessionContainer = value;
				RequestReload(ReloadType.Global);
			}
		}

		/// <summary>
		/// Chooses Local over Full when TickAsync serves a delayed reload.
		/// </summary>
		private bool IsReloadReset;

		/// <summary>
		/// Factual last request time.
		/// </summary>
		private DateTime LastReloadTime;

		/// <summary>
		/// Actual calculation task or <see langword="null"/> if nothing to request. If <see langword="not null"/>, data is being loaded.
		/// </summary>
		private IVolumeAnalysisCalculationTask VolumeAnalysisTask;
        NativeAlignment _LTSContentAligment;
        internal NativeAlignment LTSContentAligment
        {
            get => _LTSContentAligment;
            // Center maps to centred text, Left to Near, and every other value to Far; the format
            // is rebuilt on each assignment.
            private set
            {
                _LTSContentAligment = value;
                LTSStringFormat = new StringFormat
                {
                    Alignment = _LTSContentAligment == NativeAlignment.Center ? StringAlignment.Center : (_LTSContentAligment == NativeAlignment.Left ? StringAlignment.Near : StringAlignment.Far),
                    LineAlignment = StringAlignment.Center,
                    Trimming = StringTrimming.EllipsisPath,
                    FormatFlags = StringFormatFlags.NoWrap
                };
            }
        }
        Font _LTSFont;
        internal Font LTSFont
        {
            get => _LTSFont;
            private set => _LTSFont = value;
        }

		/// <summary>
		/// Null when there is no result or the result has no total, so the total cell shows nothing
		/// rather than a zero.
		/// </summary>
		public override string TotalText => VolumeAnalysisResult?.Total?.GetValue(FieldType).ToString();

		public override double TotalValue => VolumeAnalysisResult?.Total?.GetValue(FieldType) ?? double.NaN;

        /// <summary>
        /// Minimum spacing between POC and value area recalculations in TickAsync.
        /// </summary>
        private TimeSpan ValueAreaReloadPeriod = TimeSpan.FromSeconds(1);
		/// <summary>
		/// Quiet time required after the last RequestDelayedReload call before the delayed load
		/// runs.
		/// </summary>
		private readonly TimeSpan WaitTimeBeforeReload = TimeSpan.FromSeconds(1);
		private DateTime LastReloadRequest;
		private bool WaitReload;

		/// <summary>
		/// Create a new instance of volume profile.
		/// </summary>
		public VolumeAnalysisRenderer(ScalperGeneralSettings generalSettings, DOMDataModelBase domMachine, IModifierKeys modifierKeys)
			: base(generalSettings, domMachine, modifierKeys)
		{
			AllowCustomizeForeColor = false;
			AllowManageVisibility = true;
			FieldType = VolumeAnalysisField.Volume;
			Alignment = Alignment.Left;
			ContentAligment = NativeAlignment.Left;
			// Assigns the backing field instead of Range, so construction itself queues no reload.
			_range = new DateTimeRange(TradingPlatform.BusinessLayer.Period.DAY1, DateTimeRangeType.Last);
			ReloadRequest = ReloadType.None;
			ShowOnlyCurrentSession = false;
			_presentationProcessor = new VolumeAnalysisColors();
			IsSupportedHighlightingBestAsk = true;
			IsSupportedHighlightingBestBid = true;
			IsSupportedHighlightingSpread = true;
            ShowPOC = true;
            ShowValueArea = true;
			ValueAreaPercent = 70.0;
			EnabledTotal = true;
			AllowTotalFiltration = true;
            ShowLTS = false;
            // Goes through the property so LTSStringFormat is built at once instead of staying
            // null until settings arrive.
            LTSContentAligment = NativeAlignment.Center;
            LTSFont = null;
		}

		public override void Draw(Graphics gr)
		{
			// Nothing is drawn while hidden or without a data source and symbol, and also while no
			// calculation has finished, because LoadData clears the previous result.
			if (낒날넎 == null || 낒날넎.Symbol == null || !Visible)
				return;

			if (VolumeAnalysisResult == null)
			{
				return;
			}

			// ShowLTS is cleared only around base.Draw and then restored, so the last traded price
			// overlay is drawn here at the end, over the bars.
			var savedState = ShowLTS;
			ShowLTS = false;
			base.Draw(gr);
			ShowLTS = savedState;

			Font contentFont = ContentFont == null ? 낒넑낤.MainTextFont : ContentFont;
			// Largest absolute value of the field over all price levels. Example: levels of 40,
			// -100 and 60 give 100, so the 60 level later gets a bar 0.6 of the column width.
			double maxItemValue = double.MinValue;
			foreach (var pair in VolumeAnalysisResult.PriceLevels)
			{
				double value = Math.Abs(pair.Value.GetValue(FieldType));
				maxItemValue = Math.Max(maxItemValue, value);
			}

			var cellMode = VolumeProfileUtils.낿(FieldType);
			for (var i = 0; i < 낒날넎.Items.Count; i++)
			{
				ScalperDataItemBase item = 낒날넎.Items[i];
				// Rows are laid out top-down, one tick height each, in the order of 낒날넎.Items.
				int currentY = Rectangle.Y + i * 낒날넎.Tick_HeightPixel;
				Rectangle itemRect = new Rectangle(Rectangle.X, currentY, Rectangle.Width, 낒날넎.Tick_HeightPixel);

				// A cell brush from the base presentation for this item replaces the column
				// background.
				Brush backColor = backBrush;
				var presentation = base.낒(item);
				if (presentation.CellBrush != null)
				{
					backColor = presentation.CellBrush;
				}

				if (backColor != null)
				{
					gr.FillRectangle(backColor, itemRect);
				}

				// Only prices with an exact key in PriceLevels get a bar and a value; all other
				// rows keep just their background.
				if (VolumeAnalysisResult != null && VolumeAnalysisResult.PriceLevels.TryGetValue(item.Price, out var volumeProfileItem))
				{
					double value = volumeProfileItem.GetValue(FieldType);
					string strValue = VolumeProfileUtils.낿(value, FieldType, 낒날넎.Symbol, 낒넑낤.FormattedValueProvider);

					double maxValue = maxItemValue;

					float textWidth = gr.MeasureString(strValue, contentFont).Width;
					// 낒낻냲 grows to the widest text measured plus 6 pixels and is never lowered
					// here.
					낒낻냲 = Math.Max(낒낻냲, (int)textWidth + 6);

					// Example: a column 200 pixels wide, a value of -50 and a maximum of 100 give
					// a 100-pixel bar; Math.Min keeps it inside the column.
					int width = (int)(Math.Abs(value) / maxValue * Rectangle.Width);
					width = Math.Min(width, Rectangle.Width);
					bool isPOC = ShowPOC && item.Price == pocPrice;
					// && binds tighter than ||, so value-area colours apply either when the value
					// area is off or when the price lies between bottom and top inclusive.
					bool useVAColors = !ShowValueArea || item.Price <= valueAreaTopPrice && item.Price >= valueAreaBottomPrice;

					var (ContentBrush, BackgroundBrush) = GetBrushes(cellMode, value, isPOC, useVAColors);
					if (presentation.FontBrush != null)
					{
						ContentBrush = presentation.FontBrush;
					}

					// In Delta mode the bar is split into a buy part and a sell part. Example:
					// width 100, buy 30, sell 10 gives a buy part of floor(30 × 100 / 40) = 75 and
					// a sell part of 25. Passing -sell makes GetBrushes return the negative (sell)
					// colours.
					if (FieldType == VolumeAnalysisField.Delta)
					{
						var sell = volumeProfileItem.GetValue(VolumeAnalysisField.SellVolume);
						var buy = volumeProfileItem.GetValue(VolumeAnalysisField.BuyVolume);
						var buyWidth = buy + sell > 0 ? (int)Math.Floor(buy * width / (buy + sell)) : 0;
						var buyBrush = GetBrushes(cellMode, buy, isPOC, useVAColors).BackgroundBrush;
						var sellBrush = GetBrushes(cellMode, -sell, isPOC, useVAColors).BackgroundBrush;
						// The text colour comes from Volume mode here, which also replaces any
						// FontBrush chosen by the presentation above.
						ContentBrush = GetBrushes(VolumeSourceDataType.Volume, value, isPOC, useVAColors).ContentBrush;

						Rectangle buyRect, sellRect;
						// Left alignment starts at the left edge with buy then sell; Right
						// alignment ends the whole bar at the right edge, still buy first.
						if (Alignment == Alignment.Left)
						{
							buyRect = new Rectangle(Rectangle.Left, currentY, buyWidth, 낒날넎.Tick_HeightPixel);
							sellRect = new Rectangle(Rectangle.Left + buyWidth, currentY, width - buyWidth, 낒날넎.Tick_HeightPixel);
						}
						else
						{
							buyRect = new Rectangle(Rectangle.Right - width, currentY, buyWidth, 낒날넎.Tick_HeightPixel);
							sellRect = new Rectangle(Rectangle.Right - width + buyWidth, currentY, width - buyWidth, 낒날넎.Tick_HeightPixel);
						}

						if (buyRect.Width > 0)
							gr.FillRectangle(buyBrush, buyRect);

						if (sellRect.Width > 0)
							gr.FillRectangle(sellBrush, sellRect);
					}
					else
					{
						// Single bar, anchored to the left edge unless alignment is Right.
						Rectangle backRect = new Rectangle(Rectangle.Left, currentY, width, 낒날넎.Tick_HeightPixel);
						if (Alignment == Alignment.Right)
						{
							backRect = new Rectangle(Rectangle.Right - width, currentY, width, 낒날넎.Tick_HeightPixel);
						}
						gr.FillRectangle(BackgroundBrush, backRect);
					}

					if (ContentBrush != null)
					{
						// Text gets a 2-pixel inset on each side and uses the column format 낒낻냷.
						itemRect.Inflate(-2, 0);
						gr.DrawString(strValue, contentFont, ContentBrush, itemRect, 낒낻냷);
					}
				}
			}

			if (ShowLTS)
			{
				// LTSFont may be null here, since the constructor sets it so and the setter copies
				// whatever the setting holds.
				낿(gr, LTSFont, LTSStringFormat);
			}
		}

		/// <summary>
		/// Returns the text and background brush for one value. POC always wins, then the
		/// presentation processor's pair if both of its brushes are set, then built-in brushes
		/// chosen by cell mode, value-area membership and, for BuySellDelta, the sign of the value.
		/// In BuySellDelta mode the processor receives the absolute value, while the built-in
		/// choice still uses the signed value.
		/// </summary>
		private (Brush ContentBrush, Brush BackgroundBrush) GetBrushes(VolumeSourceDataType cellMode, double value, bool isPOC, bool useVAColors)
		{
			if (isPOC)
			{
				return (poc_brush_fg.Brush, poc_brush_bg.Brush);
			}

			var brushes = _presentationProcessor.낿(cellMode == VolumeSourceDataType.BuySellDelta ? Math.Abs(value) : value);
			if (brushes.Item1 != null && brushes.Item2 != null)
			{
				return brushes;
			}

			switch (cellMode)
			{
				case VolumeSourceDataType.BuySell:
					if (useVAColors)
					{
						return (sell_brush.Brush, sell_brush_va.Brush);
					}
					else
					{
						return (sell_brush.Brush, sell_brush_not_va.Brush);
					}
				case VolumeSourceDataType.BuySellDelta:
					if (useVAColors)
					{
						if (value < 0d)
						{
							return (sell_brush_alt.Brush, sell_brush_va_alt.Brush);
						}
						else
						{
							return (buy_brush.Brush, buy_brush_va.Brush);
						}
					}
					else
					{
						if (value < 0d)
						{
							return (sell_brush_alt.Brush, sell_brush_not_va_alt.Brush);
						}
						else
						{
							return (buy_brush.Brush, buy_brush_not_va.Brush);
						}
					}
				case VolumeSourceDataType.Volume:
				default:
					if (useVAColors)
					{
						return (volume_brush_fg.Brush, volume_brush_bg_same.Brush);
					}
					else
					{
						return (volume_brush_fg.Brush, volume_brush_bg_diff.Brush);
					}
			}
		}

		public override void OnThemeChanged()
		{
			base.OnThemeChanged();
			// SF0 and SF2 are created anew on every theme change, with near and far alignment,
			// centred vertically, no wrapping and path ellipsis.
			SF0 = new StringFormat
			{
				Alignment = StringAlignment.Near,
				LineAlignment = StringAlignment.Center,
				Trimming = StringTrimming.EllipsisPath,
				FormatFlags = StringFormatFlags.NoWrap
			};
			SF2 = new StringFormat
			{
				Alignment = StringAlignment.Far,
				LineAlignment = StringAlignment.Center,
				Trimming = StringTrimming.EllipsisPath,
				FormatFlags = StringFormatFlags.NoWrap
			};

			// Every built-in colour is reset from the theme here, replacing colours applied
			// earlier by the Settings setter. Backgrounds inside the value area use alpha 127 and
			// outside it alpha 64.
			volume_brush_bg_same.Color = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.AccentColor);
			volume_brush_bg_diff.Color = Color.FromArgb(64, Application.Instance.Themes.SelectedTheme.AccentColor);
			volume_brush_fg.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

			sell_brush_va.Color = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.WarningColor);
			sell_brush_not_va.Color = Color.FromArgb(64, Application.Instance.Themes.SelectedTheme.WarningColor);
			sell_brush.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

			buy_brush_va.Color = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.SuccessColor);
			buy_brush_not_va.Color = Color.FromArgb(64, Application.Instance.Themes.SelectedTheme.SuccessColor);
			buy_brush.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

			sell_brush_va_alt.Color = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.DangerColor);
			sell_brush_not_va_alt.Color = Color.FromArgb(64, Application.Instance.Themes.SelectedTheme.DangerColor);
			sell_brush_alt.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

			poc_brush_fg.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
			poc_brush_bg.Color = Application.Instance.Themes.SelectedTheme.WarningColor;

			// The processor follows the theme after the built-in colours are set.
			_presentationProcessor.OnThemeChanged();
		}

		/// <summary>
		/// Debounced reload: each call moves the deadline, and TickAsync loads once
		/// WaitTimeBeforeReload has passed since the latest call. Example: calls at 0 s and 0.8 s
		/// give a load on the first tick at or after 1.8 s.
		/// </summary>
		internal void RequestDelayedReload()
		{
			WaitReload = true;
			LastReloadRequest = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow;
		}

		public override void Localize()
		{
			base.Localize();
			// Header text depends on the field and the symbol's volume type, using the default
			// volume type when there is no symbol.
			DefaultHeaderText = VolumeProfileUtils.GetLocalized(FieldType, 낒날넎?.Symbol?.VolumeType ?? default);
		}

		public override IList<SettingItem> Settings
		{
			get
			{
				IList<SettingItem> settings = base.Settings;

				// The key includes UniqueID so several instances keep separate visibility entries;
				// the setter reads the same composed key.
				String name = ScalperResource.ShowVolumeProfile + UniqueID;
				settings.Add(new SettingItemBooleanSwitcher(name, (bool)Visible)
				{
					Text = "ShowVolumeProfile".Localize(),
					SortIndex = 10
				});

				var rangeSectionGroup = new SettingItemSeparatorGroup(string.Empty, 200);
				List<SelectItem> fieldTypes = VolumeProfileUtils.GetLocalizedVAFieldTypes(낒날넎?.Symbol?.VolumeType ?? default, false, false);
				settings.Add(new SettingItemSelectorLocalized(ScalperResource.Field,
					new SelectItem("VAC", (int)FieldType), fieldTypes, 0)
				{
					Text = "Field".Localize(),
					SortIndex = 50,
					SeparatorGroup = rangeSectionGroup,
				});

				// Ranges offered: the predefined ones plus a CurrentSession entry whose value is a
				// MinValue to MaxValue range, which is also the selected value whenever
				// ShowOnlyCurrentSession is on.
				var ranges = IVolumeAnalysisRanges.낿().
					Select(range => new SelectItem(range.Key,
						range.Value as IComparable)).ToList();
				ranges.Add(new SelectItem("CurrentSession".Localize(), new DateTimeRange(DateTime.MinValue, DateTime.MaxValue)));

				settings.Add(new SettingItemSelectorLocalized(ScalperResource.Range, new SelectItem("VAC", ShowOnlyCurrentSession ? new DateTimeRange(DateTime.MinValue, DateTime.MaxValue) as IComparable : Range), ranges, 0)
				{
					Text = "Range".Localize(),
					SortIndex = 60,
					ValueChangingBehavior = SettingItemValueChangingBehavior.Ignored,
					SeparatorGroup = rangeSectionGroup,
				});
				// Hidden copy of the actual Range; the setter falls back to it only when the Range
				// selector gives no DateTimeRange.
				settings.Add(new SettingItemRangeSelector("Range", Range)
				{
					VisibilityMode = VisibilityMode.Hidden
				});

				var directions = new List<SelectItem>
				{
					new SelectItem("Left", (int)Alignment.Left),
					new SelectItem("Right", (int)Alignment.Right)
				};
				settings.Add(new SettingItemSelectorLocalized(ScalperResource.Alignment,
					new SelectItem("VAC", (int)Alignment), directions, 0)
				{
					Text = "Alignment".Localize(),
					SortIndex = 70,
					SeparatorGroup = rangeSectionGroup,
				});

				// The Default entry has a null value. When InnerSessionContainer is not a
				// CustomSessionsContainer, the looked-up id is null and Equals(null, null) selects
				// Default; an unknown id falls back to the first entry, which is also Default.
				SelectItem defaultSessionSelectedItem = new SelectItem("Default", null);
				List<SelectItem> sessions = new List<SelectItem>
				{
					defaultSessionSelectedItem
				};

				sessions.AddRange(Core.Instance.CustomSessions.Select(session => new SelectItem(session.Name, session.Id)));

				var value = (InnerSessionContainer as CustomSessionsContainer)?.Id;

				SelectItem selectedItem = sessions.FirstOrDefault(s => Equals(s.Value, value)) ?? sessions.First();

				settings.Add(new SettingItemSelectorLocalized(ScalperResource.CustomSessionProfile, selectedItem, sessions)
				{
					Text = "CustomSession".Localize(),
					ValueChangingBehavior = SettingItemValueChangingBehavior.Ignored,
					SeparatorGroup = rangeSectionGroup,
					SortIndex = 80
				});


				var colorsSectionGroup = new SettingItemSeparatorGroup(string.Empty, 300);
				// Each colour pair shows only the text colour and the in-value-area background;
				// the outside-area background is not offered and is derived by the setter from the
				// in-area one.
				settings.Add(new SettingItemPairColor(ScalperResource.ProfilePositiveDeltaColor, new PairColor(volume_brush_fg.Color, volume_brush_bg_same.Color,
					"Text color".Localize(), ScalperResource.BackgroundColor.Localize()), 80)
				{
					Text = "PositiveDeltaColor".Localize(),
					SeparatorGroup = colorsSectionGroup
				});
				settings.Add(new SettingItemPairColor(ScalperResource.ProfilePositiveDeltaInVAColor, new PairColor(sell_brush.Color, sell_brush_va.Color,
					"Text color".Localize(), ScalperResource.BackgroundColor.Localize()), 90)
				{
					Text = "PositiveDeltaInVAColor".Localize(),
					SeparatorGroup = colorsSectionGroup
				});
				settings.Add(new SettingItemPairColor(ScalperResource.ProfilePositiveDeltaOutOfVAColor, new PairColor(buy_brush.Color, buy_brush_va.Color,
					"Text color".Localize(), ScalperResource.BackgroundColor.Localize()), 100)
				{
					Text = "PositiveDeltaOutOfVAColor".Localize(),
					SeparatorGroup = colorsSectionGroup
				});
				settings.Add(new SettingItemPairColor(ScalperResource.ProfileNegativeDeltaColor, new PairColor(sell_brush_alt.Color, sell_brush_va_alt.Color,
					"Text color".Localize(), ScalperResource.BackgroundColor.Localize()), 110)
				{
					Text = "NegativeDeltaColor".Localize(),
					SeparatorGroup = colorsSectionGroup
				});

				var standardDeltaColorsSectionGroup = new SettingItemSeparatorGroup(string.Empty, 301);
				settings.AddRange(_presentationProcessor.낿(
					standardDeltaColorsSectionGroup, 0));

				var volumeProfileColorsSectionGroup = new SettingItemSeparatorGroup(string.Empty, 400);
				// The checkbox on the POC colour pair is what the setter turns into ShowPOC.
				settings.Add(new SettingItemPairColor(ScalperResource.ProfileVolumeColor, new PairColor(poc_brush_fg.Color, poc_brush_bg.Color, "Text color".Localize(), ScalperResource.BackgroundColor.Localize()), 10)
				{
					Text = "VolumeProfileColor".Localize(),
					SeparatorGroup = volumeProfileColorsSectionGroup,
					WithCheckBox = true,
					Checked = ShowPOC,
				});
				settings.Add(new SettingItemBoolean(ScalperResource.ProfileShowValueArea, ShowValueArea, 20)
				{
					Text = "ShowValueArea".Localize(),
					SeparatorGroup = volumeProfileColorsSectionGroup,
				});
				// The percent field is shown only while ShowValueArea is checked.
				settings.Add(new SettingItemDouble(ScalperResource.ProfileValueAreaPercent, ValueAreaPercent, 30)
				{
					Text = "ValueAreaPercent".Localize(),
					SeparatorGroup = volumeProfileColorsSectionGroup,
					Relation = new SettingItemRelationVisibility(ScalperResource.ProfileShowValueArea, true)
				});

                SettingItemSeparatorGroup LTSRelation = new SettingItemSeparatorGroup(string.Empty, 500);
                settings.Add(new SettingItemBoolean(ScalperResource.EnableLastTradedPrice, ShowLTS, 10)
                {
                    Text = "ShowLastTradedPrice".Localize(),
                    SeparatorGroup = LTSRelation
                });
                // Items that carry this relation are shown only while the last traded price switch
                // is on. The loop moves four base settings, found by key, into the same section
                // under that relation.
                SettingItemRelation relation = new SettingItemRelationVisibility(ScalperResource.EnableLastTradedPrice, true);
                foreach (var item in settings)
                {
                    if (item.Name == ScalperResource.hX || item.Name == ScalperResource.hY || item.Name == ScalperResource.hW || item.Name == ScalperResource.hZ)
                    {
                        item.SeparatorGroup = LTSRelation;
                        item.Relation = relation;
                    }
                }
                settings.Add(new SettingItemFont(ScalperResource.LTSFont, LTSFont, 0)
                {
                    Text = "Font".Localize(),
                    SortIndex = 12,
                    UseGeneral = true,
                    SeparatorGroup = LTSRelation,
                    Relation = relation,
                });
                settings.Add(new SettingItemAlignment(ScalperResource.LTSContentAligment, LTSContentAligment, 0)
                {
                    Text = "ContentAligment".Localize(),
                    SortIndex = 13,
                    SeparatorGroup = LTSRelation,
                    Relation = relation,
                });
                return settings;
			}
			set
			{
				// Base settings are applied first; the wrapper then gives keyed lookups over the
				// same list, and every key below is optional.
				base.Settings = value;
				var settings = new TradingPlatform.BusinessLayer.SettingsHolder(value);

				if (settings.TryGetValue(ScalperResource.Field, out SettingItem settingField)) // Field
				{
					// MaxOneTradeVolumePrice is stored as MaxOneTradeVolume, and the header is
					// localized again for the new field.
					VolumeAnalysisField fieldType = (VolumeAnalysisField)(int)((SelectItem)settingField.Value).Value;
					if (fieldType == VolumeAnalysisField.MaxOneTradeVolumePrice)
					{
						fieldType = VolumeAnalysisField.MaxOneTradeVolume;
					}
					FieldType = fieldType;
					Localize();
				}

				// The visible Range selector takes priority; the hidden Range item is used only
				// when the selector is missing or does not hold a DateTimeRange.
				bool rangeApplied = false;
				if (settings.TryGetValue(ScalperResource.Range, out SettingItem settingRange)) // Range
				{
					if (((SelectItem)settingRange.Value).Value is DateTimeRange range)
					{
						// A current trading session range is not kept as given: the flag is set
						// and Range becomes whatever IVolumeAnalysisRanges.낿 returns for the
						// model, and TickAsync keeps following it. Assigning Range queues a full
						// reload when the bounds change.
						if (range.RangeType == DateTimeRangeType.CurrentTradingSession)
						{
							ShowOnlyCurrentSession = true;
							Range = IVolumeAnalysisRanges.낿((DOMDataModelBase)낒날넎);
						}
						else
						{
							ShowOnlyCurrentSession = false;
							Range = range;
						}
						rangeApplied = true;
					}
				}

				if (!rangeApplied && settings.TryGetValue("Range", out settingRange)) // Range
				{
					if (settingRange.Value is DateTimeRange range)
					{
						if (range.RangeType == DateTimeRangeType.CurrentTradingSession)
						{
							ShowOnlyCurrentSession = true;
							Range = IVolumeAnalysisRanges.낿((DOMDataModelBase)낒날넎);
						}
						else
						{
							ShowOnlyCurrentSession = false;
							Range = range;
						}
					}
				}

				if (value.GetItemByName(ScalperResource.CustomSessionProfile) is SettingItemSelectorLocalized sessionSettingItem)
				{
					// The id is looked up in the custom sessions; the property setter triggers a
					// Global reload only when the resulting container differs.
					var id = sessionSettingItem.GetValue<string>();
					InnerSessionContainer = Core.Instance.CustomSessions[id];
				}
				var separatorName = ScalperResource.ShowVolumeProfile + UniqueID;
				if (settings.TryGetValue(separatorName, out var settingItem))
				{
					Visible = (bool)settingItem.Value;
				}

				if (settings.TryGetValue(ScalperResource.Alignment, out SettingItem settingAlignment)) // Alignment
				{
					Alignment = (Alignment)(int)((SelectItem)settingAlignment.Value).Value;
				}

				// The outside-area background is the in-area colour at half its alpha. Example:
				// alpha 200 gives 100.
				if (settings.TryGetValue(ScalperResource.ProfilePositiveDeltaColor, out settingItem))
				{
					PairColor pairColor = (PairColor)settingItem.Value;
					volume_brush_fg.Color = pairColor.Color1;
					volume_brush_bg_same.Color = pairColor.Color2;
					volume_brush_bg_diff.Color = Color.FromArgb(pairColor.Color2.A / 2, pairColor.Color2);
				}

				if (settings.TryGetValue(ScalperResource.ProfilePositiveDeltaInVAColor, out settingItem))
				{
					PairColor pairColor = (PairColor)settingItem.Value;
					sell_brush.Color = pairColor.Color1;
					sell_brush_va.Color = pairColor.Color2;
					sell_brush_not_va.Color = Color.FromArgb(pairColor.Color2.A / 2, pairColor.Color2);
				}

				if (settings.TryGetValue(ScalperResource.ProfilePositiveDeltaOutOfVAColor, out settingItem))
				{
					PairColor pairColor = (PairColor)settingItem.Value;
					buy_brush.Color = pairColor.Color1;
					buy_brush_va.Color = pairColor.Color2;
					buy_brush_not_va.Color = Color.FromArgb(pairColor.Color2.A / 2, pairColor.Color2);
				}

				if (settings.TryGetValue(ScalperResource.ProfileNegativeDeltaColor, out settingItem))
				{
					PairColor pairColor = (PairColor)settingItem.Value;
					sell_brush_alt.Color = pairColor.Color1;
					sell_brush_va_alt.Color = pairColor.Color2;
					sell_brush_not_va_alt.Color = Color.FromArgb(pairColor.Color2.A / 2, pairColor.Color2);
				}

                // The processor reads its own keys from the full list.
                _presentationProcessor.낿(value);

				if (settings.TryGetValue(ScalperResource.ProfileVolumeColor, out settingItem))
				{
					if (settingItem is SettingItemPairColor sipColor)
					{
                        PairColor pairColor = (PairColor)sipColor.Value;
						poc_brush_fg.Color = pairColor.Color1;
						poc_brush_bg.Color = pairColor.Color2;
						ShowPOC = sipColor.Checked;
					}
				}

				if (settings.TryGetValue(ScalperResource.ProfileShowValueArea, out settingItem))
				{
					ShowValueArea = (bool)settingItem.Value;
				}

				if (settings.TryGetValue(ScalperResource.ProfileValueAreaPercent, out settingItem))
				{
					ValueAreaPercent = (double)settingItem.Value;
				}

                if (settings.TryGetValue(ScalperResource.EnableLastTradedPrice, out settingItem))
                {
                    ShowLTS = (bool)settingItem.Value;
                }
                if (settings.TryGetValue(ScalperResource.LTSContentAligment, out settingItem))
                {
                    // Assigning through the property also rebuilds LTSStringFormat.
                    LTSContentAligment = (NativeAlignment)settingItem.Value;
                }
                if (settings.TryGetValue(ScalperResource.LTSFont, out settingItem))
                {
                    LTSFont = (Font)settingItem.Value;
                }
            }
		}

		public override void Dispose()
		{
			// The task is dropped first so its event handler is detached before the processor and
			// base are disposed.
			DisposeVolumeAnalysisTask();
			_presentationProcessor.Dispose();
			base.Dispose();
		}

		public override void TickAsync()
		{
			base.TickAsync();

			// From is captured before Update so the step below can tell whether the window moved.
			var previousFrom = Range?.From ?? default;
			Range?.Update();

			bool rangeChanged = false;

			// If the time range has changed, force a reload
			if (Visible && Range != null && Core.Instance.TimeUtils.DateTimeUtcNow >= Range.From)
			{
				// A shift of the start by more than one minute counts as a new window and queues a
				// full reload; smaller drifts are ignored.
				if (Math.Abs((Range.From - previousFrom).TotalMinutes) > 1.0)
				{
					Range.Update();
					RequestReload(ReloadType.Full);
					rangeChanged = true;
				}
			}

            // In current-session mode the range follows the session each tick; assigning through
            // Range only queues a reload when From or To differ.
            if (!rangeChanged && ShowOnlyCurrentSession)
            {
                var currentSession = IVolumeAnalysisRanges.낿((DOMDataModelBase)낒날넎);
                if (currentSession != null && currentSession != Range)
                {
                    Range = currentSession;
                    rangeChanged = true;
                }
            }

            // A delayed reload calls LoadData directly, as Local when the last request was Update
            // or Local and as Full otherwise. A pending ReloadRequest is still served below in the
            // same tick.
            if (!rangeChanged && Visible && WaitReload)
			{
				if (Core.Instance.TimeUtils.DateTimeUtcNow.Ticks - LastReloadRequest.Ticks >= WaitTimeBeforeReload.Ticks)
				{
					WaitReload = false;
					var type = IsReloadReset ? ReloadType.Local : ReloadType.Full;
					LoadData(type);
				}
			}

			if (Visible && ReloadRequest != ReloadType.None)
			{
				LoadData(ReloadRequest);
				// Cleared only after loading, so requests made while hidden wait until the column
				// is visible again.
				ReloadRequest = ReloadType.None;
			}

			if (Visible && VolumeAnalysisResult != null)
			{
				if (ShowPOC || ShowValueArea)
				{
					// POC and value area are recalculated at most once per ValueAreaReloadPeriod,
					// and only while the column is visible, has a result and shows either of them.
					if (Core.Instance.TimeUtils.DateTimeUtcNow.Ticks - LastValueAreaCalculationUtcTime.Ticks >= ValueAreaReloadPeriod.Ticks)
					{
						CalculateValueArea();
					}
				}
			}
		}

		#region Load
		/// <summary>
		/// Global reload, the only kind that sets ForceReload on the calculation request.
		/// </summary>
		internal void ReloadValues()
		{
			RequestReload(ReloadType.Global);
		}

		/// <summary>
		/// Update reload, which recalculates from the current time onward and records that time for
		/// Local reloads.
		/// </summary>
		internal void Reload()
		{
			RequestReload(ReloadType.Update);
		}

		/// <summary>
		/// Full reload over the whole range.
		/// </summary>
		internal void SetHistoryHigh()
		{
			RequestReload(ReloadType.Full);
		}

		/// <summary>
		/// Request volume profile recalculation for <paramref name="reloadType"/> reasons.
		/// </summary>
		public void RequestReload(ReloadType reloadType = ReloadType.Full)
		{
			// Keeps whichever request is higher in ReloadType order, so a lower request never
			// downgrades one already pending.
			if (ReloadRequest < reloadType)
			{
				ReloadRequest = reloadType;
			}
		}

		/// <summary>
		/// Load and recalculate manager data and requests, if necessary.
		/// </summary>
		private void LoadData(ReloadType reloadType = ReloadType.Full)
		{
			if (reloadType == ReloadType.None)
			{
				return;
			}

			// The previous task is disposed and the result cleared before any early return, so
			// Draw shows nothing until the new task finishes.
			DisposeVolumeAnalysisTask();
			Range?.Update();
			if (_range == null)
			{
				return;
			}

			DateTime rangeFrom = _range.From;
			// One tick is removed from To so the range excludes its end point.
			DateTime rangeTo = _range.To - TimeSpan.FromTicks(1);

			if (!ShowOnlyCurrentSession)
			{
				// For tick-based or day-or-longer ranges outside current-session mode, both ends
				// are shifted by the session offset. With a negative offset, once the current time
				// passes the next UTC midnight plus that offset the range moves forward a day.
				// Example: offset -2 h at 23:00 UTC gives 22:00 ≤ 23:00, so both ends move one day
				// on.
				if (_range.Period.BasePeriod == BasePeriod.Tick || _range.Period.Ticks >= TimeSpan.FromDays(1).Ticks)
				{
					var marketTime = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow;

					DateTime date = new DateTime(marketTime.Year, marketTime.Month, marketTime.Day, 0, 0, 0, DateTimeKind.Utc);
					DateTime begin = date.AddDays(1.0);

					ISessionsContainer container = ((DOMDataModelBase)낒날넎).SessionsContainer;
					TradingPlatform.BusinessLayer.TimeZone timeZone = ((DOMDataModelBase)낒날넎).CurrentTimeZone;

					long offset = container.GetSessionOffset(timeZone, _range.Period.BasePeriod == BasePeriod.Day, true);
					rangeFrom = rangeFrom.AddTicks(offset);
					rangeTo = rangeTo.AddTicks(offset);

					if (offset < 0 && marketTime >= begin.AddTicks(offset))
					{
						rangeFrom = rangeFrom.AddDays(1.0);
						rangeTo = rangeTo.AddDays(1.0);
					}
				}
			}
			else if (_range.From == _range.To)
			{
				// A current-session range with no length has nothing to calculate.
				return;
			}

			if (낒날넎 == null || 낒날넎.Symbol == null)
			{
				return;
			}

			// The custom sessions container, when set, replaces the model's container for this
			// calculation only.
			ISessionsContainer sessionsContainer = InnerSessionContainer ?? ((DOMDataModelBase)낒날넎).SessionsContainer;

			// Update starts at the current time and records it; Local resumes from the last Update
			// time when that is later than the range start; Full and Global keep the computed
			// start.
			if (reloadType == ReloadType.Update)
			{
				rangeFrom = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow;
				LastReloadTime = rangeFrom;
			}
			else if (reloadType == ReloadType.Local)
			{
				if (LastReloadTime != default && LastReloadTime > rangeFrom)
				{
					rangeFrom = LastReloadTime;
				}
			}

			VolumeAnalysisTask = TradingPlatform.BusinessLayer.Core.Instance.VolumeAnalysis.CalculateProfile(new VolumeAnalysisCalculationRequest()
			{
				Symbol = 낒날넎.Symbol,
				From = rangeFrom,
				To = rangeTo,
				FilteredVolume = ((DOMDataModelBase)낒날넎).VolumeAnalysisFilterVolume,
				CustomStep = 1,
				DeltaCalculationType = VolumeProfileUtils.ConvertToDeltaCalculationType(((DOMDataModelBase)낒날넎).DeltaCalculationType, 낒날넎.Symbol),
				ForceReload = reloadType == ReloadType.Global,
				CustomTickSize = ((DOMDataModelBase)낒날넎).CustomTickSize,
				SessionsContainer = sessionsContainer,
				CalculatePriceLevels = true
			});

			// The result is picked up only through this handler, which DisposeVolumeAnalysisTask
			// detaches again.
			VolumeAnalysisTask.Progress.StateChanged += taskProgressChanged;
		}

		private void taskProgressChanged(object sender, VolumeAnalysisTaskEventArgs e)
		{
			// Only the Finished state stores a result, taken from the current task field rather
			// than from the sender.
			if (e.CalculationState == VolumeAnalysisCalculationState.Finished)
			{
				VolumeAnalysisResult = VolumeAnalysisTask.Result;
			}
		}

		private void DisposeVolumeAnalysisTask()
		{
			if (VolumeAnalysisTask != null)
			{
				if (VolumeAnalysisTask.Progress != null)
				{
					// The handler is detached before aborting so a late state change from the old
					// task cannot set the result after it is cleared.
					VolumeAnalysisTask.Progress.StateChanged -= taskProgressChanged;
					VolumeAnalysisTask.Progress.AbortLoading();
				}
				VolumeAnalysisTask.Dispose();
				VolumeAnalysisTask = null;
			}

			VolumeAnalysisResult = null;
		}
		#endregion

		#region POC and Value Area
		private void CalculateValueArea()
		{
			// Stamped before calculating, so the period in TickAsync counts from the start of this
			// run.
			LastValueAreaCalculationUtcTime = Core.Instance.TimeUtils.DateTimeUtcNow;

			// Let's caclulate Value Area.
			VolumeAnalysisSortedItem parser_info = VolumeAnalysisSortedItem.낿(VolumeAnalysisResult, FieldType, ShowValueArea, double.MaxValue, double.MinValue);

			// Each index is checked against DataItems before use; an invalid index leaves the
			// previous price in place.
			if (ShowPOC && parser_info.MaxItemIndex >= 0 && parser_info.DataItems.Count > parser_info.MaxItemIndex)
			{
				pocPrice = parser_info.DataItems[parser_info.MaxItemIndex].Price;
			}

			if (ShowValueArea)
			{
				난낵 value_area_info = parser_info.낿(ValueAreaPercent);

				if (value_area_info.BottomPriceIndex >= 0 && parser_info.DataItems.Count > value_area_info.BottomPriceIndex)
				{
					valueAreaBottomPrice = parser_info.DataItems[value_area_info.BottomPriceIndex].Price;
				}

				if (value_area_info.TopPriceIndex >= 0 && parser_info.DataItems.Count > value_area_info.TopPriceIndex)
				{
					valueAreaTopPrice = parser_info.DataItems[value_area_info.TopPriceIndex].Price;
				}
			}
		}
        #endregion

        #region MyRegion
        /// <summary>
        /// Builds the context menu on top of the base items, or an empty list when the base gives
        /// none: a checkable Field submenu, a Range submenu with a separate CurrentSession entry,
        /// and three reload actions.
        /// </summary>
        public override IEnumerable<NativeMenuItem> 냭()
        {
            IEnumerable<NativeMenuItem> menuItems = base.냭();
            List<NativeMenuItem> nativeMenuItems = menuItems?.ToList() ?? new List<NativeMenuItem>();

            var fieldTypes = new NativeMenuItem
            {
                Text = "Field".Localize(),
                Items = new List<NativeMenuItem>(),
            };

            foreach (var type in VolumeProfileUtils.VolumeAnalysisResultItemFieldTypes(false, false))
            {
                // Each menu action captures its own field value, so picking an item sets that
                // item's field and refreshes the header.
                VolumeAnalysisField currentFieldType = type;
                fieldTypes.Items.Add(new NativeMenuItem
                {
                    Text = VolumeProfileUtils.GetLocalized(currentFieldType, 낒날넎?.Symbol?.VolumeType ?? default),
                    IsCheckable = true,
                    Checked = FieldType == currentFieldType,
                    Action = v =>
                    {
                        FieldType = currentFieldType;
                        Localize();
                    },
                });
            }

            nativeMenuItems.Add(fieldTypes);

            var ranges = new NativeMenuItem
            {
                Text = "Range".Localize(),
                Items = new List<NativeMenuItem>(),
            };

            foreach (var range in IVolumeAnalysisRanges.낿())
            {
                ranges.Items.Add(new NativeMenuItem
                {
                    Text = range.Key.Localize(),
                    IsCheckable = true,
                    Checked = Range == range.Value && !ShowOnlyCurrentSession,
                    Action = v =>
                    {
                        ShowOnlyCurrentSession = false;
                        // Leaving current-session mode and assigning a predefined range queues a
                        // full reload unless the bounds are unchanged.
                        Range = range.Value;
                    },
                });
            }
            ranges.Items.Add(new NativeMenuSeparator());

            ranges.Items.Add(new NativeMenuItem
            {
                Text = "CurrentSession".Localize(),
                IsCheckable = true,
                Checked = ShowOnlyCurrentSession,
                Action = v =>
                {
                    ShowOnlyCurrentSession = true;
                    // Current-session mode takes its range from IVolumeAnalysisRanges.낿 for the
                    // model, and TickAsync keeps updating it afterwards.
                    Range = IVolumeAnalysisRanges.낿((DOMDataModelBase)낒날넎);
                },
            });

            nativeMenuItems.Add(ranges);

            // RefreshValues queues a Global reload, ResetHistoricalHigh a Full one and Refresh an
            // Update one.
            nativeMenuItems.Add(new NativeMenuItem
            {
                Text = "RefreshValues".Localize(),
                Action = (sender) => { ReloadValues(); },
            });

            nativeMenuItems.Add(new NativeMenuItem
            {
                Text = "ResetHistoricalHigh".Localize(),
                Action = (sender) => { SetHistoryHigh(); },
            });

            nativeMenuItems.Add(new NativeMenuItem
            {
                Text = "Refresh".Localize(),
                Action = (sender) => { Reload(); },
            });

            return nativeMenuItems;
        }
        #endregion
    }
}
