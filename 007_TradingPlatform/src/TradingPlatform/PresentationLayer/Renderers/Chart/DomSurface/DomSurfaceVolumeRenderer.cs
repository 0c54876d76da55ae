/*
 * Draws volume bars along the bottom of the depth-of-market surface chart, split into buy and sell
 * volume. The chosen mode shows them as a delta, a stacked bar, an overlay or a mirrored pair.
 * Draw makes two passes over the visible screen items. The first pass finds per-group maxima used
 * for scaling, and the second walks right to left and draws one bar per group. Groups are single
 * items unless columns are one pixel wide or less, in which case BarWidth consecutive base
 * intervals are merged. The Settings getter and setter expose and restore mode, height percentage,
 * width and colours by the same names.
 */
using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
	public class DomSurfaceVolumeRenderer : ChartBaseRenderer
	{
		private DomSurfaceVolumeRendererVolumeDrawMode volumeDrawMode;
		/// <summary>
		/// Percentage (0 to 100) of the client height that the tallest bar may reach.
		/// </summary>
		internal int BarHeightPMax;
		private readonly ColorResource BarsColorUp;
		private readonly ColorResource BarsColorDown;
		/// <summary>
		/// When columns are at most one pixel wide, this is the number of base intervals merged
		/// into one bar, and it also sets the bar's pixel width.
		/// </summary>
		private int BarWidth;

		public DomSurfaceVolumeRendererVolumeDrawMode VolumeDrawMode { get => volumeDrawMode; set => volumeDrawMode = value; }

		public override bool StoreSettingsManually => true;

		public override System.Collections.Generic.IList<SettingItem> Settings
		{
			get
			{
				var settings = base.Settings;
				var enableRule = new SettingItemRelationEnability(nameof(Visible), new object[] { true });

				var _VolumeDrawMode_list = new System.Collections.Generic.List<SelectItem>{
					new SelectItem("Delta", (int)DomSurfaceVolumeRendererVolumeDrawMode.Delta),
					new SelectItem("Combined", (int)DomSurfaceVolumeRendererVolumeDrawMode.Combined),
					new SelectItem("Overlay", (int)DomSurfaceVolumeRendererVolumeDrawMode.Overlay),
					new SelectItem("Mirror", (int)DomSurfaceVolumeRendererVolumeDrawMode.Mirror)};

				settings.Add(new SettingItemBoolean(nameof(Visible), Visible) { SortIndex = 0, Text = "Visible".Localized(Resources.General) });
				settings.Add(new SettingItemSelectorLocalized(nameof(VolumeDrawMode), _VolumeDrawMode_list.GetItemByValue<int>((int)VolumeDrawMode), _VolumeDrawMode_list) { Text = "VolumeDrawMode".Localized(Resources.General), SortIndex = 3, Relation = enableRule });
				settings.Add(new SettingItemInteger(nameof(BarHeightPMax), BarHeightPMax) { SortIndex = 5, Maximum = 100, Minimum = 0, Text = "BarUpMaxHeightPercentage".Localized(Resources.General), Relation = enableRule });
				settings.Add(new SettingItemInteger(nameof(BarWidth), BarWidth) { SortIndex = 6, Maximum = 20, Minimum = 1, Text = "BarWidth".Localized(Resources.General), Relation = enableRule });
				settings.Add(new SettingItemColor(nameof(BarsColorUp), BarsColorUp.Color, 10) { Text = "BarsColorUp".Localized(Resources.General), Relation = enableRule });
				settings.Add(new SettingItemColor(nameof(BarsColorDown), BarsColorDown.Color, 11) { Text = "BarsColorDown".Localized(Resources.General), Relation = enableRule });

				return settings;
			}
			// Each value falls back to the current one when the incoming list lacks that name.
			set
			{
				base.Settings = value;
				Visible = value.GetValueOrDefault(Visible, nameof(Visible));
				BarHeightPMax = value.GetValueOrDefault(BarHeightPMax, nameof(BarHeightPMax));
				BarWidth = value.GetValueOrDefault(BarWidth, nameof(BarWidth));
				VolumeDrawMode = (DomSurfaceVolumeRendererVolumeDrawMode)value.GetValueOrDefault((int)VolumeDrawMode, nameof(VolumeDrawMode));
				BarsColorUp.Color = value.GetValueOrDefault(BarsColorUp.Color, nameof(BarsColorUp));
				BarsColorDown.Color = value.GetValueOrDefault(BarsColorDown.Color, nameof(BarsColorDown));
			}
		}

		public DomSurfaceVolumeRenderer()
		{
			BarsColorUp = new ColorResource();
			BarsColorDown = new ColorResource();
			BarHeightPMax = 20;
			BarWidth = 5;
		}

		public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
		{
			if (!Visible)
				return;
			try
			{
				ChartRendererDrawingAdvancedParams chartRendererDrawingAdvancedParams = advParams as ChartRendererDrawingAdvancedParams;
				if (chartRendererDrawingAdvancedParams == null || chartRendererDrawingAdvancedParams.EvnorixChart == null)
					return;
				ChartCashItemSeriesCacheScreenDataStorage chartScreenData = chartRendererDrawingAdvancedParams.EvnorixChart.MainCashItemSeries.ChartScreenData;
				Rectangle clientRectangle = window.ClientRectangle;
				// Aggregation applies only when XScale is 1 or less. Wider columns always get one
				// bar per item.
				int currentAggregation = BarWidth;
				int x = (int)window.XScale;
				if (x > 1)
					currentAggregation = 1;
				// For example, XScale 5 gives a 4-pixel bar, which leaves a 1-pixel gap. XScale 2
				// would round to 1, so it is forced to 2. With XScale 1 and BarWidth 5 the bar is
				// 4 pixels wide.
				int __barWidth = Math.Max(1, (int)Math.Round(x * (double)currentAggregation - 1.0));
				if (x == 2)
					__barWidth = 2;
				// Running sums for the current group: total, buy and sell volume.
				double maxSize1 = 0.0, maxSize2 = 0.0, maxSize3 = 0.0;
				var prevIndex2 = -1;
				bool groupedModel = ((DomSurfaceHistoricalData)chartRendererDrawingAdvancedParams.EvnorixChart.MainCashItemSeries.CashItem.historicalData).IsAggregated;
				// Largest group total, buy sum, sell sum and buy-sell difference. Each is used as
				// a separate scale in the drawing pass.
				double maxSize = double.MinValue, maxSizePos = double.MinValue, maxSizeNeg = double.MinValue, maxSizeDiff = double.MinValue;
				bool reset;
				foreach (var v in chartScreenData)
				{
					var historyItem = v.HistoryItem as DomSurfaceHistoryItem;
					if (historyItem == null)
						continue;
					int newBaseIntervalIndex = v.BaseIntervalIndex / currentAggregation;
					// Without aggregation every item starts a new group. Otherwise a group ends
					// when the aggregated interval index changes. The group sums are folded into
					// the maxima before the item is added.
					reset = currentAggregation == 1 || newBaseIntervalIndex != prevIndex2 && prevIndex2 != -1;
					prevIndex2 = newBaseIntervalIndex;
					if (reset)
					{
						if (maxSize1 > maxSize)
							maxSize = maxSize1;
						if (maxSize2 > maxSizePos)
							maxSizePos = maxSize2;
						if (maxSize3 > maxSizeNeg)
							maxSizeNeg = maxSize3;
						if (Math.Abs(maxSize2 - maxSize3) > maxSizeDiff)
							maxSizeDiff = Math.Abs(maxSize2 - maxSize3);
						maxSize1 = 0.0;
						maxSize2 = 0.0;
						maxSize3 = 0.0;
					}
					maxSize1 += historyItem.LastSize;
					// Aggregated items carry separate buy and sell sizes. A plain item's whole
					// size counts as buy only when its aggressor is Buy, and as sell otherwise.
					if (groupedModel)
					{
						DomSurfaceAggregatedHistoryItem domSurfaceAggregatedHistoryItem = (DomSurfaceAggregatedHistoryItem)historyItem;
						maxSize2 += domSurfaceAggregatedHistoryItem.BuyLastSize;
						maxSize3 += domSurfaceAggregatedHistoryItem.SellLastSize;
					}
					else if (historyItem.Aggressor == AggressorFlag.Buy)
						maxSize2 += historyItem.LastSize;
					else
						maxSize3 += historyItem.LastSize;
				}
				// Folds the last group, which the loop leaves unfolded.
				if (maxSize1 > maxSize)
					maxSize = maxSize1;
				if (maxSize2 > maxSizePos)
					maxSizePos = maxSize2;
				if (maxSize3 > maxSizeNeg)
					maxSizeNeg = maxSize3;
				if (maxSize < 0.0)
					return;
				gr.SetClip(clientRectangle);
				// The client rectangle's bottom y, used as the baseline from which bars grow
				// upward.
				var plotAreaHeight = clientRectangle.Bottom;
				// For example, a 400-pixel height at 20 percent allows bars up to 80 pixels.
				float barMaxHeight = clientRectangle.Height * BarHeightPMax / (float)100;
				// xb is decremented before use, so the newest item's column starts at Right - XScale.
				var xb = clientRectangle.Right;
				maxSize1 = 0.0;
				maxSize2 = 0.0;
				maxSize3 = 0.0;
				prevIndex2 = -1;
				Rectangle r = new Rectangle();
				r.Width = __barWidth;
				// Second pass walks right to left. A group is drawn when the next group starts, at
				// the x of its own leftmost item; one extra step past the end draws the last group
				// walked.
				for (var i = chartScreenData.Count - 1; i >= -1; i--)
				{
					// The extra step at i = -1 reads item 0 only to reach the reset check, and i <
					// 0 always forces a reset.
					var v = chartScreenData[Math.Max(i, 0)];
					xb -= x;
					var historyItem = v.HistoryItem as DomSurfaceHistoryItem;
					if (historyItem == null && i >= 0)
						continue;
					var newBaseIntervalIndex = v.BaseIntervalIndex / currentAggregation;
					if (prevIndex2 != -1 && (i < 0 || currentAggregation == 1 || newBaseIntervalIndex != prevIndex2))
						reset = true;
					else
						reset = false;
					prevIndex2 = newBaseIntervalIndex;
					if (reset)
					{
						switch (VolumeDrawMode)
						{
							// For aggregated data, the height follows the absolute buy-sell
							// difference scaled against the largest difference. For example, buy
							// 30 and sell 10 against a maximum difference of 40 with 80 pixels
							// gives 40 pixels. The up colour is used when buy is at least sell.
							case DomSurfaceVolumeRendererVolumeDrawMode.Delta when groupedModel:
								var hpColored = (int)Math.Max(1.0, Math.Abs(maxSize2 - maxSize3) * barMaxHeight / maxSizeDiff);
								r.Height = hpColored;
								r.Y = plotAreaHeight - hpColored;
								if (__barWidth > 1)
									gr.FillRectangle(maxSize2 >= maxSize3 ? BarsColorUp.Brush : BarsColorDown.Brush, r);
								else
									gr.DrawLine(maxSize2 >= maxSize3 ? BarsColorUp.Pen : BarsColorDown.Pen, r.X, r.Top, r.X, r.Bottom);
								break;
							// Plain data in Delta mode falls through to Combined, a stacked bar
							// scaled by total volume.
							case DomSurfaceVolumeRendererVolumeDrawMode.Delta:
							case DomSurfaceVolumeRendererVolumeDrawMode.Combined:
								// A group with neither buy nor sell volume draws nothing.
								if (maxSize2 > 0.0 || maxSize3 > 0.0)
								{
									var hp = (int)Math.Max(1.0, maxSize1 * barMaxHeight / maxSize);
									var hp1 = plotAreaHeight - hp;
									var hp2 = plotAreaHeight;
									if (maxSize2 == 0.0)
									{
										r.Height = hp;
										r.Y = plotAreaHeight - hp;
										if (__barWidth > 1)
											gr.FillRectangle(BarsColorDown.Brush, r);
										else
											gr.DrawLine(BarsColorDown.Pen, r.X, r.Top, r.X, r.Bottom);
									}
									else if (maxSize3 == 0.0)
									{
										r.Height = hp;
										r.Y = plotAreaHeight - hp;
										if (__barWidth > 1)
											gr.FillRectangle(BarsColorUp.Brush, r);
										else
											gr.DrawLine(BarsColorUp.Pen, r.X, r.Top, r.X, r.Bottom);
									}
									else
									{
										// Splits the bar in proportion to buy and sell, with buy
										// on top. For example, bottom 500 and hp 60 give hp1 440.
										// With buy 30 and sell 10, hpBase is 485, giving a
										// 45-pixel up segment and a 15-pixel down segment.
										int hpBase = (int)Math.Round(hp1 + hp * maxSize2 / (maxSize2 + maxSize3));
										r.Height = hpBase - hp1;
										r.Y = plotAreaHeight - hp;
										if (__barWidth > 1)
											gr.FillRectangle(BarsColorUp.Brush, r);
										else
											gr.DrawLine(BarsColorUp.Pen, r.X, r.Top, r.X, r.Bottom);
										r.Height = hp2 - hpBase;
										r.Y = hpBase;
										if (__barWidth > 1)
											gr.FillRectangle(BarsColorDown.Brush, r);
										else
											gr.DrawLine(BarsColorDown.Pen, r.X, r.Top, r.X, r.Bottom);
									}
								}
								break;
							// Buy and sell are each scaled to their own maximum. The sell bar is
							// drawn first, and the buy bar is drawn over it in the up colour at
							// alpha 150 so the sell bar shows through.
							case DomSurfaceVolumeRendererVolumeDrawMode.Overlay:
								var hp1p = (int)Math.Max(1.0, maxSize2 * barMaxHeight / maxSizePos);
								var hp2p = (int)Math.Max(1.0, maxSize3 * barMaxHeight / maxSizeNeg);
								if (maxSize3 > 0.0)
								{
									r.Height = hp2p;
									r.Y = plotAreaHeight - hp2p;
									if (__barWidth > 1)
										gr.FillRectangle(BarsColorDown.Brush, r);
									else
										gr.DrawLine(BarsColorDown.Pen, r.X, r.Top, r.X, r.Bottom);
								}
								if (maxSize2 > 0.0)
								{
									r.Height = hp1p;
									r.Y = plotAreaHeight - hp1p;
									if (__barWidth > 1)
										gr.FillRectangle(new SolidBrush(Color.FromArgb(150, BarsColorUp.Color)), r);
									else
										gr.DrawLine(new Pen(Color.FromArgb(150, BarsColorUp.Color)), r.X, r.Top, r.X, r.Bottom);
								}
								break;
							case DomSurfaceVolumeRendererVolumeDrawMode.Mirror:
								// The mirror baseline sits half the maximum bar height above the
								// bottom. Buy grows up from it and sell grows down, each scaled to
								// half that height.
								var hymirroe = (int)(plotAreaHeight - barMaxHeight / 2.0);
								var hp1pm = (int)Math.Max(1.0, maxSize2 * barMaxHeight / 2.0 / maxSizePos);
								var hp2pm = (int)Math.Max(1.0, maxSize3 * barMaxHeight / 2.0 / maxSizeNeg);
								if (maxSize3 > 0.0)
								{
									r.Height = hp2pm;
									r.Y = hymirroe;
									if (__barWidth > 1)
										gr.FillRectangle(BarsColorDown.Brush, r);
									else
										gr.DrawLine(BarsColorDown.Pen, r.X, r.Top, r.X, r.Bottom);
								}
								if (maxSize2 > 0.0)
								{
									r.Height = hp1pm;
									r.Y = hymirroe - hp1pm;
									if (__barWidth > 1)
										gr.FillRectangle(BarsColorUp.Brush, r);
									else
										gr.DrawLine(BarsColorUp.Pen, r.X, r.Top, r.X, r.Bottom);
								}
								break;
							default:
								break;
						}
						maxSize1 = 0.0;
						maxSize2 = 0.0;
						maxSize3 = 0.0;
					}
					// The extra step only flushes the last group and adds nothing.
					if (i < 0)
						break;
					// The group's x is overwritten by each added item. Walking right to left, it
					// ends at the group's leftmost column.
					r.X = xb;
					maxSize1 += historyItem.LastSize;
					if (groupedModel)
					{
						DomSurfaceAggregatedHistoryItem domSurfaceAggregatedHistoryItem = (DomSurfaceAggregatedHistoryItem)historyItem;
						maxSize2 += domSurfaceAggregatedHistoryItem.BuyLastSize;
						maxSize3 += domSurfaceAggregatedHistoryItem.SellLastSize;
					}
					else if (historyItem.Aggressor == AggressorFlag.Buy)
						maxSize2 += historyItem.LastSize;
					else
						maxSize3 += historyItem.LastSize;
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		public override void ThemeChanged(bool applyToTable)
		{
			base.ThemeChanged(applyToTable);
			// Theme colours replace the bar colours only when layouts are being reset, so colours
			// restored from settings otherwise survive a theme switch.
			if (!Utils.ResetLayouts)
				return;
			BarsColorUp.Color = Application.Instance.Themes.SelectedTheme.BuyColor;
			BarsColorDown.Color = Application.Instance.Themes.SelectedTheme.SellColor;
		}
	}
}
