/*
 * Builds line-break charts from the closes of an inner history processor that yields ticks,
 * trades, tick bars or time bars. A new line bar appears only when a close leaves the High–Low
 * range of the last lineBreak line bars. Initialize must run first, because it creates lineBars
 * and subscribes to the inner processor. AggregateHistory handles loaded history and the two event
 * handlers handle live data, all sharing lineBars, the bounds, pendingBar and lastSourceItem. The
 * still-forming item is shown as a provisional bar that never enters lineBars.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HistoryProcessorContainer;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Extensions;

namespace HistoryProcessorLineBreak
{
	public sealed class HistoryProcessorLineBreak : HistoryProcessor
	{
		private IHistoryProcessor sourceProcessor;

		private HistoryType historyType;

		private int lineBreak;

		private double upperBound;

		private double lowerBound;

		/// <summary>
		/// Newest source item not yet folded into lineBars; until a newer item arrives it appears
		/// only as the provisional bar.
		/// </summary>
		private IHistoryItem lastSourceItem;

		/// <summary>
		/// Accumulates the time span, volumes, ticks and last close of items that stayed inside the
		/// bounds. It is cleared when a line bar absorbs it or a reset closes it.
		/// </summary>
		private HistoryItemBar pendingBar;

		private List<HistoryItemBar> lineBars;

		/// <summary>
		/// TicksLeft of the last item checked by ClosePendingOnReset, so repeated calls for the
		/// same item do nothing.
		/// </summary>
		private long lastResetCheckTicks;

		public static HistoryAggregation GetInfo()
		{
			return new HistoryAggregationLineBreak(Period.MIN15, HistoryType.Last, 3);
		}

		/// <summary>
		/// Verifies the platform's and this assembly's signatures once, before first use;
		/// EnsureSigned ends the process if either check fails.
		/// </summary>
		static HistoryProcessorLineBreak()
		{
			SignatureVerifier.EnsureSigned(typeof(Core).Assembly.Location);
			SignatureVerifier.EnsureSigned(typeof(HistoryProcessorLineBreak).Assembly.Location);
			HistoryProcessorContainer.Core.AssemblyIntegrityCheck.Verify(typeof(Core).Assembly, typeof(HistoryProcessorLineBreak).Assembly);
		}

		public override SubscribeQuoteType? GetSubscribeQuoteType => this.sourceProcessor.GetSubscribeQuoteType;

		public HistoryProcessorLineBreak()
		{
			base.IsResetOnDayOpeningAllowed = true;
		}

		public override void Initialize(HistoryRequestParameters historyRequestParameters)
		{
			// Unless one of four licence rule items exists or the symbol is allowed under one of
			// two rule names, the failure is reported to the licence service and the request is
			// rejected.
			if (Core.Instance.Licences.GetLicenceRuleItem(a.ah.난()) == null && Core.Instance.Licences.GetLicenceRuleItem(a.ah.냣()) == null && Core.Instance.Licences.GetLicenceRuleItem(a.ah.넎()) == null && Core.Instance.Licences.GetLicenceRuleItem(a.ah.냤()) == null && !Core.Instance.RulesManager.IsAllowedBySymbol(historyRequestParameters?.Symbol, a.ah.냤()) && !Core.Instance.RulesManager.IsAllowedBySymbol(historyRequestParameters?.Symbol, a.ah.난()))
			{
				Core.Instance.Licences.OnLicenceCheckError(a.ah.냡() + historyRequestParameters.Aggregation.Name + a.ah.낙(), string.Empty);
				throw new ArgumentException(a.ah.낗());
			}
			base.Initialize(historyRequestParameters);
			if (!(historyRequestParameters.Aggregation is HistoryAggregationLineBreak historyAggregation))
			{
				throw new InvalidOperationException(a.ah.냎() + historyRequestParameters.Aggregation.Name);
			}
			lineBreak = historyAggregation.LineBreak;
			historyType = historyAggregation.HistoryType;
			lineBars = new List<HistoryItemBar>();
			Period period = historyAggregation.Period;
			HistoryAggregation historyAggregation2 = null;
			// A one-tick period maps to raw ticks, a larger tick multiplier to tick bars, and any
			// other period to time bars, e.g. Period.MIN15 gives 15-minute bars.
			if (period.BasePeriod == BasePeriod.Tick)
			{
				if (period.PeriodMultiplier == 1)
				{
					historyAggregation2 = new HistoryAggregationTick(historyAggregation.HistoryType);
				}
				else
				{
					historyAggregation2 = new HistoryAggregationTickBars(period.PeriodMultiplier, historyAggregation.HistoryType);
				}
			}
			else
			{
				historyAggregation2 = new HistoryAggregationTime(period, historyAggregation.HistoryType);
			}
			// The request is copied so the caller keeps the line-break aggregation while the
			// source gets its own.
			HistoryRequestParameters historyRequestParameters2 = historyRequestParameters.Copy;
			historyRequestParameters2.Aggregation = historyAggregation2;
			sourceProcessor = Core.Instance.HistoryAggregations.CreateHistoryProcessor(historyRequestParameters2);
			if (sourceProcessor == null)
			{
				throw new InvalidOperationException(a.ah.냼() + period.ToString());
			}
			sourceProcessor.NewHistoryItem += OnSourceNewHistoryItem;
			sourceProcessor.HistoryItemUpdated += OnSourceHistoryItemUpdated;
		}

		public override void Dispose()
		{
			// Handlers are detached before disposing, so no late source event reaches this
			// instance; the null check skips this step if Initialize never ran.
			if (sourceProcessor != null)
			{
				sourceProcessor.NewHistoryItem -= OnSourceNewHistoryItem;
				sourceProcessor.HistoryItemUpdated -= OnSourceHistoryItemUpdated;
				sourceProcessor.Dispose();
				sourceProcessor = null;
			}
			base.Dispose();
		}

		public override void CorrectHistoryRequestBorders(HistoryRequestParameters historyRequestParameters)
		{
			sourceProcessor.CorrectHistoryRequestBorders(historyRequestParameters);
		}

		public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
		{
			if (historyHolder == null)
			{
				throw new ArgumentNullException(a.ah.낰());
			}
			if (historyHolder.History == null)
			{
				throw new ArgumentNullException(a.ah.낣());
			}
			IList<IHistoryItem> list = sourceProcessor.AggregateHistory(historyHolder);
			if (list == null || list.Count == 0)
			{
				return new List<IHistoryItem>();
			}
			List<IHistoryItem> list2 = new List<IHistoryItem>();
			// Every item but the last is finished. Each is first checked for a reset that closes
			// pendingBar and then passed to ProcessItem, so a reset bar comes before any line bar
			// from the same item.
			for (int i = 0; i < list.Count - 1; i++)
			{
				HistoryItemBar item = this.ClosePendingOnReset(list[i]);
				if (item != null)
				{
					list2.Add(item);
				}
				HistoryItemBar item2 = this.ProcessItem(list[i]);
				if (item2 != null)
				{
					list2.Add(item2);
				}
			}
			IHistoryItem historyItem = list.Last();
			HistoryItemBar item3 = this.ClosePendingOnReset(historyItem);
			if (item3 != null)
			{
				list2.Add(item3);
			}
			// The last item becomes a line bar only while loading is in progress and
			// IsItemComplete says it is closed. Otherwise it is kept as lastSourceItem and
			// returned as a provisional bar.
			if (historyHolder.ProgressPercent != 100 && IsItemComplete(historyHolder.RequestParameters, historyItem))
			{
				HistoryItemBar item4 = this.ProcessItem(historyItem);
				if (item4 != null)
				{
					list2.Add(item4);
				}
			}
			else
			{
				lastSourceItem = historyItem;
				HistoryItemBar item5 = this.BuildCurrentBar(historyItem);
				if (item5 != null)
				{
					list2.Add(item5);
				}
			}
			return list2;
		}

		public override void ProcessQuote(MessageQuote messageQuote)
		{
			sourceProcessor.ProcessQuote(messageQuote);
		}

		/// <summary>
		/// A new source item makes the previous one final; before any item was kept, the new one
		/// only starts a provisional bar.
		/// </summary>
		private void OnSourceNewHistoryItem(object sender, HistoryEventArgs e)
		{
			if (lastSourceItem == null)
			{
				HistoryItemBar historyItemBar = this.BuildCurrentBar(e.HistoryItem);
				if (historyItemBar != null)
				{
					OnNewHistoryItem(new HistoryEventArgs
					{
						HistoryItem = historyItemBar
					});
				}
			}
			else
			{
				// The previous item is folded into lineBars. If the new item triggers a reset, the
				// bar closed by that reset is the one reported.
				HistoryItemBar historyItemBar2 = this.ProcessItem(lastSourceItem);
				HistoryItemBar historyItemBar3 = this.ClosePendingOnReset(e.HistoryItem);
				if (historyItemBar3 != null)
				{
					historyItemBar2 = historyItemBar3;
				}
				// A finished line bar replaces the provisional bar through an update, and a new
				// provisional bar starts from the new item; otherwise the provisional bar is
				// rebuilt in place.
				if (historyItemBar2 != null)
				{
					OnHistoryItemUpdated(new HistoryEventArgs
					{
						HistoryItem = historyItemBar2
					});
					HistoryItemBar historyItemBar4 = this.BuildCurrentBar(e.HistoryItem);
					if (historyItemBar4 != null)
					{
						OnNewHistoryItem(new HistoryEventArgs
						{
							HistoryItem = historyItemBar4
						});
					}
				}
				else
				{
					HistoryItemBar historyItemBar5 = this.BuildCurrentBar(e.HistoryItem);
					if (historyItemBar5 != null)
					{
						OnHistoryItemUpdated(new HistoryEventArgs
						{
							HistoryItem = historyItemBar5
						});
					}
				}
			}
			lastSourceItem = e.HistoryItem;
		}

		/// <summary>
		/// Builds the provisional bar without touching lineBars. Its open is the close clamped into
		/// the last line bar's range: after a bar of 100–105, a close of 103 gives a flat bar at
		/// 103 and a close of 107 gives 105→107. The start time and volumes of pendingBar are
		/// merged in.
		/// </summary>
		private HistoryItemBar BuildCurrentBar(IHistoryItem item)
		{
			if (this.TryGetSnapshot(item, out var snapshot))
			{
				HistoryItemBar historyItemBar = new HistoryItemBar
				{
					TicksLeft = item.TicksLeft,
					TicksRight = snapshot.RightBorderTicks,
					Close = snapshot.Close,
					Volume = snapshot.Volume,
					QuoteAssetVolume = snapshot.QuoteAssetVolume,
					Ticks = snapshot.Ticks,
					OpenInterest = snapshot.OpenInterest,
					FundingRate = snapshot.FundingRate
				};
				if (lineBars.Count > 0)
				{
					historyItemBar.Open = Clamp(lineBars.Last(), snapshot.Close);
				}
				else
				{
					historyItemBar.Open = snapshot.Close;
				}
				historyItemBar.High = Math.Max(historyItemBar.Open, historyItemBar.Close);
				historyItemBar.Low = Math.Min(historyItemBar.Open, historyItemBar.Close);
				if (pendingBar != null)
				{
					historyItemBar.TicksLeft = pendingBar.TicksLeft;
					historyItemBar.Volume += pendingBar.Volume;
					historyItemBar.QuoteAssetVolume += pendingBar.QuoteAssetVolume;
					historyItemBar.Ticks += pendingBar.Ticks;
				}
				return historyItemBar;
			}
			return null;
		}

		private void OnSourceHistoryItemUpdated(object sender, HistoryEventArgs e)
		{
			lastSourceItem = e.HistoryItem;
			HistoryItemBar historyItemBar = this.BuildCurrentBar(e.HistoryItem);
			if (historyItemBar != null)
			{
				OnHistoryItemUpdated(new HistoryEventArgs
				{
					HistoryItem = historyItemBar
				});
			}
		}

		/// <summary>
		/// Extracts a close, volumes and an end time from a bar, tick or trade; any other type
		/// gives false and a null snapshot.
		/// </summary>
		private bool TryGetSnapshot(IHistoryItem item, out PriceSnapshot snapshot)
		{
			if (item is HistoryItemBar historyItemBar)
			{
				snapshot = new PriceSnapshot
				{
					Close = historyItemBar.Close,
					Volume = historyItemBar.Volume,
					QuoteAssetVolume = historyItemBar.QuoteAssetVolume,
					Ticks = historyItemBar.Ticks,
					RightBorderTicks = historyItemBar.TicksRight,
					OpenInterest = historyItemBar.OpenInterest,
					FundingRate = historyItemBar.FundingRate
				};
				return true;
			}
			if (item is HistoryItemTick historyItemTick)
			{
				double close;
				// Ticks have no last price, so the close follows the history type: ask, bid or
				// their midpoint, and 0 for any other type.
				switch (historyType)
				{
					case HistoryType.Ask:
						close = historyItemTick.Ask;
						break;
					case HistoryType.Bid:
						close = historyItemTick.Bid;
						break;
					case HistoryType.BidAsk:
						close = (historyItemTick.Ask + historyItemTick.Bid) / 2.0;
						break;
					default:
						close = 0.0;
						break;
				}
				snapshot = new PriceSnapshot
				{
					Close = close,
					Volume = 0.0,
					QuoteAssetVolume = 0.0,
					Ticks = 1L,
					RightBorderTicks = historyItemTick.TicksLeft
				};
				return true;
			}
			if (item is HistoryItemLast historyItemLast)
			{
				snapshot = new PriceSnapshot
				{
					Close = historyItemLast.Price,
					Volume = historyItemLast.Volume,
					Ticks = 1L,
					RightBorderTicks = historyItemLast.TicksLeft,
					OpenInterest = historyItemLast.OpenInterest,
					FundingRate = historyItemLast.FundingRate,
					QuoteAssetVolume = historyItemLast.QuoteAssetVolume
				};
				return true;
			}
			snapshot = null;
			return false;
		}

		/// <summary>
		/// Closes pendingBar as a line bar when IsResetRequired reports a reset between the start
		/// of pendingBar (or of the last line bar) and this item. The checked time is recorded even
		/// when there is no reset or nothing is pending.
		/// </summary>
		private HistoryItemBar ClosePendingOnReset(IHistoryItem item)
		{
			if (lineBars.Count == 0)
			{
				return null;
			}
			if (item.TicksLeft == lastResetCheckTicks)
			{
				return null;
			}
			lastResetCheckTicks = item.TicksLeft;
			HistoryItemBar historyItemBar = pendingBar;
			if (!IsResetRequired(historyItemBar?.TicksLeft ?? lineBars.Last().TicksLeft, item.TicksLeft))
			{
				return null;
			}
			if (historyItemBar == null)
			{
				return null;
			}
			pendingBar = null;
			// As in BuildCurrentBar, the open is the pending close clamped into the last line
			// bar's range.
			double num = Clamp(lineBars.Last(), historyItemBar.Close);
			HistoryItemBar historyItemBar2 = new HistoryItemBar
			{
				TicksLeft = historyItemBar.TicksLeft,
				TicksRight = historyItemBar.TicksRight,
				Open = num,
				Close = historyItemBar.Close,
				High = Math.Max(num, historyItemBar.Close),
				Low = Math.Min(num, historyItemBar.Close),
				Volume = historyItemBar.Volume,
				QuoteAssetVolume = historyItemBar.QuoteAssetVolume,
				Ticks = historyItemBar.Ticks,
				OpenInterest = historyItemBar.OpenInterest,
				FundingRate = historyItemBar.FundingRate
			};
			lineBars.Add(historyItemBar2);
			// Bounds are computed before the trim; CalculateBounds reads only the newest lineBreak
			// bars, so the extra bar is ignored.
			CalculateBounds(lineBars, lineBreak, out lowerBound, out upperBound);
			if (lineBars.Count > lineBreak)
			{
				lineBars.RemoveAt(0);
			}
			return historyItemBar2;
		}

		private static double Clamp(HistoryItemBar bar, double price)
		{
			if (price > bar.High)
			{
				return bar.High;
			}
			if (price < bar.Low)
			{
				return bar.Low;
			}
			return price;
		}

		/// <summary>
		/// Folds a finished item into the line state and returns the new line bar, or null when the
		/// close stays inside the bounds or the type is unsupported.
		/// </summary>
		private HistoryItemBar ProcessItem(IHistoryItem item)
		{
			HistoryItemBar historyItemBar = null;
			if (!this.TryGetSnapshot(item, out var snapshot))
			{
				return null;
			}
			if (lineBars.Count == 0)
			{
				historyItemBar = new HistoryItemBar
				{
					TicksLeft = item.TicksLeft,
					TicksRight = snapshot.RightBorderTicks,
					Open = snapshot.Close,
					Close = snapshot.Close,
					High = snapshot.Close,
					Low = snapshot.Close,
					Volume = snapshot.Volume,
					QuoteAssetVolume = snapshot.QuoteAssetVolume,
					Ticks = snapshot.Ticks,
					OpenInterest = snapshot.OpenInterest,
					FundingRate = snapshot.FundingRate
				};
				lineBars.Add(historyItemBar);
				CalculateBounds(lineBars, lineBreak, out lowerBound, out upperBound);
			}
			else if (snapshot.Close > upperBound)
			{
				// Take bars 100–105, 105–108 and 108–110 with lineBreak 3: upper is 110, and a
				// close of 111 draws an up bar 110→111 from the top of the last bar.
				HistoryItemBar historyItemBar2 = lineBars.Last();
				double open = Math.Max(historyItemBar2.Open, historyItemBar2.Close);
				historyItemBar = new HistoryItemBar
				{
					TicksLeft = item.TicksLeft,
					TicksRight = snapshot.RightBorderTicks,
					Open = open,
					Close = snapshot.Close,
					High = snapshot.Close,
					Low = open,
					Volume = snapshot.Volume,
					QuoteAssetVolume = snapshot.QuoteAssetVolume,
					Ticks = snapshot.Ticks,
					OpenInterest = snapshot.OpenInterest,
					FundingRate = snapshot.FundingRate
				};
				// The new bar absorbs pendingBar, so it starts where the sideways stretch began
				// and includes its volume and ticks.
				if (pendingBar != null)
				{
					historyItemBar.TicksLeft = pendingBar.TicksLeft;
					historyItemBar.Volume += pendingBar.Volume;
					historyItemBar.QuoteAssetVolume += pendingBar.QuoteAssetVolume;
					historyItemBar.Ticks += pendingBar.Ticks;
				}
				lineBars.Add(historyItemBar);
				pendingBar = null;
				CalculateBounds(lineBars, lineBreak, out lowerBound, out upperBound);
			}
			else if (snapshot.Close < lowerBound)
			{
				// Mirror case: in the example above lower is 100, so a close of 99 draws a down
				// bar 108→99 from the bottom of the last bar.
				HistoryItemBar historyItemBar3 = lineBars.Last();
				double num = Math.Min(historyItemBar3.Open, historyItemBar3.Close);
				historyItemBar = new HistoryItemBar
				{
					TicksLeft = item.TicksLeft,
					TicksRight = snapshot.RightBorderTicks,
					Open = num,
					Close = snapshot.Close,
					High = num,
					Low = snapshot.Close,
					Volume = snapshot.Volume,
					QuoteAssetVolume = snapshot.QuoteAssetVolume,
					Ticks = snapshot.Ticks,
					OpenInterest = snapshot.OpenInterest,
					FundingRate = snapshot.FundingRate
				};
				if (pendingBar != null)
				{
					historyItemBar.TicksLeft = pendingBar.TicksLeft;
					historyItemBar.Volume += pendingBar.Volume;
					historyItemBar.QuoteAssetVolume += pendingBar.QuoteAssetVolume;
					historyItemBar.Ticks += pendingBar.Ticks;
				}
				lineBars.Add(historyItemBar);
				pendingBar = null;
				CalculateBounds(lineBars, lineBreak, out lowerBound, out upperBound);
			}
			else
			{
				// A close inside the bounds adds no bar: volumes and ticks accumulate, while the
				// close, end time, open interest and funding rate overwrite the earlier ones.
				if (pendingBar == null)
				{
					pendingBar = new HistoryItemBar
					{
						TicksLeft = item.TicksLeft,
						Volume = 0.0,
						QuoteAssetVolume = 0.0,
						Ticks = 0L
					};
				}
				pendingBar.Volume += snapshot.Volume;
				pendingBar.QuoteAssetVolume += snapshot.QuoteAssetVolume;
				pendingBar.Ticks += snapshot.Ticks;
				pendingBar.TicksRight = snapshot.RightBorderTicks;
				pendingBar.Close = snapshot.Close;
				pendingBar.OpenInterest = snapshot.OpenInterest;
				pendingBar.FundingRate = snapshot.FundingRate;
			}
			if (lineBars.Count > lineBreak)
			{
				lineBars.RemoveAt(0);
			}
			return historyItemBar;
		}

		/// <summary>
		/// Lower becomes the lowest and upper the highest High or Low among the last count bars;
		/// with no bars both stay at double.MaxValue and double.MinValue.
		/// </summary>
		private static void CalculateBounds(IList<HistoryItemBar> bars, int count, out double lower, out double upper)
		{
			lower = double.MaxValue;
			upper = double.MinValue;
			int num = Math.Min(bars.Count, count);
			for (int num2 = bars.Count - 1; num2 >= bars.Count - num; num2--)
			{
				HistoryItemBar historyItemBar = bars[num2];
				if (historyItemBar.High > upper)
				{
					upper = historyItemBar.High;
				}
				if (historyItemBar.High < lower)
				{
					lower = historyItemBar.High;
				}
				if (historyItemBar.Low > upper)
				{
					upper = historyItemBar.Low;
				}
				if (historyItemBar.Low < lower)
				{
					lower = historyItemBar.Low;
				}
			}
		}

		/// <summary>
		/// Ticks and trades are complete on arrival. A tick bar is complete once it reaches the
		/// tick count, and a time bar once its start plus one period is at most ToTime, e.g. start
		/// 1000 plus a 900-tick period is complete when ToTime is 1900 or later.
		/// </summary>
		private static bool IsItemComplete(HistoryRequestParameters requestParameters, IHistoryItem item)
		{
			if (!(item is HistoryItemBar historyItemBar))
			{
				return true;
			}
			if (requestParameters.Aggregation is HistoryAggregationTickBars historyAggregationTickBars)
			{
				return historyItemBar.Ticks >= historyAggregationTickBars.TicksCount;
			}
			if (requestParameters.Aggregation is HistoryAggregationTime historyAggregationTime)
			{
				return historyItemBar.TicksLeft + historyAggregationTime.Period.Ticks <= requestParameters.ToTime.Ticks;
			}
			return true;
		}
	}
}
