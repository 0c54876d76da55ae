/*
 * Computes, for each chart bar, a running sum of aggressor trade volume since the bar's highest
 * and lowest traded prices were last reached. It draws these sums as "CH" and "CL" labels above
 * the bar high and below the bar low. OnInit calls Reload, which starts a background task that
 * downloads tick history in chunks, assigns each trade to a bar by its time and feeds the per-bar
 * accumulators. Live trades that arrive meanwhile are queued and replayed once loading succeeds.
 * The shared state field gates all of this: painting happens only in LoadedSuccessfully, and
 * OnClear cancels the loader and unsubscribes from trades.
 */
namespace VolumeIndicators
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Linq;
	using System.Threading;
	using System.Threading.Tasks;

	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Utils;

	public sealed class IndicatorCOT : Indicator
	{
		/* EXAMPLE LABEL: CH: 4.2K, CL: -515K */
		private const string CH_LABEL_PREFIX = "CH";
		private const string CL_LABEL_PREFIX = "CL";

		/// <summary>
		/// Per-bar accumulators keyed by bar index counted from the oldest bar; filled by the
		/// loading task and by live trades, and read during painting.
		/// </summary>
		private readonly CommitmentOfTradersCache commitmentOfTradersCache;
		/// <summary>
		/// Live trades received while history is loading; they are drained in arrival order by the
		/// first trade handled after loading succeeds, before that trade itself.
		/// </summary>
		private readonly Queue<CotSourceItem> realtimeLasts;

		/// <summary>
		/// Written by the loading task and read by the trade handler, painting and ShortName, which
		/// run outside that task.
		/// </summary>
		private CommitmentOfTradersIndicatorState state;
		/// <summary>
		/// Percent of download steps finished, shown in ShortName while loading.
		/// </summary>
		private int loadingProgress;

		/// <summary>
		/// Recreated on each Reload; cancelling it stops both the wait for indicator data and the
		/// chunked history download.
		/// </summary>
		private CancellationTokenSource cts;

		private readonly StringFormat centerCenterSF;

		#region Public properties

		internal int LabelOffset { get; private set; }

		internal bool ShowZeroValues { get; private set; }

		#region Positive values

		internal Color PositiveColor
		{
			get => displayHighColor;
			// A new brush is created only when the color really changes; the constructor's first
			// call always creates one, because the field starts as Color.Empty.
			private set
			{
				if (!displayHighColor.Equals(value))
				{
					displayHighColor = value;

					var oldHighColor = this.highColorBrush;
					this.highColorBrush = new SolidBrush(value);
					oldHighColor?.Dispose();
				}
			}
		}
		private Color displayHighColor;
		private SolidBrush highColorBrush;

		#endregion Positive values

		#region Negative values

		internal Color NegativeColor
		{
			get => displayLowColor;
			private set
			{
				if (!displayLowColor.Equals(value))
				{
					displayLowColor = value;

					var oldLowColor = this.lowColorBrush;
					this.lowColorBrush = new SolidBrush(value);
					oldLowColor?.Dispose();
				}
			}
		}
		private Color displayLowColor;
		private SolidBrush lowColorBrush;

		#endregion Negative values

		#region Zero values

		internal Color ZeroColor
		{
			get => displayedZeroColor;
			private set
			{
				if (!displayedZeroColor.Equals(value))
				{
					displayedZeroColor = value;

					var oldZeroColor = this.zeroColorBrush;
					this.zeroColorBrush = new SolidBrush(value);
					oldZeroColor?.Dispose();
				}
			}
		}
		private Color displayedZeroColor;
		private SolidBrush zeroColorBrush;


		#endregion Zero values

		internal bool AbbreviateValues { get; private set; }

		/// <summary>
		/// While loading, the name shows progress, e.g. "COT High/Low (Loading 25%)".
		/// </summary>
		public override string ShortName => this.state == CommitmentOfTradersIndicatorState.Loading
				? $"{this.Name} (Loading {this.loadingProgress}%)" : this.Name;

		#endregion Public properties

		public IndicatorCOT() : base()
		{
			Name = "COT High/Low";

			this.realtimeLasts = new Queue<CotSourceItem>();
			this.commitmentOfTradersCache = new();
			// Set through the properties so the matching brushes are created.
			this.PositiveColor = Color.FromArgb(55, 219, 186);
			this.NegativeColor = Color.FromArgb(235, 96, 47);
			this.ZeroColor = Color.FromArgb(255, 186, 199, 215);

			// By default, labels sit two ticks away from the bar high and low.
			this.LabelOffset = 2;
			this.AbbreviateValues = false;

			// Centers each label on its rectangle and lets text extend past it instead of being
			// clipped.
			centerCenterSF = new StringFormat
			{
				Alignment = StringAlignment.Center,
				LineAlignment = StringAlignment.Center,
				Trimming = StringTrimming.EllipsisCharacter,
				FormatFlags = StringFormatFlags.NoClip
			};
		}

		/// <summary>
		/// Calls after indicator adding to the symbol
		/// </summary>
		protected override void OnInit()
		{
			// Reload switches to Loading only once its task runs, so the state starts at Ready.
			this.state = CommitmentOfTradersIndicatorState.Ready;
			this.Reload();
			// Trades that arrive before the task sets Loading meet the Ready state and are ignored
			// by Symbol_NewLast.
			if (this.Symbol is not null)
				this.Symbol.NewLast += Symbol_NewLast;
		}

		/// <summary>
		/// Calls after removing the indicator from the symbol
		/// </summary>
		protected override void OnClear()
		{
			// Stops the loader; the same token also goes to the task and to each history request.
			if (this.cts is not null)
			{
				this.cts.Cancel();
				this.cts.Dispose();
			}
			if (this.Symbol is not null)
				this.Symbol.NewLast -= Symbol_NewLast;
			// Drops all computed and queued data, so a later OnInit starts from empty.
			this.commitmentOfTradersCache?.Clear();
			this.realtimeLasts?.Clear();
		}
		public override void Dispose()
		{
			this.commitmentOfTradersCache?.Dispose();
			this.lowColorBrush?.Dispose();
			this.highColorBrush?.Dispose();
			this.realtimeLasts?.Clear();
			base.Dispose();
		}
		public override void OnPaintChart(PaintChartEventArgs args)
		{
			// Nothing is drawn until the full history has been processed, so a cancelled, empty or
			// failed load shows no labels.
			if (this.CurrentChart == null || this.Symbol == null || this.state != CommitmentOfTradersIndicatorState.LoadedSuccessfully)
				return;

			var currentWindow = this.CurrentChart.Windows[args.WindowIndex];
			var leftTime = currentWindow.CoordinatesConverter.GetTime(currentWindow.ClientRectangle.Left);
			// Visible bars are found from the times at the window's left and right edges.
			var startBarIndex = (int)currentWindow.CoordinatesConverter.GetBarIndex(leftTime);
			var rightTime = currentWindow.CoordinatesConverter.GetTime(currentWindow.ClientRectangle.Right);
			// If the newest bar starts past the right edge, the range ends at the bar under that
			// edge; otherwise it runs to the last bar.
			int endBarIndex = this.HistoricalData[0, SeekOriginHistory.End].TimeLeft > rightTime ?
				(int)currentWindow.CoordinatesConverter.GetBarIndex(rightTime) : this.HistoricalData.Count - 1;

			// draw texts:
			float dy = (float)(this.Symbol.TickSize * this.LabelOffset);
			// The offset dy above is in price units; for example, tick size 0.25 with offset 2
			// puts labels 0.5 above the high and below the low.
			var gr = args.Graphics;
			// Clipping is limited to the paint rectangle for the labels, and the previous clip is
			// restored after the loop.
			var oldRect = gr.ClipBounds;
			gr.SetClip(args.Rectangle);
			for (var barIndex = startBarIndex; barIndex <= endBarIndex; barIndex++)
			{
				if (barIndex >= this.HistoricalData.Count)
					break;

				// Bars without any counted trade have no cache entry and get no labels.
				if (this.commitmentOfTradersCache.TryGetItem(barIndex, out var cotBar))
				{
					var bar = this.HistoricalData[barIndex, SeekOriginHistory.Begin];
					// Font size follows bar width, so labels shrink as bars narrow.
					var font = FontsCache.GetFontByWidth(this.CurrentChart.BarsWidth);
					int textHeight = font.Height;
					// The rectangle spans the bar's width from its left time; DrawLabel changes
					// only its Y.
					var rectangle = new RectangleF((float)currentWindow.CoordinatesConverter.GetChartX(bar.TimeLeft), 0f, (float)this.CurrentChart.BarsWidth, textHeight);

					// draw high value:
					if (this.ShowZeroValues || cotBar.High != 0)
						this.DrawLabel(gr, currentWindow, font, ref rectangle, CH_LABEL_PREFIX, cotBar.High, bar[PriceType.High] + dy, textHeight);

					// draw low value:
					if (this.ShowZeroValues || cotBar.Low != 0)
						this.DrawLabel(gr, currentWindow, font, ref rectangle, CL_LABEL_PREFIX, cotBar.Low, bar[PriceType.Low] - dy, 0);
				}
			}
			gr.SetClip(oldRect);
		}

		/// <summary>
		/// priceYOffsetPx is subtracted from the price's screen Y. The high label passes the text
		/// height so its box ends at the price, and the low label passes 0 so its box starts there.
		/// </summary>
		private void DrawLabel(Graphics gr, TradingPlatform.BusinessLayer.Chart.IChartWindow window, Font font, ref RectangleF rectangle, string prefix, double value, double priceY, float priceYOffsetPx)
		{
			// The color comes from the sign of the value, not from which label is drawn.
			var brush = this.GetBrush(value);

			rectangle.Y = (float)window.CoordinatesConverter.GetChartY(priceY) - priceYOffsetPx;
			// The object cast gives the conditional a common type, so an unabbreviated value
			// prints with default double formatting.
			gr.DrawString(
				$"{prefix}: {(this.AbbreviateValues ? this.Symbol.FormatQuantity(value, false, true) : (object)value)}",
				font,
				brush,
				rectangle,
				this.centerCenterSF);
		}

		#region Settings

		public override IList<SettingItem> Settings
		{
			get
			{
				// Items are appended to the base settings in the same separator group as the first
				// base item, ordered by the sort indexes 10 to 50.
				IList<SettingItem> settings = base.Settings;
				var separator = settings.FirstOrDefault()?.SeparatorGroup;
				settings.Add(new SettingItemColor(nameof(PositiveColor), this.PositiveColor, 10) { Text = loc._("Positive values"), SeparatorGroup = separator });
				settings.Add(new SettingItemColor(nameof(NegativeColor), this.NegativeColor, 20) { Text = loc._("Negative values"), SeparatorGroup = separator });
				// The checkbox on this item carries ShowZeroValues; zero labels are drawn only
				// when it is checked.
				settings.Add(new SettingItemColor(nameof(ZeroColor), this.ZeroColor, 30) { WithCheckBox = true, Checked = this.ShowZeroValues, Text = loc._("Zero values"), SeparatorGroup = separator });
				settings.Add(new SettingItemBoolean(nameof(AbbreviateValues), this.AbbreviateValues, 40) { Text = loc._("Abbreviate values"), SeparatorGroup = separator });
				settings.Add(new SettingItemInteger(nameof(LabelOffset), this.LabelOffset, 50) { Text = loc._("Label offset, ticks"), SeparatorGroup = separator });
				return settings;
			}
			set
			{
				base.Settings = value;
				// Each value is applied only when its item exists and holds the expected type, so
				// a partial settings list leaves the other fields unchanged.
				var settings = new SettingsHolder(value);
				SettingItem setting;
				Color color;
				if (settings.TryGetValue(nameof(this.PositiveColor), out setting) && setting.Value is Color colorHigh)
				{
					color = colorHigh;
					PositiveColor = color;
				}

				if (settings.TryGetValue(nameof(this.NegativeColor), out setting) && setting.Value is Color colorLow)
				{
					color = colorLow;
					NegativeColor = color;
				}

				// Matched on the item type rather than the value type, because the checkbox state
				// lives on the item.
				if (settings.TryGetValue(nameof(this.ZeroColor), out setting) && setting is SettingItemColor colorZero)
				{
					this.ShowZeroValues = colorZero.Checked;
					this.ZeroColor = colorZero.GetValue<Color>();
				}

				if (settings.TryGetValue(nameof(this.AbbreviateValues), out setting) && setting.Value is bool isAbbreviate)
				{
					bool abbreviateValues = isAbbreviate;
					this.AbbreviateValues = abbreviateValues;
				}

				// There is no range check here; LabelOffset multiplies the tick size directly, so
				// 0 puts labels on the high and low.
				if (settings.TryGetValue(nameof(this.LabelOffset), out setting) && setting.Value is int labelOffset)
				{
					var valueInt = labelOffset;
					this.LabelOffset = valueInt;
				}
			}
		}

		#endregion
		#region Private functions

		/// <summary>
		/// Replaces the cancellation source and clears queued live trades, then runs the whole
		/// history pass on a background task. The pass ends in LoadedSuccessfully, Ready (cancelled
		/// or empty) or Error.
		/// </summary>
		private void Reload(bool isForceReload = false)
		{
			cts = new();
			var token = cts.Token;
			this.realtimeLasts.Clear();

			Task.Factory.StartNew(() =>
			{
				this.state = CommitmentOfTradersIndicatorState.Loading;
				this.loadingProgress = 0;

				// Polls every 100 ms until the indicator's own bar count matches the history bar
				// count, before any bar index is used.
				while (Count != this.HistoricalData.Count && !token.IsCancellationRequested)
				{
					Thread.Sleep(100);
				}
				// An empty history ends in Ready, which keeps painting off.
				if (token.IsCancellationRequested || this.HistoricalData.Count == 0)
				{
					this.state = CommitmentOfTradersIndicatorState.Ready;
					return;
				}

				// Walk state: the bar that receives trades and the start time of the next bar.
				// With only one bar, the next time is DateTime.MaxValue, so no advance occurs.
				int currentBarIndex = 0;
				var currentBarTime = this.HistoricalData[currentBarIndex, SeekOriginHistory.Begin].TimeLeft;
				int nextBarIndex = 1;
				var nextBarTime = nextBarIndex < this.HistoricalData.Count
					? this.HistoricalData[nextBarIndex, SeekOriginHistory.Begin].TimeLeft
					: DateTime.MaxValue;

				var historyAggregationTick = new HistoryAggregationTick(Symbol.HistoryType);

				// The span runs from the oldest bar's start to the newest bar's start plus one
				// aggregation period, split by the symbol's download step for tick history.
				var steps = new Interval<DateTime>(this.HistoricalData[0, SeekOriginHistory.Begin].TimeLeft,
						this.HistoricalData[0, SeekOriginHistory.End].TimeLeft.AddTicks(this.HistoricalData.Aggregation.GetPeriod.Ticks))
					.Split(Symbol.GetHistoryDownloadingStep(historyAggregationTick), false)
					.ToArray();

				try
				{
					for (var barIndex = 0; barIndex < steps.Length; barIndex++)
					{
						if (token.IsCancellationRequested)
						{
							this.state = CommitmentOfTradersIndicatorState.Ready;
							return;
						}
						// Each chunk is disposed at the end of its iteration.
						using var history = this.Symbol.GetHistory(
							new HistoryRequestParameters
							{
								Symbol = Symbol,
								FromTime = steps[barIndex].From,
								ToTime = steps[barIndex].To,
								Aggregation = historyAggregationTick,
								CancellationToken = token,
								ForceReload = isForceReload,
							});
						// Progress counts finished steps, so 4 steps report 0, 25, 50 and 75; the
						// percentage leaves the name once the state changes.
						this.loadingProgress = 100 * barIndex / steps.Length;
						if (token.IsCancellationRequested)
						{
							this.state = CommitmentOfTradersIndicatorState.Ready;
							return;
						}
						if (history.Count == 0)
							continue;

						for (var i = 0; i < history.Count; i++)
						{
							// Cancellation is checked every 1000 trades, and break leaves only
							// this per-trade loop.
							if (i % 1000 == 0 && token.IsCancellationRequested)
							{
								break;
							}

							var historyItem = history[i, SeekOriginHistory.Begin];

							//calculate current index bar
							while (!token.IsCancellationRequested && currentBarIndex < this.HistoricalData.Count - 1 && nextBarTime.Ticks <= historyItem.TicksLeft)
							{
								// Advances while the next bar has started by the trade's time.
								// With bars at 10:00, 10:05 and 10:10, a trade at 10:07 moves from
								// bar 0 to bar 1, and one at 10:12 moves to bar 2, the last.
								// Trades before bar 0 stay on bar 0. The walk only moves forward,
								// so trades land on the right bar only when they come in time
								// order.
								currentBarIndex = nextBarIndex;
								currentBarTime = nextBarTime;
								nextBarIndex++;
								// Past the last bar, nextBarTime keeps its old value, and the
								// currentBarIndex test in the loop condition stops further
								// advances.
								if (nextBarIndex >= this.HistoricalData.Count)
								{
									break;
								}
								nextBarTime = this.HistoricalData[nextBarIndex, SeekOriginHistory.Begin].TimeLeft;
							}

							// Only trades whose aggressor is Buy or Sell are counted.
							if (historyItem is HistoryItemLast lastItemHistory && TryConvert(lastItemHistory.AggressorFlag, out var direction))
							{
								this.commitmentOfTradersCache.Calculate(currentBarIndex, lastItemHistory.Price, lastItemHistory.Volume, direction);
							}
						}
					}
					this.state = CommitmentOfTradersIndicatorState.LoadedSuccessfully;
				}
				catch (TaskCanceledException)
				{
					// A cancelled download ends in Error, unlike the token checks above, which end
					// in Ready.
					this.state = CommitmentOfTradersIndicatorState.Error;
				}
				catch (Exception e)
				{
					Core.Instance.Loggers.Log(e, "IndicatorCOT:Reload", LoggingLevel.Error);
					this.state = CommitmentOfTradersIndicatorState.Error;
				}
			}, token);
		}

		/// <summary>
		/// Live trades are queued during Loading, applied during LoadedSuccessfully and ignored in
		/// Ready or Error.
		/// </summary>
		private void Symbol_NewLast(Symbol symbol, Last last)
		{
			switch (this.state)
			{
				case CommitmentOfTradersIndicatorState.Loading:
				{
					if (TryConvert(last.AggressorFlag, out var direction))
					{
						var newItem = new CotSourceItem
						{
							Price = last.Price,
							Side = direction,
							Size = last.Size,
							BarIndex = this.HistoricalData.Count - 1
						};
						// The bar index is captured on arrival, so a trade queued before a new bar
						// opens is still credited to the bar it came in on.
						this.realtimeLasts.Enqueue(newItem);
					}
					break;
				}
				case CommitmentOfTradersIndicatorState.LoadedSuccessfully:
				{
					if (this.commitmentOfTradersCache is not null)
					{

						// Queued trades are replayed before the current one, so each bar sees
						// trades in arrival order. The queue drains only when a new trade arrives
						// after loading.
						if (this.realtimeLasts.Count > 0)
						{
							while (this.realtimeLasts.Count > 0)
							{
								var realtimeLast = this.realtimeLasts.Dequeue();
								this.commitmentOfTradersCache.Calculate(realtimeLast.BarIndex, realtimeLast.Price, realtimeLast.Size, realtimeLast.Side);
							}
						}

						if (TryConvert(last.AggressorFlag, out var direction))
						{
							// A live trade always goes to the newest bar.
							this.commitmentOfTradersCache.Calculate(this.HistoricalData.Count - 1, last.Price, last.Size, direction);
						}
					}

					break;
				}
			}
		}

		/// <summary>
		/// Zero uses the zero brush, positive values the high brush and negative values the low
		/// brush.
		/// </summary>
		private Brush GetBrush(double value)
		{
			if (value == 0) return this.zeroColorBrush;

			return value > 0 ? this.highColorBrush : this.lowColorBrush;
		}

		/// <summary>
		/// Returns false for any other flag; side then holds Buy, which callers ignore.
		/// </summary>
		private static bool TryConvert(AggressorFlag aggressorFlag, out Side side)
		{
			switch (aggressorFlag)
			{
				case AggressorFlag.Buy:
					side = Side.Buy;
					return true;

				case AggressorFlag.Sell:
					side = Side.Sell;
					return true;
			}

			side = Side.Buy;
			return false;
		}
		#endregion

		#region Inner classes

		/// <summary>
		/// Class for storing cumulative volumes by high and low during the lifetime of one bar.
		/// </summary>
		private class CommitmentOfTradersCache : IDisposable
		{
			/// <value>
			/// Key:	Index of high-low intrabar data.
			/// Value: 	Cumulative volume of high-low intrabar data.
			/// </value>
			private readonly IDictionary<long, CommitmentOfTradersBar> cache;

			public CommitmentOfTradersCache()
			{
				// A concurrent dictionary, because the loading task writes it while the trade
				// handler and painting also use it.
				this.cache = new System.Collections.Concurrent.ConcurrentDictionary<long, CommitmentOfTradersBar>();
			}

			/// <summary>
			/// Creates the bar's accumulator on its first trade.
			/// </summary>
			internal void Calculate(int barIndex, double price, double size, Side side)
			{
				if (!this.cache.TryGetValue(barIndex, out var cotItem))
					this.cache[barIndex] = cotItem = new CommitmentOfTradersBar();

				cotItem.Calculate(price, size, side);
			}

			internal bool TryGetItem(int index, out CommitmentOfTradersBar cotItem)
			{
				this.cache.ContainsKey(index);
				return this.cache.TryGetValue(index, out cotItem);
			}

			internal void Clear()
			{
				this.cache?.Clear();
			}

			public void Dispose()
			{
				Clear();
			}
		}

		/// <summary>
		/// Tracks the highest and lowest trade prices seen for one bar and, for each, the signed
		/// volume of trades since that extreme was last reached.
		/// </summary>
		private class CommitmentOfTradersBar
		{
			private double highPrice = 0;
			public double High { get; private set; } = 0;

			private double lowPrice = 0;
			public double Low { get; private set; } = 0;

			/// <summary>
			/// A stored price of 0 counts as unset. A trade at or beyond an extreme resets that sum
			/// to 0 without counting itself; other trades add buys and subtract sells. Example: buy
			/// 5 at 10 sets high and low to 10. Buy 3 at 9 makes High 3 and sets low 9 with Low 0.
			/// Sell 1 at 9.5 makes High 2 and Low -1. Any trade at 10 then resets High to 0.
			/// </summary>
			internal void Calculate(double price, double size, Side side)
			{
				/* Calculate Commitment Of Traders "High" Value at the "High" Price*/
				if (this.highPrice <= price || this.highPrice == 0)
				{
					this.highPrice = price;
					this.High = 0;
				}
				else if (side == Side.Buy)
				{
					this.High += size;
				}
				else
				{
					this.High -= size;
				}

				/* Calculate Commitment Of Traders "Low" Value at the "Low" Price*/
				if (this.lowPrice >= price || this.lowPrice == 0)
				{
					this.lowPrice = price;
					this.Low = 0;
				}
				else if (side == Side.Buy)
				{
					this.Low += size;
				}
				else
				{
					this.Low -= size;
				}
			}
		}

		/// <summary>
		/// Snapshot of a live trade queued during loading, with the bar index it belonged to on
		/// arrival.
		/// </summary>
		private readonly struct CotSourceItem
		{
			public double Price { get; init; }
			public double Size { get; init; }
			public Side Side { get; init; }
			public int BarIndex { get; init; }
		}

		/// <summary>
		/// Fonts cache
		/// </summary>
		private static class FontsCache
		{
			/// <summary>
			/// Maps bar width in pixels to a point size from 6 to 12 in steps of 10 pixels; for
			/// example, width 100 gives 11, and 55 or less gives 6.
			/// </summary>
			internal static Font GetFontByWidth(int w, bool asBold = false)
			{
				int fSize;
				if (w > 105) fSize = 12;
				else if (w > 95) fSize = 11;
				else if (w > 85) fSize = 10;
				else if (w > 75) fSize = 9;
				else if (w > 65) fSize = 8;
				else if (w > 55) fSize = 7;
				else fSize = 6;
				return asBold ? boldTextFontsBySize[fSize] : textFontsBySize[fSize];
			}

			/// <summary>
			/// Fonts are created once and shared by every instance of the indicator.
			/// </summary>
			private static readonly string fontName = "Tahoma";
			private static readonly Dictionary<int, Font> textFontsBySize = new()
			{
				{ 6, new Font(fontName, 6) },
				{ 7, new Font(fontName, 7) },
				{ 8, new Font(fontName, 8) },
				{ 9, new Font(fontName, 9) },
				{ 10, new Font(fontName, 10) },
				{ 11, new Font(fontName, 11) },
				{ 12, new Font(fontName, 12) },
			};
			private static readonly Dictionary<int, Font> boldTextFontsBySize = new()
			{
				{ 6, new Font(fontName, 6, FontStyle.Bold) },
				{ 7, new Font(fontName, 7, FontStyle.Bold) },
				{ 8, new Font(fontName, 8, FontStyle.Bold) },
				{ 9, new Font(fontName, 9, FontStyle.Bold) },
				{ 10, new Font(fontName, 10, FontStyle.Bold) },
				{ 11, new Font(fontName, 11, FontStyle.Bold) },
				{ 12, new Font(fontName, 12, FontStyle.Bold) },
			};
		}

		/// <summary>
		/// Only LoadedSuccessfully enables painting; Ready covers both the time before loading and
		/// a cancelled or empty load.
		/// </summary>
		private enum CommitmentOfTradersIndicatorState
		{
			Ready,
			Loading,
			LoadedSuccessfully,
			Error
		}

		#endregion
	}
}
