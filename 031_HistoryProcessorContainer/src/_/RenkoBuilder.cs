/*
 * Holds the brick state shared by the Renko style builders and the steps they use. Create reads
 * the "Style" setting, picks an HL or Heikin-Ashi builder and applies the aggregation's settings.
 * Derived builders implement BuildHistory, CalculateBarPrices and HandleUpdatedHistoryItem. They
 * call AddBrick to close CurrentRenkoBar and open the next brick, with GetItemValues, AddVolume,
 * SpreadBrickTimes and AppendCurrentBar as helpers. ProcessHistory(HistoryEventArgs) is the live
 * path: it builds bricks from the previous item or starts a fresh bar, then stores the incoming
 * item as _lastItem for the next call.
 */
namespace 냭;

using HistoryProcessorRenko.Extensions;
using TradingPlatform.BusinessLayer;
using Period = TradingPlatform.BusinessLayer.Period;
using Trend = HistoryProcessorRenko.Trend;

abstract class RenkoBuilder : IDisposable
{
	private Period _period;
	private Func<long, long, bool> _isSessionStartedFunc;
	protected bool _isTickPeriod;
	protected int _brickSize;
	private double _extension;
	private double _inversion;
	private bool _buildCurrentBar;
	protected bool _showWicks;
	protected Symbol _symbol;
	protected HistoryType _historyType;
	/// <summary>
	/// The last finished brick, or a copy of the bar started by StartCurrentBar. Its values seed
	/// the next brick in AddBrick.
	/// </summary>
	protected HistoryItemBar _baseBar;
	protected IHistoryItem _lastItem;
	private Trend _lastTrend;
	private readonly bool _useBothWicks;
	protected bool _firstBrick;
	private double _inversionOffset;
	private double _extensionOffset;
	/// <summary>
	/// Price range tracked for wicks. It starts at the extreme opposite values so that any real
	/// price replaces them, and AddBrick resets it to a brick body.
	/// </summary>
	protected double _sessionHigh;
	protected double _sessionLow;
	protected double _currentBarHigh;
	protected double _currentBarLow;
	private bool _currentBarAppended;

	public Period Period
	{
		get => _period;
		private set
		{
			_period = value;
			// Only an exact one-tick period counts as tick data. Multi-tick periods are read as
			// bars.
			_isTickPeriod = Period == Period.TICK1;
		}
	}

	public Func<long, long, bool> IsSessionStartedFunc
	{
		get => _isSessionStartedFunc;
		set => _isSessionStartedFunc = value;
	}

	public bool BuildCurrentBar
	{
		get => _buildCurrentBar;
		private set => _buildCurrentBar = value;
	}

	/// <summary>
	/// The brick in progress. It is null until a bar is started and again after Dispose.
	/// </summary>
	public HistoryItemBar CurrentRenkoBar { get; private protected set; }

	protected RenkoBuilder(bool useBothWicks)
	{
		_useBothWicks = useBothWicks;
		_sessionHigh = double.MinValue;
		_sessionLow = double.MaxValue;

		ResetCurrentBarExtremes();
	}
	
	public abstract IList<IHistoryItem> ProcessHistory(IList<IHistoryItem> history, int progressPercent);

	public static RenkoBuilder Create(HistoryRequestParameters parameters)
	{
		var renkoStyle = RenkoStyle.LowToHigh;

		// When the "Style" setting is missing, LowToHigh is used. The setting's value is a
		// SelectItem whose Value holds the enum's integer.
		var styleItem = parameters.Aggregation.Settings.GetItemByName("Style");
		if (styleItem != null)
		{
			renkoStyle = (RenkoStyle)(int)((SelectItem)styleItem.Value).Value;
		}

		// Any style not listed, including LowToHigh, falls back to the HL builder with false.
		RenkoBuilder builder = renkoStyle switch
		{
			RenkoStyle.HighToLowCloseBased => new HistoryProcessorRenko.HistoryProcessorRenkoHL(true),
			RenkoStyle.InvertLowHigh => new HistoryProcessorRenko.HistoryProcessorRenkoHeikinAshi(false),
			RenkoStyle.InvertCloseBased => new HistoryProcessorRenko.HistoryProcessorRenkoHeikinAshi(true),
			_ => new HistoryProcessorRenko.HistoryProcessorRenkoHL(false)
		};

		builder.ApplySettings(parameters);
		return builder;
	}
	
	protected abstract IList<IHistoryItem> BuildHistory();
	
	protected abstract void CalculateBarPrices(out double open, out double high, out double low, out double close, Trend trend);
	
	public virtual IList<IHistoryItem> ProcessHistory(HistoryEventArgs args)
	{
		var list = new List<IHistoryItem>();

		// With a previous item and no new session, bricks are built from _lastItem, the item
		// before this one. Otherwise a fresh bar is started from the incoming item's price,
		// replacing the current one.
		if (_lastItem != null && !IsSessionStartedFunc(CurrentRenkoBar.TicksLeft, _lastItem.TicksLeft))
		{
			list.AddRange(this.BuildHistory());
		}
		else
		{
			this.GetItemValues(args.HistoryItem, out double price, out double volume, out double quoteAssetVolume, out double openInterest, out double fundingRate);
			this.StartCurrentBar(price, volume, quoteAssetVolume, args.HistoryItem.TicksLeft, openInterest, fundingRate);
		}

		if (BuildCurrentBar)
		{
			// The in-progress brick is appended only when bricks were closed or on the first item.
			// Its tracked extremes are then cleared.
			if (list.Count > 0 || _lastItem == null)
			{
				list.Add(CurrentRenkoBar);

				ResetCurrentBarExtremes();
			}
		}

		_lastItem = args.HistoryItem;

		return list;
	}
	
	public abstract IHistoryItem HandleUpdatedHistoryItem(IHistoryItem historyItem);
	
	protected void AddBrick(IList<IHistoryItem> items, Trend trend)
	{
		this.CalculateBarPrices(out double open, out double high, out double low, out double close, trend);
		
		CurrentRenkoBar.Open = open;
		CurrentRenkoBar.Close = close;
		CurrentRenkoBar.High = high;
		CurrentRenkoBar.Low = low;
		
		// The brick's right edge is stretched to cover the item that completed it.
		CurrentRenkoBar.TicksRight = Math.Max(CurrentRenkoBar.TicksRight, _lastItem.TicksRight);
		CurrentRenkoBar.SetIsTemporaryBar(false);

		// Only on a trend reversal with wicks shown: a down brick's high reaches up to the tracked
		// high, and an up brick's low reaches down to the tracked low.
		if (_showWicks && _lastTrend != trend)
		{
			if (trend == Trend.Down)
			{
				CurrentRenkoBar.High = Math.Max(CurrentRenkoBar.High, _sessionHigh);
			}
			else if (trend == Trend.Up)
			{
				CurrentRenkoBar.Low = Math.Min(CurrentRenkoBar.Low, _sessionLow);
			}

			// _baseBar still holds the previous brick here, so the tracked range restarts from
			// that brick's body.
			_sessionHigh = Math.Max(_baseBar.Open, _baseBar.Close);
			_sessionLow = Math.Min(_baseBar.Open, _baseBar.Close);
		}

		items.Add(CurrentRenkoBar);

		_baseBar = CurrentRenkoBar;
		// The next brick starts one tick after this one, and its open and close equal this brick's
		// close. For example, a finished brick with open 100, close 110 and TicksRight 500 gives a
		// next brick at ticks 501 to 502, opening at 110.
		CurrentRenkoBar = new HistoryItemBar
		{
			TicksLeft = _baseBar.TicksRight + 1L,
			TicksRight = _baseBar.TicksRight + 2L,
			Open = _baseBar.Close,
			Close = _baseBar.Close,
			High = Math.Min(_baseBar.Open, _baseBar.Close),
			Low = Math.Max(_baseBar.Open, _baseBar.Close),
			OpenInterest = _baseBar.OpenInterest,
			FundingRate = _baseBar.FundingRate
		};
		CurrentRenkoBar.SetIsTemporaryBar(true);

		_lastTrend = trend;
	}
	
	protected void AppendCurrentBar(IList<IHistoryItem> items, bool replaceFirst)
	{
		if (CurrentRenkoBar == null)
		{
			return;
		}

		// When no new items arrived and the current bar was already appended once, it is not
		// appended again.
		if (items.Count == 0 && _currentBarAppended)
		{
			return;
		}

		items.Add(CurrentRenkoBar);

		// Once the bar has been appended before, the oldest item is dropped. For example, [A]
		// becomes [A, current] and then [current].
		if (replaceFirst && items.Count > 1 && _currentBarAppended)
		{
			items.RemoveAt(0);
		}

		_currentBarAppended = true;
	}
	
	protected double GetBrickOffset(Trend trend)
	{
		
		// Without both-wicks mode every brick uses a zero offset. Otherwise a reversal from a
		// known trend uses the inversion offset, and anything else uses the extension offset.
		if (!_useBothWicks)
		{
			return 0.0;
		}

		if (_lastTrend != Trend.Unknown && _lastTrend != trend)
		{
			return _inversionOffset;
		}

		return _extensionOffset;
	}
	
	private void ApplySettings(HistoryRequestParameters parameters)
	{
		if (parameters.Aggregation is HistoryAggregationRenko renkoAggregation)
		{
			_symbol = parameters.Symbol;
			_historyType = renkoAggregation.HistoryType;
			Period = renkoAggregation.Period;
			_brickSize = renkoAggregation.BrickSize;
			// Extension and inversion arrive as percentages and are stored as fractions.
			_extension = renkoAggregation.Extension / 100.0;
			_inversion = renkoAggregation.Inversion / 100.0;
			BuildCurrentBar = renkoAggregation.BuildCurrentBar;
			_showWicks = renkoAggregation.ShowWicks;

			// The offset is floor((1 - fraction) * brickSize), capped at brickSize - 1. With a
			// brick of 10: 100% gives 0, 50% gives 5, and 0% gives 10, which is capped to 9.
			int maxOffset = _brickSize - 1;
			_extensionOffset = Math.Min(maxOffset, Math.Floor((1 - _extension) * (double)_brickSize));
			_inversionOffset = Math.Min(maxOffset, Math.Floor((1 - _inversion) * (double)_brickSize));
		}
		else
		{
			throw new InvalidOperationException("Wrong history aggregation provided to HistoryProcessorRenko: " +
			                                    parameters.Aggregation.Name);
		}
	}

	protected void StartCurrentBar(double open, double volume, double quoteAssetVolume, long newTicksLeft, double openInterest, double fundingRate)
	{
		CurrentRenkoBar = new HistoryItemBar
		{
			TicksLeft = newTicksLeft,
			TicksRight = newTicksLeft + 1L,
			Open = open,
			High = open,
			Low = open,
			Close = open,
			OpenInterest = openInterest,
			FundingRate = fundingRate
		};

		// On tick data the opening tick's volume belongs to the new bar. On bar data it is left to
		// the caller.
		if (_isTickPeriod)
		{
			CurrentRenkoBar.Volume += volume;
			CurrentRenkoBar.QuoteAssetVolume += quoteAssetVolume;
			CurrentRenkoBar.Ticks++;
		}

		// A copy, so later edits to CurrentRenkoBar do not change the base bar.
		_baseBar = ((HistoryItem) CurrentRenkoBar).Clone() as HistoryItemBar;
		_firstBrick = true;
	}

	protected void GetItemValues(IHistoryItem historyItem, out double price, out double volume, out double quoteAssetVolume, out double openInterest, out double fundingRate)
	{
		// Defaults to NaN prices and zero volume. An unsupported history type on tick data returns
		// these unchanged.
		price = double.NaN;
		volume = 0.0;
		quoteAssetVolume = 0.0;
		openInterest = double.NaN;
		fundingRate = double.NaN;

		if (_isTickPeriod)
		{
			switch (_historyType)
			{
				case HistoryType.Bid:
					price = historyItem[PriceType.Bid];
					break;
				case HistoryType.Ask:
					price = historyItem[PriceType.Ask];
					break;
				case HistoryType.BidAsk:
				case HistoryType.Midpoint:
					// Midpoint and BidAsk both use the average of bid and ask. Only Last ticks
					// carry volume, open interest and funding rate.
					price = (historyItem[PriceType.Bid] + historyItem[PriceType.Ask]) / 2.0;
					break;
				case HistoryType.Last:
					price = historyItem[PriceType.Last];
					volume = historyItem[PriceType.Volume];
					openInterest = historyItem[PriceType.OpenInterest];
					fundingRate = historyItem[PriceType.FundingRate];
					quoteAssetVolume = historyItem[PriceType.QuoteAssetVolume];
					break;
				case HistoryType.Mark:
					price = historyItem[PriceType.Mark];
					break;
				default:
					return;
			}

			return;
		}

		// Bar data always uses the close price and takes the other values from the same bar.
		price = historyItem[PriceType.Close];
		volume = historyItem[PriceType.Volume];
		openInterest = historyItem[PriceType.OpenInterest];
		fundingRate = historyItem[PriceType.FundingRate];
		quoteAssetVolume = historyItem[PriceType.QuoteAssetVolume];
	}

	protected void AddVolume(IList<IHistoryItem> items, double volume, double quoteAssetVolume)
	{
		// Volume goes to the newest brick of this batch, or to the in-progress brick when none was
		// produced.
		if (items.Count > 0)
		{
			var lastBar = (HistoryItemBar)items.Last();
			lastBar.Volume += volume;
			lastBar.QuoteAssetVolume += quoteAssetVolume;
			lastBar.Ticks++;
		}
		else
		{
			CurrentRenkoBar.Volume += volume;
			CurrentRenkoBar.QuoteAssetVolume += quoteAssetVolume;
			CurrentRenkoBar.Ticks++;
		}
	}

	protected void SpreadBrickTimes(IList<IHistoryItem> items)
	{
		// Skipped for tick data, for an empty list, and when the last item is not a bar.
		if (_lastItem is not HistoryItemBar historyItemBar || items.Count == 0 || _isTickPeriod)
		{
			return;
		}

		var lastTicksRight = historyItemBar.TicksRight;
		if (items.Count == 1)
		{
			items[0].TicksRight = Math.Max(items[0].TicksRight, lastTicksRight);
			return;
		}

		// Bricks share the span from the first brick's left edge to the last item's right edge,
		// with a step of at least 2. For example, left 0, right edge 300 and 3 bricks give a step
		// of 100 and spans [0,100], [101,201] and [202,302].
		var step = Math.Max((lastTicksRight - items.First().TicksLeft) / items.Count, 2L);
		var ticksLeft = items[0].TicksLeft;
		foreach (var item in items)
		{
			item.TicksLeft = ticksLeft;
			item.TicksRight = ticksLeft + step;
			ticksLeft += step + 1;
		}
	}

	protected void ResetCurrentBarExtremes()
	{
		_currentBarHigh = double.MinValue;
		_currentBarLow = double.MaxValue;
	}
	
	protected bool IsItemComplete(IHistoryItem historyItem)
	{
		// A one-tick period is always complete. A longer tick period is complete when the bar
		// holds exactly that many ticks, and a null bar does not count.
		if (Period.BasePeriod == BasePeriod.Tick)
		{
			if (Period.PeriodMultiplier == 1)
			{
				return true;
			}

			var historyItemBar = historyItem as HistoryItemBar;
			return historyItemBar?.Ticks == Period.PeriodMultiplier;
		}

		// A time bar is complete once its right edge is earlier than the current UTC time.
		return historyItem.TicksRight < Core.Instance.TimeUtils.DateTimeUtcNow.Ticks;
	}
	
	public void Dispose()
	{
		// Only references are cleared. Settings and tracked prices are left in place.
		_symbol = null;
		_baseBar = null;
		CurrentRenkoBar = null;
	}
}
