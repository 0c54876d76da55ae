/*
 * Draws a table of per-bar statistics for the chart's on-screen bars: each visible row is one
 * BarStatisticField, each column one bar, drawn from right to left. Draw first calls
 * CollectVisibleColumns, then GetMinMaxFields to find each row's on-screen range. It then calls
 * GetValue for every cell, which gets the number or text and a tint whose alpha follows the
 * value's place in that range. The row settings dictionary is seeded in the constructor and tinted
 * by SetFilltColorless from theme or user colors. Localize relabels it, and the Settings setter or
 * ChangeItemPriority rewrite and reorder it. BarStatisticField and VolumeAnalysisField values are
 * linked when their enum names match.
 */
using System;
using System.Collections.Frozen;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Plugins.VolumeProfile;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;
using TradingPlatform.PresentationLayer.Renderers.Chart.Renderers.BarStatistics;
using Application = TradingPlatform.PresentationLayer.Plugins.Application;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	/// <summary>
	/// defines the renderer to display the time statistics
	/// </summary>
	public class ChartBarStatisticRenderer : ChartTableRenderer<BarStatisticField>
	{
		#region Fields

		public const string RENDERER_NAME = "Time statistics";
		private const int VALUE_AREA_PERCENT = 70;
		/// <summary>
		/// Brushes keyed by the packed ARGB of the unblended highlight colour; each brush holds
		/// that colour already blended over DefaultCellColor, so the whole cache is dropped when
		/// DefaultCellColor changes.
		/// </summary>
		private readonly Dictionary<int, SolidBrush> solidBrushCache = new Dictionary<int, SolidBrush>();
		/// <summary>
		/// DefaultCellColor that the cached brushes were blended against; GetCachedBrush compares
		/// it with the current value on every lookup.
		/// </summary>
		private Color cachedAgainst = Color.Empty;
		/// <summary>
		/// Volume type the row labels were last built for; Draw compares it with the symbol's
		/// current type and calls Localize when they differ.
		/// </summary>
		private SymbolVolumeType currentSymbolVolumeType;

		/// <summary>
		/// Highlight colours for the three volume-profile source groups, set to alpha 127 from the
		/// theme or taken from user settings; totalNegativeColor tints negative values in the
		/// combined group.
		/// </summary>
		private Color firstColor;
		private Color secondColor;
		private Color totalColor;
		private Color totalNegativeColor;

		#endregion Fields

		#region Constructors

		public ChartBarStatisticRenderer(Chart chart)
			: base(chart)
		{
			Visible = false;

			// Must run before InitializeColumnsSettings, which reads firstColor, secondColor,
			// totalColor and totalNegativeColor; without it those rows would get default (empty)
			// colours.
			ThemeChanged(true);

			InitializeColumnsSettings();

			// An empty colour has alpha 0, so Draw never paints a default cell fill and
			// BlendColors returns highlight colours unchanged.
			DefaultCellColor = Color.Empty;

			// Runs after the rows exist so every seeded row gets its short and full label.
			Localize();
		}

		#endregion Constructors

		#region Methods

		private void InitializeColumnsSettings()
		{
			// Every row starts hidden; a VolumeAnalysisField gets a row only when a
			// BarStatisticField of the same name exists.
			ColumnsSettings = new Dictionary<BarStatisticField, ChartBarStatisticRendererColumnSettings>();
			foreach (var volumeAnalysisField in VolumeProfileUtils.VolumeAnalysisResultItemFieldTypes(
				         includeCumulativeDelta: true, includeBuySellVolume: true, includeOpenInterest: false, includeMinAndMaxDeltas: true))
			{
				// Fields with no same-named BarStatisticField are skipped and get no row.
				if (VolumeAnalysisResultConverter(volumeAnalysisField, out BarStatisticField barField))
				{
					ColumnsSettings[barField] = new ChartBarStatisticRendererColumnSettings { Visible = false };
				}
			}

			// Profile-derived rows have no volume-analysis counterpart, so they are added by hand.
			ColumnsSettings[BarStatisticField.VPOC] = new ChartBarStatisticRendererColumnSettings { Visible = false };
			ColumnsSettings[BarStatisticField.VVAH] = new ChartBarStatisticRendererColumnSettings { Visible = false };
			ColumnsSettings[BarStatisticField.VVAL] = new ChartBarStatisticRendererColumnSettings { Visible = false };

			ColumnsSettings[BarStatisticField.VPOCPrice] = new ChartBarStatisticRendererColumnSettings { Visible = false };
			ColumnsSettings[BarStatisticField.VVAHPrice] = new ChartBarStatisticRendererColumnSettings { Visible = false };
			ColumnsSettings[BarStatisticField.VVALPrice] = new ChartBarStatisticRendererColumnSettings { Visible = false };

			ColumnsSettings[BarStatisticField.DeltaChange] = new ChartBarStatisticRendererColumnSettings { Visible = false };
			ColumnsSettings[BarStatisticField.OIChange] = new ChartBarStatisticRendererColumnSettings { Visible = false };

			ColumnsSettings[BarStatisticField.VolumeSec] = new ChartBarStatisticRendererColumnSettings { Visible = false };
			ColumnsSettings[BarStatisticField.BarDuration] = new ChartBarStatisticRendererColumnSettings { Visible = false };
			// rows the core's volume-analysis fields name otherwise (TradesDelta…) or not at all: seeded by hand too
			foreach (var row in new[] { BarStatisticField.DeltaFinish, BarStatisticField.DeltaTrades, BarStatisticField.DeltaTradesPercent, BarStatisticField.MinDeltaPercent, BarStatisticField.MaxDeltaPercent })
				ColumnsSettings.TryAdd(row, new ChartBarStatisticRendererColumnSettings { Visible = false });

			// Direct indexing needs each of these keys to exist already; a field missing from the
			// seeding above throws KeyNotFoundException here.
			ColumnsSettings[BarStatisticField.Trades].Visible = true;
			ColumnsSettings[BarStatisticField.Volume].Visible = true;
			ColumnsSettings[BarStatisticField.BuyVolume].Visible = true;
			ColumnsSettings[BarStatisticField.SellVolume].Visible = true;
			ColumnsSettings[BarStatisticField.Delta].Visible = true;
			// With negative highlighting, GetValue scales positive values from 0 to the row
			// maximum in the positive colour and negative values from the row minimum to 0 in the
			// negative colour.
			ColumnsSettings[BarStatisticField.Delta].UseNegativeHightLight = true;
			ColumnsSettings[BarStatisticField.DeltaPercent].Visible = true;
			ColumnsSettings[BarStatisticField.DeltaPercent].UseNegativeHightLight = true;
			ColumnsSettings[BarStatisticField.MinDelta].UseNegativeHightLight = true;
			ColumnsSettings[BarStatisticField.MaxDelta].UseNegativeHightLight = true;
			ColumnsSettings[BarStatisticField.DeltaFinish].UseNegativeHightLight = true;
			ColumnsSettings[BarStatisticField.CumulativeDelta].UseNegativeHightLight = true;
			ColumnsSettings[BarStatisticField.DeltaTrades].UseNegativeHightLight = true;
			ColumnsSettings[BarStatisticField.DeltaTradesPercent].UseNegativeHightLight = true;
			ColumnsSettings[BarStatisticField.MinDeltaPercent].UseNegativeHightLight = true;
			ColumnsSettings[BarStatisticField.MaxDeltaPercent].UseNegativeHightLight = true;
			ColumnsSettings[BarStatisticField.DeltaChange].UseNegativeHightLight = true;
			ColumnsSettings[BarStatisticField.OIChange].UseNegativeHightLight = true;

			// Assigns highlight colours to each row by the volume-profile source of its field;
			// only the combined source also gets a negative colour.
			SetFilltColorless(VolumeProfileSource.first, firstColor);
			SetFilltColorless(VolumeProfileSource.second, secondColor);
			SetFilltColorless(VolumeProfileSource.firstSecond, totalColor, totalNegativeColor);

			// An empty positive colour has alpha 0, so GetValue computes alpha 0 and paints no
			// tint for these rows' positive values (and, for rows without negative highlighting,
			// for every value).
			ColumnsSettings[BarStatisticField.VPOCPrice].PositiveHighlightColor = Color.Empty;
			ColumnsSettings[BarStatisticField.VVAHPrice].PositiveHighlightColor = Color.Empty;
			ColumnsSettings[BarStatisticField.VVALPrice].PositiveHighlightColor = Color.Empty;
			ColumnsSettings[BarStatisticField.OIChange].PositiveHighlightColor = Color.Empty;
			ColumnsSettings[BarStatisticField.VolumeSec].PositiveHighlightColor = Color.Empty;
			ColumnsSettings[BarStatisticField.BarDuration].PositiveHighlightColor = Color.Empty;
		}

		/// <exclude />
		public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer,
			object advParams = null)
		{
			// Nothing is drawn, not even headers, while hidden or when there is no series or
			// symbol.
			if (!Visible || (chart.MainCashItemSeries == null) || (chart.Model.Symbol == null))
			{
				return;
			}
			// Labels depend on the symbol's volume type, so a change since the last Localize call
			// relabels every row before drawing.
			if (currentSymbolVolumeType != chart.Model.Symbol.VolumeType)
			{
				Localize();
			}

			ChartCashItemSeries series = chart.MainCashItemSeries;
			ChartRendererDrawingAdvancedParams advParams1 = (ChartRendererDrawingAdvancedParams)advParams;

			// The placeholder text is measured only to record the row text height in
			// lastTextHeight.
			SizeF measureStringVariants = gr.MeasureString(ChartBarStatisticRendererHelp.CalculationOnProcessingText, Font);
			lastTextHeight = measureStringVariants.Height;

			Rectangle rect = Rectangle;
			rect.Height += 2;

			// For volume-based aggregation only a warning string is drawn; the early return also
			// skips the table headers, and IsHoverAvailable turns hover off for the same case.
			if (chart.Model.Aggregation is HistoryAggregationVolume)
			{
				gr.DrawString(loc._(lang.VolumeHistoryAggregationUnavailable)!, Font,
					new SolidBrush(Application.Instance.Themes.SelectedTheme.WarningColor), Rectangle, cellStringFormat);
				return;
			}

			ChartCashItemSeriesCacheScreenDataStorage cashItems = series.ChartScreenData;

			gr.SetClip(rect);
			float heightFieldsArea = 0;
			// Fills VisibleColumns; GetMinMaxFields reads the same list, so this call has to come
			// before it.
			CollectVisibleColumns();
			var visibleColumns = VisibleColumns;
			// Each visible row gets an equal share of the height, e.g. 122 px over 6 rows gives
			// about 20.3 px each; with no rows the height stays 0.
			if (visibleColumns.Length > 0)
			{
				heightFieldsArea = (float)rect.Height / visibleColumns.Length;
			}

			try
			{
				// Cells are laid out right to left: the last item sits flush with the right edge
				// and itemX moves one bar width left for each earlier index.
				float barWidth = (float)window.XScale;
				float itemX = rect.Right - barWidth;
				// Text is drawn only for bars wider than 25 px and grid lines only above 4 px, so
				// narrow bars show tints alone.
				bool showCellText = window.XScale > 25d;
				bool useDefaultCellColor = DefaultCellColor.A > 0;

				// Row ranges come from all on-screen items, so a cell's tint is relative to what
				// is visible, not to the full history.
				Dictionary<BarStatisticField, MinMax> minMaxFields = GetMinMaxFields(cashItems);

				// Session filtering is off only for time aggregation with a base period of a day
				// or longer.
				bool isSessionMode = !(chart.Model?.Aggregation is HistoryAggregationTime { Period.BasePeriod: >= BasePeriod.Day });

				for (int i = cashItems.Count - 1; i >= 0; itemX -= barWidth, i--)
				{
					ChartCashItemSeriesCacheScreenData cashItem = cashItems[i];

					VolumeAnalysisData vad = cashItem.volumeAnalysisData;
					IHistoryItem curHistoryItem = cashItem.HistoryItem;
					IHistoryItem nextHistoryItem;
					VolumeAnalysisData nextVad;

					// Since i never exceeds Count - 1, the deciding test is i > 0: the item at
					// index 0 gets no neighbour, so its DeltaChange and OIChange come out NaN.
					if ((i - 1 <= cashItems.Count - 1) && (i > 0))
					{
						nextHistoryItem = cashItems[i - 1].HistoryItem;
						nextVad = cashItems[i - 1].volumeAnalysisData;
					}
					else
					{
						nextHistoryItem = null;
						nextVad = null;
					}
					RectangleF itemRect = new RectangleF(itemX, 0, barWidth, heightFieldsArea);

					// An item is skipped when neither its start nor its end time lies in a
					// session; continue still runs the loop step, so itemX moves on and the slot
					// stays blank.
					if (isSessionMode && chart?.Model?.SessionsContainer != null)
					{
						if (!(chart?.Model?.SessionsContainer?.ContainsDate(cashItems[i].Time) ?? false)
						    && !(chart?.Model?.SessionsContainer?.ContainsDate(cashItems[i].TimeRight) ?? false))
						{
							continue;
						}
					}

					for (int j = 0; j < visibleColumns.Length; j++)
					{
						BarStatisticField barField = visibleColumns[j].MainText;
						ChartBarStatisticRendererColumnSettings barCustomization = visibleColumns[j].Settings;
						itemRect.Y = rect.Top + (j * heightFieldsArea);
						// Items with no volume analysis data get neither fill nor text, but the
						// grid rectangle below is still drawn.
						if (vad != null)
						{
							(SolidBrush ColoredBrush, string StringValue) obj = GetValue(barField, curHistoryItem, nextHistoryItem, vad, nextVad, barCustomization, gr, itemRect.Width, minMaxFields, showCellText);
							// A tint from GetValue takes precedence; the default cell brush is
							// used only when there is no tint and DefaultCellColor has some alpha.
							if (obj.ColoredBrush != null)
							{
								gr.FillRectangle(obj.ColoredBrush, itemRect.X, itemRect.Y, itemRect.Width, itemRect.Height);
							}
							else if (useDefaultCellColor)
							{
								gr.FillRectangle(defaultCellBrush, itemRect.X, itemRect.Y, itemRect.Width, itemRect.Height);
							}

							if (showCellText)
							{
								// draw string to screen.
								gr.DrawString(obj.StringValue, Font, fontBrush, itemRect, cellStringFormat);
							}
						}

						if (window.XScale > 4d)
						{
							gr.DrawRectangle(gridPen, itemRect.X, itemRect.Y, itemRect.Width, itemRect.Height);
						}
					}
				}
			}
			catch (Exception ex)
			{
				// Any exception ends the cell loop and is logged; finally removes the clip, and
				// the headers below are still drawn.
				Core.Instance.Loggers.Log(ex);
			}
			finally
			{
				gr.ResetClip();
			}

			DrawTableHeaders(gr, rect, advParams1, heightFieldsArea);
		}

		/// <exclude />
		protected override bool IsHoverAvailable => base.IsHoverAvailable && !(chart.Model.Aggregation is HistoryAggregationVolume);

		private Dictionary<BarStatisticField, MinMax> GetMinMaxFields(ChartCashItemSeriesCacheScreenDataStorage cashDataItems)
		{
			// Builds a min/max per row across on-screen items that have volume analysis data; rows
			// with no entry here are never tinted by GetValue.
			var mmVal = new Dictionary<BarStatisticField, MinMax>();

			var columns = VisibleColumns;
			for (int i = 0; i < cashDataItems.Count; i++)
			{
				ChartCashItemSeriesCacheScreenData cashDataItem = cashDataItems[i];
				if (cashDataItem.volumeAnalysisData != null)
				{
					// The volume profile is built lazily, at most once per item, and only if a
					// visible row needs it.
					VolumeProfileData vpd = null;
					FindMaximum valueArea = default;
					for (int j = 0; j < columns.Length; j++)
					{
						BarStatisticField barField = columns[j].MainText;
						double value;
						if (VolumeAnalysisResultConverter(barField, out VolumeAnalysisField field))
						{
							value = cashDataItem.volumeAnalysisData.Total.GetValue(field);
						}
						else
						{
							if (vpd == null)
							{
								vpd = VolumeProfileData.Construct(cashDataItem.volumeAnalysisData,
									field: VolumeAnalysisField.Volume,
									totalOnly: true,
									double.MaxValue,
									double.MinValue);
								// 70 is the value-area share in percent, the same figure the
								// static GetValue uses.
								valueArea = vpd.FindMaximum(70d);
							}
							// Only VPOC, VVAH and VVAL get ranges among unmapped rows; price,
							// change, per-second and duration rows hit continue and so are never
							// tinted.
							switch (barField)
							{
								case BarStatisticField.VPOC:
									value = vpd.MaxItem;
									break;
								case BarStatisticField.VVAH:
									// An index past the end of the profile leaves this item out of
									// the row's range.
									if (valueArea.TopPriceIndex >= vpd.DataItems.Count)
									{
										continue;
									}
									value = vpd.DataItems[valueArea.TopPriceIndex].Item.GetValue(VolumeAnalysisField.Volume);
									break;
								case BarStatisticField.VVAL:
									if (valueArea.BottomPriceIndex >= vpd.DataItems.Count)
									{
										continue;
									}
									value = vpd.DataItems[valueArea.BottomPriceIndex].Item.GetValue(VolumeAnalysisField.Volume);
									break;
								default:
									continue;
							}
						}

						// The first item seen for a row sets both bounds to its value.
						if (!mmVal.TryGetValue(barField, out MinMax minMax))
						{
							mmVal[barField] = new MinMax
							{
								Min = value,
								Max = value
							};
						}
						else
						{
							minMax.Min = Math.Min(minMax.Min, value);
							minMax.Max = Math.Max(minMax.Max, value);
						}
					}
				}
			}
			return mmVal;
		}

		/// <exclude />
		public override bool StoreSettingsManually => true;

		/// <exclude />
		public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
		{
			// The custom menu appears only for non-left clicks on a visible table inside
			// lastRectForCallingContextMenu; every other case falls back to the base menu.
			if (e.Button == NativeMouseButtons.Left)
			{
				return base.GetContextMenu(e, chart);
			}

			if (!Visible)
			{
				return base.GetContextMenu(e, chart);
			}

			if (!lastRectForCallingContextMenu.Contains(e.Location))
			{
				return base.GetContextMenu(e, chart);
			}

			// Holds a settings entry, a separator and one visibility command per row, in the
			// dictionary's current order.
			NativeContextMenu result = new NativeContextMenu([]);
			NativeMenuItem generalSettings = new NativeMenuItem
			{
				Text = lang.ColumnsSettings,
				Enabled = true,
				Visible = true,
				Action = OpenGeneralSettings
			};
			result.Items.Add(generalSettings);

			result.Items.Add(new NativeMenuSeparator());

			foreach (KeyValuePair<BarStatisticField, ChartBarStatisticRendererColumnSettings> columnSettings in ColumnsSettings)
			{
				result.Items.Add(
					new SetBarStatisticsColumnVisibilityChartCommand(this, columnSettings.Key).ToNativeMenuItem(
						this.chart.CommandProcessor
					));
			}
			return result;
		}

		private SolidBrush GetCachedBrush(Color color)
		{
			// Cached brushes hold colours blended against the old DefaultCellColor, so they must
			// all be rebuilt when it changes.
			if (cachedAgainst != DefaultCellColor)
			{
				solidBrushCache.Clear();
				cachedAgainst = DefaultCellColor;
			}

			// Equal highlight colours reuse one brush across cells and frames, e.g. every cell
			// whose alpha rounds to 95 on the same colour.
			int key = color.ToArgb(); // 32-bit packed ARGB

			if (!solidBrushCache.TryGetValue(key, out SolidBrush brush))
			{
				brush = new SolidBrush(BlendColors(color, DefaultCellColor));
				solidBrushCache[key] = brush;
			}

			return brush;
		}

		private string TryGetSmallText(object value, VolumeAnalysisField field, Graphics gr, float width)
		{
			// The value must be a boxed double; the unboxing cast throws for any other type.
			string smallText = VolumeProfileUtils.GetStringValue((double)value, field, chart.Model.Symbol, chart.FormattedValueProvider);
			if (gr.MeasureString(smallText, Font).Width <= width)
			{
				return smallText;
			}

			// When the formatted number is wider than the cell, the placeholder text is returned
			// instead.
			return ChartBarStatisticRendererHelp.CalculationOnProcessingText;
		}

		private (SolidBrush ColoredBrush, string StringValue) GetValue(BarStatisticField barField, IHistoryItem historyItem, IHistoryItem nextHistoryItem, VolumeAnalysisData volumeAnalysisData, VolumeAnalysisData nextVolumeAnalysisData, ChartBarStatisticRendererColumnSettings barCustomization, Graphics gr, float width, Dictionary<BarStatisticField, MinMax> minMaxFieldDico, bool useText)
		{
			(SolidBrush ColoredBrush, string StringValue) result = default;

			(double Value, string StringValue) r = GetValue(barField,
				historyItem,
				nextHistoryItem,
				volumeAnalysisData,
				nextVolumeAnalysisData,
				chart.Model.Symbol, out VolumeAnalysisField field);

			// The static overload supplies preformatted text for price and duration rows; for
			// other rows the number is formatted here with the width fallback.
			double current = r.Value;
			result.StringValue = r.StringValue;

			if (string.IsNullOrEmpty(result.StringValue))
			{
				result.StringValue = TryGetSmallText(current, field, gr, width);
			}

			// Rows that GetMinMaxFields left out, and rows whose on-screen values are all equal,
			// get no tint.
			if (minMaxFieldDico.TryGetValue(barField, out MinMax minMax))
			{
				double min = minMax.Min;
				double max = minMax.Max;
				if (max != min)
				{
					Color highlightColor = Color.Empty;
					// Plain mode scales across the whole range: with min 100, max 500, current 400
					// and alpha 127 the tint alpha is 127 × 0.75 = 95.25, rounded to 95.
					if (!barCustomization.UseNegativeHightLight)
					{
						highlightColor = barCustomization.PositiveHighlightColor;
					}
					else if (current > 0d)
					{
						// A positive value is measured from zero: with max 300 and current 150 the
						// fraction is 0.5, whatever the row minimum is.
						min = 0d;
						highlightColor = barCustomization.PositiveHighlightColor;
					}
					else if (current < 0d)
					{
						// A negative value is measured from min to zero with the fraction
						// inverted, so larger magnitudes tint more: min -200, current -150 gives 1
						// - 0.25 = 0.75 of the alpha.
						max = 0d;
						highlightColor = barCustomization.NegativeHighlightColor;
					}

					// When current is exactly 0 with negative highlighting, highlightColor stays
					// empty, so the alpha works out to 0 and no brush is made.
					if (max != min)
					{
						int alpha = current >= 0d
							? (int)Math.Round(highlightColor.A * ((current - min) / (max - min)), 0)
							: (int)Math.Round(highlightColor.A * (1d - ((current - min) / (max - min))), 0);

						// Keeps alpha within 0..255, the range Color.FromArgb accepts.
						if (alpha > 255)
						{
							alpha = 255;
						}
						else if (alpha < 0)
						{
							alpha = 0;
						}

						if (alpha > 0)
						{
							result.ColoredBrush = GetCachedBrush(Color.FromArgb(alpha, highlightColor));
						}
					}
				}
			}

			return result;
		}

		/// <exclude />
		public static (double Value, string StringValue) GetValue(BarStatisticField barField, IHistoryItem historyItem, IHistoryItem nextHistoryItem, VolumeAnalysisData volumeAnalysisData, VolumeAnalysisData nextVolumeAnalysisData, Symbol symbol, out VolumeAnalysisField field)
		{
			// Returns NaN, or 0 with only text set, when a value cannot be computed; stringValue
			// stays null unless a price or duration string is made.
			double current = 0;
			string stringValue = null;

			// Name-matched rows read the bar totals directly, except OpenInterest, which comes
			// from the history item; every other row takes one of the explicit branches below.
			if (!VolumeAnalysisResultConverter(barField, out field))
			{
				// The field chosen here drives formatting and profile construction; an unmatched
				// field that is not listed makes this switch expression throw.
				field = barField switch
				{
					BarStatisticField.VPOC => VolumeAnalysisField.Volume,
					BarStatisticField.VVAH => VolumeAnalysisField.Volume,
					BarStatisticField.VVAL => VolumeAnalysisField.Volume,
					BarStatisticField.VPOCPrice => VolumeAnalysisField.Volume,
					BarStatisticField.VVAHPrice => VolumeAnalysisField.Volume,
					BarStatisticField.VVALPrice => VolumeAnalysisField.Volume,
					BarStatisticField.DeltaChange => VolumeAnalysisField.Delta,
					BarStatisticField.OIChange => VolumeAnalysisField.OpenInterest,
					BarStatisticField.VolumeSec => VolumeAnalysisField.Volume,
					BarStatisticField.BarDuration => VolumeAnalysisField.Volume
				};

				// VPOC returns the profile's maximum item value; VPOCPrice returns the price of
				// that level, or NaN when MaxItemIndex is out of range.
				if (barField == BarStatisticField.VPOC || barField == BarStatisticField.VPOCPrice)
				{
					VolumeProfileData volumeProfileData = VolumeProfileData.Construct(volumeAnalysisData,
						field: field,
						totalOnly: true,
						double.MaxValue,
						double.MinValue);

					if (barField == BarStatisticField.VPOC)
					{
						current = volumeProfileData.MaxItem;
					}
					else
					{
						if (volumeProfileData.DataItems.Count <= volumeProfileData.MaxItemIndex || volumeProfileData.MaxItemIndex < 0)
						{
							current = double.NaN;
						}
						else
						{
							double priceValVPOC = volumeProfileData.DataItems[volumeProfileData.MaxItemIndex].Price;
							current = priceValVPOC;
							stringValue = symbol.FormatPrice(priceValVPOC);
						}
					}
				}
				else if (barField == BarStatisticField.VVAH || barField == BarStatisticField.VVAL || barField == BarStatisticField.VVAHPrice || barField == BarStatisticField.VVALPrice)
				{
					VolumeProfileData volumeProfileData = VolumeProfileData.Construct(volumeAnalysisData,
						field: field,
						totalOnly: true,
						double.MaxValue,
						double.MinValue);

					// Uses the 70% value area; any top or bottom index outside the profile makes
					// all four value-area rows NaN.
					FindMaximum fmV = volumeProfileData.FindMaximum(70d);

					if (volumeProfileData.DataItems.Count <= fmV.TopPriceIndex ||
					    volumeProfileData.DataItems.Count <= fmV.BottomPriceIndex ||
					    fmV.TopPriceIndex < 0 || fmV.BottomPriceIndex < 0)
					{
						current = double.NaN;
					}
					else if (barField == BarStatisticField.VVAH)
					{
						current = volumeProfileData.DataItems[fmV.TopPriceIndex].Item.GetValue(field);
					}
					else if (barField == BarStatisticField.VVAL)
					{
						current = volumeProfileData.DataItems[fmV.BottomPriceIndex].Item.GetValue(field);
					}
					else if (barField == BarStatisticField.VVAHPrice)
					{
						double priceValVAH = volumeProfileData.DataItems[fmV.TopPriceIndex].Price;
						current = priceValVAH;
						stringValue = symbol.FormatPrice(priceValVAH);
					}
					else
					{
						double priceValVAL = volumeProfileData.DataItems[fmV.BottomPriceIndex].Price;
						current = priceValVAL;
						stringValue = symbol.FormatPrice(priceValVAL);
					}
				}
				else if (barField == BarStatisticField.DeltaChange)
				{
					// Delta difference from the item at the previous index, e.g. 1200 - 800 = 400;
					// NaN when there is no such item.
					current = nextVolumeAnalysisData == null
						? double.NaN
						: volumeAnalysisData.Total.Delta - nextVolumeAnalysisData.Total.Delta;

				}
				else if (barField == BarStatisticField.OIChange)
				{
					// Open interest difference between the history item and the one at the
					// previous index; NaN when there is none.
					current = nextHistoryItem == null
						? double.NaN
						: historyItem[PriceType.OpenInterest] - nextHistoryItem[PriceType.OpenInterest];
				}
				else if (barField == BarStatisticField.VolumeSec || barField == BarStatisticField.BarDuration)
				{
					// The right edge is clamped to the current time, so an unfinished bar counts
					// only elapsed time: a bar that started 20 s ago with volume 600 gives about
					// 30 per second.
					long unixTime = Math.Min(historyItem.TicksRight, Core.Instance.TimeUtils.DateTimeUtcNow.Ticks) - historyItem.TicksLeft + 1;//+1 it's for converting to dt format problem of the inclusive end of day

					if (barField == BarStatisticField.VolumeSec)
					{
						current = (volumeAnalysisData.Total.Volume / TimeSpan.FromTicks(unixTime).TotalSeconds);
					}
					else
					{
						// Duration is returned only as text; the numeric value stays 0.
						stringValue = new TimeSpan(unixTime).ToString(ChartBarStatisticRendererHelp.BarDurationFormatStr());
					}
				}
			}
			else
			{
				// Open interest is read from the bar's history item rather than from the volume
				// analysis totals.
				if (field is VolumeAnalysisField.OpenInterest)
				{
					current = historyItem[PriceType.OpenInterest];
				}
				else
				{
					current = volumeAnalysisData.Total.GetValue(field);
				}
			}

			return (current, stringValue);
		}

		/// <summary>
		/// Sets the positive and negative highlight colours of every row whose field belongs to the
		/// given volume-profile source; with no bearish colour the negative colour becomes empty.
		/// </summary>
		private void SetFilltColorless(VolumeProfileSource volumeProfileSource, Color volumeClr, Color? bearishClr = null)
		{
			if (ColumnsSettings == null)
			{
				return;
			}
			foreach (KeyValuePair<BarStatisticField, ChartBarStatisticRendererColumnSettings> columnSettings in ColumnsSettings)
			{
				// Price, duration and per-second rows are excluded, so colour changes never reach
				// them.
				if (columnSettings.Key == BarStatisticField.VPOCPrice
				    || columnSettings.Key == BarStatisticField.VVAHPrice
				    || columnSettings.Key == BarStatisticField.VVALPrice
				    || columnSettings.Key == BarStatisticField.BarDuration
				    || columnSettings.Key == BarStatisticField.VolumeSec)
				{
					continue;
				}

				// A failed lookup leaves the default enum value in field, so unmatched rows other
				// than those listed below are grouped with whatever source that default maps to.
				if (!VolumeAnalysisResultConverter(columnSettings.Key, out VolumeAnalysisField field))
				{
					switch (columnSettings.Key)
					{
						case BarStatisticField.VPOC:
						case BarStatisticField.VVAH:
						case BarStatisticField.VVAL:
							field = VolumeAnalysisField.Volume;
							break;

						// Both change rows are grouped with Delta for colouring, although the
						// static GetValue formats OIChange as open interest.
						case BarStatisticField.DeltaChange:
						case BarStatisticField.OIChange:
							field = VolumeAnalysisField.Delta;
							break;
					}
				}

				VolumeProfileSource candidate = VolumeProfileUtils.GetVolumeProfileSource(field);

				if (volumeProfileSource == candidate)
				{
					columnSettings.Value.PositiveHighlightColor = volumeClr;
					columnSettings.Value.NegativeHighlightColor = bearishClr ?? Color.Empty;
				}
			}
		}

		/// <exclude />
		public override void ThemeChanged(bool applyToTable)
		{
			base.ThemeChanged(applyToTable);

			// A theme change replaces any user-picked colours with theme colours at alpha 127 and
			// reapplies them to the rows.
			firstColor = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.AccentColor);
			secondColor = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.WarningColor);
			totalColor = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.SuccessColor);
			totalNegativeColor = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.DangerColor);

			SetFilltColorless(VolumeProfileSource.first, firstColor);
			SetFilltColorless(VolumeProfileSource.second, secondColor);
			SetFilltColorless(VolumeProfileSource.firstSecond, totalColor, totalNegativeColor);
		}

		/// <exclude />
		public override void Localize()
		{
			// Falls back to plain volume labels when the chart has no symbol, and stores the type
			// used so Draw can detect a change.
			SymbolVolumeType volumeType = SymbolVolumeType.Volume;
			if (chart.Model.Symbol != null)
			{
				volumeType = chart.Model.Symbol.VolumeType;
			}

			foreach (KeyValuePair<BarStatisticField, ChartBarStatisticRendererColumnSettings> value in ColumnsSettings)
			{
				value.Value.Text = GetShortLocalizedField(value.Key, volumeType);
				value.Value.FullText = GetLocalizedField(value.Key, volumeType);
			}

			currentSymbolVolumeType = volumeType;
			base.Localize();
		}

		/// <exclude />
		// ReSharper disable once UnusedMember.Global
		internal override string GetToolTip(ChartMouseNativeEventArgs e)
		{
			return base.GetToolTip(e);
		}

		/// <exclude />
		public Color BlendColors(Color main, Color backdrop)
		{
			// Composites main over backdrop; e.g. red at alpha 128 over opaque blue gives alpha
			// 255, red 128, blue 127.
			if ((main.A == 255) || (backdrop.A == 0))
			{
				return main; // fast exit
			}

			// 0..1
			float alphaMain = main.A / 255f;
			float alphaBack = (backdrop.A / 255f) * (1 - alphaMain);
			float alphaResult = alphaMain + alphaBack;

			if (alphaResult <= 0f)
			{
				return Color.Empty; // fully transparent
			}

			return Color.FromArgb(
				alpha: (int)MathF.Round(alphaResult * 255f),
				red: (int)MathF.Round(((main.R * alphaMain) + (backdrop.R * alphaBack)) / alphaResult),
				green: (int)MathF.Round(((main.G * alphaMain) + (backdrop.G * alphaBack)) / alphaResult),
				blue: (int)MathF.Round(((main.B * alphaMain) + (backdrop.B * alphaBack)) / alphaResult)
			);
		}

		#region SettingsProperties

		/// <inheritdoc />
		public override IList<SettingItem> Settings
		{
			get
			{
				// Extends the base items with colour, font and alignment entries, a row-visibility
				// list and a collapsed sort-index group.
				IList<SettingItem> valueDic = base.Settings;
				SettingItemBooleanSwitcher mainTextSet = valueDic.GetItemByName(lang.MainText) as SettingItemBooleanSwitcher;
				if (mainTextSet != null)
				{
					mainTextSet.Text = string.Format(lang.MainTextTemplate, loc._(lang.TimeStatistics));
				}

				SettingItemSeparatorGroup colectionGroup = new SettingItemSeparatorGroup(string.Empty, 10);

				valueDic.Add(new SettingItemColor(lang.FirstColor, firstColor)
				{
					Text = string.Format(loc._(lang.PickVolumeProfileColorTemplate), VolumeProfileUtils.GetLocalized(VolumeAnalysisField.Volume, SymbolVolumeType)),
					ColorText = loc._(lang.BackColor),
					SeparatorGroup = colectionGroup
				});
				valueDic.Add(new SettingItemColor(lang.SecondColor, secondColor)
				{
					Text = string.Format(loc._(lang.PickVolumeProfileColorTemplate), VolumeProfileUtils.GetLocalized(VolumeAnalysisField.BuyVolume, SymbolVolumeType)),
					ColorText = loc._(lang.BackColor),
					SeparatorGroup = colectionGroup
				});
				valueDic.Add(new SettingItemPairColor(lang.TotalColor, new PairColor(totalColor, totalNegativeColor, lang.PositiveFactor, lang.NegativeFactor))
				{
					Text = loc._(lang.PickVolumeProfileColorAlpha),
					SeparatorGroup = colectionGroup
				});

				valueDic.Add(new SettingItemFont(lang.Font, Font)
				{
					Text = loc._(lang.Font),
					SeparatorGroup = colectionGroup
				});
				valueDic.Add(new SettingItemColor(lang.FontColor, FontColor)
				{
					Text = loc._(lang.FontColor),
					ColorText = loc._(lang.TextColor),
					SeparatorGroup = colectionGroup
				});
				valueDic.Add(new SettingItemPairColor(lang.HeadersColors, new PairColor(HeaderFontColor, HeaderBackColor, lang.TextColor, lang.BackColor))
				{
					Text = loc._(lang.HeadersColors),
					SeparatorGroup = colectionGroup
				});

				valueDic.Add(new SettingItemAlignment(lang.CellTextAlignment, CellTextAligment)
				{
					Text = loc._(lang.CellTextAlignment),
					SeparatorGroup = colectionGroup
				});

				SettingItemSeparatorGroup colectionVisibleGroup = new SettingItemSeparatorGroup(string.Empty, 20);

				// Each row becomes a boolean named after its enum value; the setter matches rows
				// back by that name.
				List<SettingItem> boolSetList = ColumnsSettings
					.Select(BarStatisticToSettingItem)
					.ToList();

				valueDic.Add(new SettingItemBooleanLocalized(lang.VisibleRows, boolSetList)
				{
					SeparatorGroup = colectionVisibleGroup
				});

				// Sort indexes are also keyed by enum name, so renaming an enum value breaks the
				// match with stored settings.
				List<SettingItem> indexSetList = ColumnsSettings
					.Select(columnSettings =>
						new SettingItemInteger(columnSettings.Key.ToString(), columnSettings.Value.SortIndex)
					).Cast<SettingItem>().ToList();


				valueDic.Add(new SettingItemGroup(lang.ReordeingColumns, indexSetList)
				{
					VisibilityMode = VisibilityMode.Collapsed
				});
				return valueDic;
			}
			set
			{
				// The base settings are applied first; each key below is optional and leaves its
				// value unchanged when absent.
				base.Settings = value;
				SettingsHolder valueDic = new SettingsHolder(value);
				if (valueDic.TryGetValue(lang.FirstColor, out SettingItem colorSet))
				{
					firstColor = colorSet.GetValue<Color>();
					SetFilltColorless(VolumeProfileSource.first, firstColor);
				}

				if (valueDic.TryGetValue(lang.SecondColor, out colorSet))
				{
					secondColor = colorSet.GetValue<Color>();
					SetFilltColorless(VolumeProfileSource.second, secondColor);
				}

				if (valueDic.TryGetValue(lang.TotalColor, out colorSet))
				{
					PairColor colorAlpha = colorSet.GetValue<PairColor>();
					totalColor = colorAlpha.Color1;
					totalNegativeColor = colorAlpha.Color2;
					SetFilltColorless(VolumeProfileSource.firstSecond, totalColor, totalNegativeColor);
				}

				if (valueDic.TryGetValue(lang.CellTextAlignment, out colorSet))
				{
					CellTextAligment = (NativeAlignment)colorSet.Value;
				}

				if (valueDic.TryGetValue(lang.VisibleRows, out colorSet))
				{
					// Rows missing from the stored list keep their current visibility.
					if (colorSet.Value is List<SettingItem> set1)
						foreach (KeyValuePair<BarStatisticField, ChartBarStatisticRendererColumnSettings> columnSettings in ColumnsSettings)
						{
							if (set1.GetItemByName(columnSettings.Key.ToString()) is SettingItemBoolean boolSet)
							{
								columnSettings.Value.Visible = (bool)boolSet.Value;
							}
						}
				}

				if (valueDic.TryGetValue(lang.ReordeingColumns, out colorSet))
				{
					if (colorSet.Value is List<SettingItem> set1)
					{
						foreach (KeyValuePair<BarStatisticField, ChartBarStatisticRendererColumnSettings> columnSettings in ColumnsSettings)
						{
							if (set1.GetItemByName(columnSettings.Key.ToString()) is SettingItemInteger indexSet)
							{
								columnSettings.Value.SortIndex = (int)indexSet.Value;
							}
						}
						// The dictionary is rebuilt in ascending SortIndex order; OrderBy is
						// stable, so rows with equal indexes keep their current relative order.
						ColumnsSettings = ColumnsSettings.OrderBy(ch => ch.Value.SortIndex).ToDictionary(ch => ch.Key, ch => ch.Value);
					}
				}

				if (valueDic.TryGetValue(lang.Font, out colorSet))
				{
					Font = colorSet.GetValue<Font>();
				}

				if (valueDic.TryGetValue(lang.FontColor, out colorSet))
				{
					FontColor = colorSet.GetValue<Color>();
				}

				if (valueDic.TryGetValue(lang.HeadersColors, out colorSet))
				{
					PairColor colorAlpha = colorSet.GetValue<PairColor>();
					HeaderFontColor = colorAlpha.Color1;
					HeaderBackColor = colorAlpha.Color2;
				}
			}
		}

		private static readonly FrozenDictionary<BarStatisticField, VolumeAnalysisField> VolumeAnalysisResultConverter2Dico
			= EnumConverter<BarStatisticField, VolumeAnalysisField>();

		private static readonly FrozenDictionary<VolumeAnalysisField, BarStatisticField> VolumeAnalysisResultConverterDico
			= EnumConverter<VolumeAnalysisField, BarStatisticField>();

		/// <summary>
		/// Pairs each value of TIn with the TOut value of the same name via Enum.TryParse; names
		/// with no counterpart are left out, so lookups for them fail.
		/// </summary>
		private static FrozenDictionary<TIn, TOut> EnumConverter<TIn, TOut>()
			where TIn : struct, Enum
			where TOut : struct, Enum
		{
			Dictionary<TIn, TOut> dico = [];
			foreach (TIn value in Enum.GetValues<TIn>())
			{
				if (Enum.TryParse(value.ToString(), out TOut b))
				{
					dico[value] = b;
				}
			}

			return dico.ToFrozenDictionary();
		}

		private static bool VolumeAnalysisResultConverter(BarStatisticField a, out VolumeAnalysisField b)
		{
			return VolumeAnalysisResultConverter2Dico.TryGetValue(a, out b);
		}

		private static bool VolumeAnalysisResultConverter(VolumeAnalysisField a, out BarStatisticField b)
		{
			return VolumeAnalysisResultConverterDico.TryGetValue(a, out b);
		}

		/// <summary>
		/// Matched fields use the volume-profile short names, which depend on the volume type;
		/// unlisted fields get an empty string.
		/// </summary>
		public static string GetShortLocalizedField(BarStatisticField barField, SymbolVolumeType currentSymbolVolumeType)
		{
			if (VolumeAnalysisResultConverter(barField, out VolumeAnalysisField field))
				return VolumeProfileUtils.GetShortLocalized(field, currentSymbolVolumeType);

			return barField switch
			{
				BarStatisticField.VPOC => loc._(lang.VPOC),
				BarStatisticField.VVAH => loc._(lang.VVAH),
				BarStatisticField.VVAL => loc._(lang.VVAL),

				BarStatisticField.VPOCPrice => loc._(lang.VPOCPrice),
				BarStatisticField.VVAHPrice => loc._(lang.VVAHPrice),
				BarStatisticField.VVALPrice => loc._(lang.VVALPrice),

				BarStatisticField.VolumeSec => loc._(lang.VolumeSecShort),

				BarStatisticField.DeltaChange => loc._(lang.DeltaChangeShort),

				BarStatisticField.OIChange => loc._(lang.OIChangeShort),

				BarStatisticField.BarDuration => loc._(lang.BarDurationShort),

				_ => string.Empty
			};
		}

		/// <summary>
		/// Same matching as GetShortLocalizedField, but returns the full labels used in menus and
		/// settings.
		/// </summary>
		public static string GetLocalizedField(BarStatisticField barField, SymbolVolumeType currentSymbolVolumeType)
		{
			if (VolumeAnalysisResultConverter(barField, out VolumeAnalysisField field))
			{
				return VolumeProfileUtils.GetLocalized(field, currentSymbolVolumeType);
			}

			return barField switch
			{
				BarStatisticField.VPOC => loc._(lang.VPOC),
				BarStatisticField.VVAH => loc._(lang.VVAH),
				BarStatisticField.VVAL => loc._(lang.VVAL),

				BarStatisticField.VPOCPrice => loc._(lang.VPOCPrice),
				BarStatisticField.VVAHPrice => loc._(lang.VVAHPrice),
				BarStatisticField.VVALPrice => loc._(lang.VVALPrice),

				BarStatisticField.VolumeSec => loc._(lang.VolumeSec),
				BarStatisticField.DeltaChange => loc._(lang.DeltaChange),
				BarStatisticField.OIChange => loc._(lang.OpenInterestChange),
				BarStatisticField.BarDuration => loc._(lang.BarDuration),

				_ => string.Empty
			};
		}

		#endregion SettingsProperties

		/// <summary>
		/// The setting is named by the enum value so the Settings setter can find it again.
		/// </summary>
		private SettingItem BarStatisticToSettingItem(KeyValuePair<BarStatisticField, ChartBarStatisticRendererColumnSettings> x)
		{
			return new SettingItemBoolean(x.Key.ToString(), x.Value.Visible)
			{
				Text = GetLocalizedField(x.Key, SymbolVolumeType)
			};
		}

		/// <summary>
		/// Passes the row settings objects themselves, each with Id set to its enum name, plus
		/// ChangeItemPriority as the callback, so the list plugin edits them in place.
		/// </summary>
		private void OpenGeneralSettings(NativeMenuItem arg1)
		{
			PluginParameters parameters = new PluginParameters();
			parameters.Add(lang.Callback, new Action<IEnumerable<IVisualPriority>>(ChangeItemPriority));
			List<IVisualPriority> sortedItemList = new List<IVisualPriority>();
			foreach (KeyValuePair<BarStatisticField, ChartBarStatisticRendererColumnSettings> columnSettings in ColumnsSettings)
			{
				columnSettings.Value.Id = columnSettings.Key.ToString();
				sortedItemList.Add(columnSettings.Value);
			}

			parameters.Add(lang.Items, sortedItemList);
			parameters.Add(lang.ItemDisplayOption, 1);
			parameters.Add(lang.EnableFilter, true);
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = lang.UniversalVisualDataList,
				Marker = $"{lang.Click}{chart.ID}",
				Parameters = parameters
			});
		}

		private void ChangeItemPriority(IEnumerable<IVisualPriority> obj)
		{
			foreach (IVisualPriority visualPriority in obj)
			{
				// Enum.Parse throws for an Id that is not a BarStatisticField name, and the cast
				// below throws unless the plugin returns the same settings type.
				BarStatisticField field = (BarStatisticField)Enum.Parse(typeof(BarStatisticField), visualPriority.Id);
				ColumnsSettings[field] = (ChartBarStatisticRendererColumnSettings)visualPriority;
			}

			// Reorders rows by their possibly edited SortIndex; ties keep their current relative
			// order.
			ColumnsSettings = ColumnsSettings.OrderBy(ch => ch.Value.SortIndex).ToDictionary(ch => ch.Key, ch => ch.Value);
		}

		/// <exclude />
		internal override void OnVisibleChange(bool visibility)
		{
			// Visibility changes go through the chart's command processor rather than being
			// applied here directly.
			chart.CommandProcessor.ExecuteCommand(new SetTimeStatisticsVisibilityChartCommand(chart, visibility));
		}

		#endregion Methods
	}
}
