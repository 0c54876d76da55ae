/*
 * Builds the row model of a price ladder for one symbol. Each recalculation pulls aggregated
 * order-book levels, derives per-side totals, maxima and minima of size, order count and money,
 * and lays out ask, spread and bid rows tagged with high, low, best bid/ask, last, previous
 * settlement and VWAP marks. Tick_Top is the price of the top row: scrolling, resizing and
 * auto-centering all move it, and the next recalculation fills rows downward from it. Trade and
 * day-bar events keep the last and settlement prices current, while a session high/low reader, a
 * VWAP reader and two caches receive the symbol and settings and are refreshed on each timer tick.
 * Index, price and pixel conversions read two dictionaries that are swapped in under
 * ObjectSynchronizer.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Utils;
	using TimeZone = TradingPlatform.BusinessLayer.TimeZone;
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Plugins.Renderers.LadderView.Model;
	using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
	using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
	using TradingPlatform.PresentationLayer.Renderers.Chart;
	using TradingPlatform.PresentationLayer.Renderers.LadderView;
	using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;

	/// <summary>
	/// Holds the ladder state for one symbol. RecalculateItems returns early while Tick_Top is
	/// still NaN, so something must position the ladder first (ResetScale, scrolling or centering).
	/// </summary>
	public class DOMDataModelBase :
		Level2ModelBase
	{
		#region Constants

		/// <summary>
		/// Used as the tick distance above which ProcessCenterAnimation queues a single jump
		/// instead of steps, and as the maximum of the CutDigitsCount setting.
		/// </summary>
		private const int TickHeightPixelMax = 100;

		/// <summary>
		/// Used as the default for NumberOfLevels and CenteringTicks, and as the upper clamp of the
		/// animation multiplier, which keeps that multiplier within 1..10.
		/// </summary>
		private const int TickHeightPixelMin = 10;

		private const int animationMultiplierMin = 3;
		#endregion

		#region Properties

		/// <summary>
		/// Starts as NaN. RecalculateItems and CalculateAtoCentrValue do nothing until a real price
		/// is assigned.
		/// </summary>
		private double _tickTop = double.NaN;

		public double Tick_Top
		{
			get => _tickTop;
			// Scrolled is raised before the field changes, with the new value as the first
			// argument and the old value as the second, so a handler that reads Tick_Top still
			// sees the old top.
			set
			{
				_scrolled?.Invoke(value, _tickTop);
				_tickTop = value;
			}
		}

		/// <summary>
		/// Price of the last row built by RecalculateItems, written under the lock.
		/// CalculateCenterDirection compares one tick below the bid against it.
		/// </summary>
		private double _TickBottom;

		public double TickBottom
		{
			get => _TickBottom;
			private set => _TickBottom = value;
		}

		public double VwapValue
		{
			get
			{
				// Returns NaN when the reader is null. Otherwise it returns whatever the reader
				// reports as its current VWAP.
				return this.vwapIndicatorDataReader?.CurrentVwap ?? double.NaN;
			}
		}

		/// <summary>
		/// Bid-side aggregates, filled from the Bids collection by RecalculateItems. Each minimum
		/// reports 0 when that side of the book is empty.
		/// </summary>
		private double _BidsTotal;

		public double BidsTotal
		{
			get => _BidsTotal;
			private set => _BidsTotal = value;
		}

		private double _MaxBidSize;

		public double MaxBidSize
		{
			get => _MaxBidSize;
			private set => _MaxBidSize = value;
		}

		private double _MinBidSize;

		public double MinBidSize
		{
			get => _MinBidSize;
			private set => _MinBidSize = value;
		}

		/// <summary>
		/// Ask-side aggregates, filled from the Asks collection. The loop that computes them uses
		/// locals named top...Bid, but it writes only these Ask properties.
		/// </summary>
		private double _AsksTotal;

		public double AsksTotal
		{
			get => _AsksTotal;
			private set => _AsksTotal = value;
		}

		private double _MaxAskSize;

		public double MaxAskSize
		{
			get => _MaxAskSize;
			private set => _MaxAskSize = value;
		}

		private double _MinAskSize;

		public double MinAskSize
		{
			get => _MinAskSize;
			private set => _MinAskSize = value;
		}

		/// <summary>
		/// Order counts per level (NumberOrders), summed and bounded per side in the same way as
		/// the sizes.
		/// </summary>
		private double _BidsCountTotal;

		public double BidsCountTotal
		{
			get => _BidsCountTotal;
			private set => _BidsCountTotal = value;
		}

		private double _MaxBidCount;

		public double MaxBidCount
		{
			get => _MaxBidCount;
			private set => _MaxBidCount = value;
		}

		private double _MinBidCount;

		public double MinBidCount
		{
			get => _MinBidCount;
			private set => _MinBidCount = value;
		}

		private double _AsksCountTotal;

		public double AsksCountTotal
		{
			get => _AsksCountTotal;
			private set => _AsksCountTotal = value;
		}

		private double _MaxAskCount;

		public double MaxAskCount
		{
			get => _MaxAskCount;
			private set => _MaxAskCount = value;
		}

		private double _MinAskCount;

		public double MinAskCount
		{
			get => _MinAskCount;
			private set => _MinAskCount = value;
		}

		/// <summary>
		/// Money per level is Price × Size converted through decimal. For example, 100.25 × 3 gives
		/// 300.75, which is added to the total and checked against max and min.
		/// </summary>
		private double _BidsMoneyTotal;

		public double BidsMoneyTotal
		{
			get => _BidsMoneyTotal;
			private set => _BidsMoneyTotal = value;
		}

		private double _MaxBidMoney;

		public double MaxBidMoney
		{
			get => _MaxBidMoney;
			private set => _MaxBidMoney = value;
		}

		private double _MinBidMoney;

		public double MinBidMoney
		{
			get => _MinBidMoney;
			private set => _MinBidMoney = value;
		}

		private double _AsksMoneyTotal;

		public double AsksMoneyTotal
		{
			get => _AsksMoneyTotal;
			private set => _AsksMoneyTotal = value;
		}

		private double _MaxAskMoney;

		public double MaxAskMoney
		{
			get => _MaxAskMoney;
			private set => _MaxAskMoney = value;
		}

		private double _MinAskMoney;

		public double MinAskMoney
		{
			get => _MinAskMoney;
			private set => _MinAskMoney = value;
		}

		/// <summary>
		/// Null means the default container. The getter substitutes
		/// DefaultSessionsContainer.Instance, but sessionHighLowReader receives the raw value, null
		/// included.
		/// </summary>
		private ISessionsContainer _sessionsContainer;

		public ISessionsContainer SessionsContainer
		{
			get => _sessionsContainer ?? DefaultSessionsContainer.Instance;

			// Assigning the same instance returns early, so no reload and no SessionChanged event
			// happen. Otherwise the reader gets the container first, and SubscribeToSessionChanges
			// then reloads it and raises SessionChanged.
			set
			{
				if (_sessionsContainer == value)
				{
					return;
				}

				_sessionsContainer = value;
				this.sessionHighLowReader.SessionsContainer = _sessionsContainer;
				this.SubscribeToSessionChanges();
			}
		}

		private Action _sessionChanged;

		public event Action SessionChanged
		{
			// Lock-free subscribe: read the current delegate, combine it with the new handler, and
			// store the result only if no other thread replaced the delegate meanwhile.
			// CompareExchange returns the value it found; a mismatch with preValue means the race
			// was lost, and the loop retries from the fresh value.
			add
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _sessionChanged;
					var newValue = (Action)Delegate.Combine(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _sessionChanged, newValue, preValue);
				}
				while (preValue != comparand);
			}

			// Same retry loop using Delegate.Remove. Removing a handler that isn't present leaves
			// the invocation list as it was.
			remove
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _sessionChanged;
					var newValue = (Action)Delegate.Remove(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _sessionChanged, newValue, preValue);
				}
				while (preValue != comparand);
			}
		}

		private bool _cutPrice;

		public bool CutPrice
		{
			get => _cutPrice;
			set => _cutPrice = value;
		}

		/// <summary>
		/// Shown in settings only while CutPrice is true, with a range of 0 to 100.
		/// </summary>
		private int _cutDigitsCount;

		public int CutDigitsCount
		{
			get => _cutDigitsCount;
			set => _cutDigitsCount = value;
		}

		/// <summary>
		/// Holds default whenever the chosen zone equals the platform's selected zone, so the
		/// getter keeps following later changes to the selected zone instead of pinning an old
		/// copy.
		/// </summary>
		private TimeZone _timeZone;

		public TimeZone CurrentTimeZone
		{
			get
			{
				if (_timeZone == default) //for cases if timeZone is null
				{
					return Core.Instance.TimeUtils.SelectedTimeZone;
				}

				return _timeZone;
			}

			set
			{
				//we don't need to store selected timezone
				if (value.TimeZoneInfo.Id == Core.Instance.TimeUtils.SelectedTimeZone.TimeZoneInfo.Id)
				{
					_timeZone = default;
				}
				else
				{
					_timeZone = value;
				}

				// TimeZoneChanged fires on every assignment, even when the stored value ends up
				// the same.
				_TimeZoneChanged?.Invoke();
			}
		}

		private Action _TimeZoneChanged;

		/// <summary>
		/// Raised only by the CurrentTimeZone setter.
		/// </summary>
		public event Action TimeZoneChanged
		{
			add
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _TimeZoneChanged;
					var newValue = (Action)Delegate.Combine(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _TimeZoneChanged, newValue, preValue);
				}
				while (preValue != comparand);
			}

			remove
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _TimeZoneChanged;
					var newValue = (Action)Delegate.Remove(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _TimeZoneChanged, newValue, preValue);
				}
				while (preValue != comparand);
			}
		}

		private DeltaCalculationTypeWithDefault _deltaCalculationType = DeltaCalculationTypeWithDefault.Default;

		public DeltaCalculationTypeWithDefault DeltaCalculationType
		{
			get
			{
				return _deltaCalculationType;
			}

			// In the constructor this setter runs before RecentCumulativeLevelsCache exists, which
			// is why the null check is needed; the cache is then built with the same value.
			set
			{
				_deltaCalculationType = value;

				if (this.RecentCumulativeLevelsCache != null)
				{
					this.RecentCumulativeLevelsCache.DeltaCalculation = value;
				}

				_DeltaCalculationTypeChanged?.Invoke();
			}
		}

		private Action _DeltaCalculationTypeChanged;

		/// <summary>
		/// Raised on every DeltaCalculationType assignment, after the cache has received the new
		/// value.
		/// </summary>
		public event Action DeltaCalculationTypeChanged
		{
			add
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _DeltaCalculationTypeChanged;
					var newValue = (Action)Delegate.Combine(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _DeltaCalculationTypeChanged, newValue, preValue);
				}
				while (preValue != comparand);
			}

			remove
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _DeltaCalculationTypeChanged;
					var newValue = (Action)Delegate.Remove(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _DeltaCalculationTypeChanged, newValue, preValue);
				}
				while (preValue != comparand);
			}
		}

		private double _volumeAnalysisFilterVolume = default;

		public double VolumeAnalysisFilterVolume
		{
			get
			{
				return _volumeAnalysisFilterVolume;
			}

			// Exact double comparison: assigning the same value again raises nothing.
			set
			{
				if (_volumeAnalysisFilterVolume != value)
				{
					_volumeAnalysisFilterVolume = value;

					_VolumeOfBidsAsksFilterChanged?.Invoke();
				}
			}
		}

		private Action _VolumeOfBidsAsksFilterChanged;

		/// <summary>
		/// Fired by the VolumeAnalysisFilterVolume setter, only when the value actually changes.
		/// </summary>
		public event Action FilteredVolumeChanged
		{
			add
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _VolumeOfBidsAsksFilterChanged;
					var newValue = (Action)Delegate.Combine(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _VolumeOfBidsAsksFilterChanged, newValue, preValue);
				}
				while (preValue != comparand);
			}

			remove
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _VolumeOfBidsAsksFilterChanged;
					var newValue = (Action)Delegate.Remove(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _VolumeOfBidsAsksFilterChanged, newValue, preValue);
				}
				while (preValue != comparand);
			}
		}

		/// <summary>
		/// Handlers receive the new top and then the old top, in the order the Tick_Top setter
		/// passes them.
		/// </summary>
		private Action<double, double> _scrolled;

		public event Action<double, double> Scrolled
		{
			add
			{
				Action<double, double> preValue;
				Action<double, double> comparand;

				do
				{
					preValue = _scrolled;
					var newValue = (Action<double, double>)Delegate.Combine(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _scrolled, newValue, preValue);
				}
				while (preValue != comparand);
			}

			remove
			{
				Action<double, double> preValue;
				Action<double, double> comparand;

				do
				{
					preValue = _scrolled;
					var newValue = (Action<double, double>)Delegate.Remove(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _scrolled, newValue, preValue);
				}
				while (preValue != comparand);
			}
		}

		/// <summary>
		/// Together with keepInView, encodes AutoCenteringMode: off means NoCentering; on without
		/// keepInView means AutoCentering; on with keepInView means KeepInView.
		/// </summary>
		private bool _AutoCenter;

		private bool AutoCenter
		{
			get => _AutoCenter;
			// AutocenterChanged fires on every assignment. When the assignment comes from the
			// AutoCenteringMode setter, it fires before AutoCenteringModeChanged.
			set
			{
				_AutoCenter = value;
				_Autocenter?.Invoke();
			}
		}

		public AutoCenteringMode AutoCenteringMode
		{
			get
			{
				if (!AutoCenter)
				{
					return AutoCenteringMode.NoCentering;
				}

				return !keepInView ? AutoCenteringMode.AutoCentering : AutoCenteringMode.KeepInView;
			}

			// keepInView is written before AutoCenter, so AutocenterChanged handlers already see
			// the final mode. A value outside the three cases changes nothing but still raises
			// AutoCenteringModeChanged.
			set
			{
				switch (value)
				{
					case AutoCenteringMode.NoCentering:
						keepInView = false;
						AutoCenter = false;
						break;

					case AutoCenteringMode.AutoCentering:
						keepInView = false;
						AutoCenter = true;
						break;

					case AutoCenteringMode.KeepInView:
						keepInView = true;
						AutoCenter = true;
						break;
				}

				_autoCenteringModeChanged?.Invoke();
			}
		}

		private Action _autoCenteringModeChanged;

		public event Action AutoCenteringModeChanged
		{
			add
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _autoCenteringModeChanged;
					var newValue = (Action)Delegate.Combine(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _autoCenteringModeChanged, newValue, preValue);
				}
				while (preValue != comparand);
			}

			remove
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _autoCenteringModeChanged;
					var newValue = (Action)Delegate.Remove(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _autoCenteringModeChanged, newValue, preValue);
				}
				while (preValue != comparand);
			}
		}

		/// <summary>
		/// Stride of the keep-in-view animation: ProcessCenterAnimation enqueues every N-th tick
		/// step plus the final step.
		/// </summary>
		private int _autoCenteringAnimationMultiplier;

		private int AutoCenteringAnimationMultiplier
		{
			get => _autoCenteringAnimationMultiplier;
			// Clamped to 1..10, so 0 becomes 1 and 25 becomes 10. This keeps the modulo in
			// ProcessCenterAnimation from dividing by zero.
			set => _autoCenteringAnimationMultiplier = Math.Clamp(value, 1, TickHeightPixelMin);
		}

		/// <summary>
		/// Supplies extra prices shown inside a collapsed spread. When it is null and
		/// CollapseSpread is on, no spread rows appear.
		/// </summary>
		internal IShowInSpread ShowInSpread { get; }

		/// <summary>
		/// These four values are the keep-in-view triggers checked in TickAsync. One fires after
		/// CenteringTime seconds; the other fires after CenteringTicks consecutive trades that
		/// share a tick direction.
		/// </summary>
		public bool UseCenteringByTime { get; set; }

		public bool UseCenteringByTicks { get; set; }

		public int CenteringTime { get; set; }

		public int CenteringTicks { get; set; }

		private Action _NeedCentering;

		/// <summary>
		/// Raised by TickAsync when one of the keep-in-view triggers fires.
		/// </summary>
		public event Action NeedCentering
		{
			add
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _NeedCentering;
					var newValue = (Action)Delegate.Combine(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _NeedCentering, newValue, preValue);
				}
				while (preValue != comparand);
			}

			remove
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _NeedCentering;
					var newValue = (Action)Delegate.Remove(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _NeedCentering, newValue, preValue);
				}
				while (preValue != comparand);
			}
		}

		private Action _Autocenter;

		public event Action AutocenterChanged
		{
			add
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _Autocenter;
					var newValue = (Action)Delegate.Combine(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _Autocenter, newValue, preValue);
				}
				while (preValue != comparand);
			}

			remove
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _Autocenter;
					var newValue = (Action)Delegate.Remove(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _Autocenter, newValue, preValue);
				}
				while (preValue != comparand);
			}
		}

		/// <summary>
		/// RecalculateItems computes this twice: once before auto-centering, using the previous
		/// TickBottom, and again after the new rows have set TickBottom.
		/// </summary>
		public ScalperAutocenterDirection CenterDirection;

		private bool _CollapseSpread;

		public bool CollapseSpread
		{
			get => _CollapseSpread;
			// CollapseSpreadChanged fires on every set. When this flag is on, RecalculateItems
			// skips the empty spread rows and Center-type centering aims at the ask.
			set
			{
				_CollapseSpread = value;
				_CollapseSpreadChanged?.Invoke();
			}
		}

		private Action _CollapseSpreadChanged;

		public event Action CollapseSpreadChanged
		{
			add
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _CollapseSpreadChanged;
					var newValue = (Action)Delegate.Combine(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _CollapseSpreadChanged, newValue, preValue);
				}
				while (preValue != comparand);
			}

			remove
			{
				Action preValue;
				Action comparand;

				do
				{
					preValue = _CollapseSpreadChanged;
					var newValue = (Action)Delegate.Remove(preValue, value);
					comparand = System.Threading.Interlocked.CompareExchange(ref _CollapseSpreadChanged, newValue, preValue);
				}
				while (preValue != comparand);
			}
		}

		public double CorrectLastPrice
		{
			get
			{
				// With a custom tick size, the last price rounded to that tick is used, so it can
				// equal a ladder row price. For example, with a 0.25 tick a last of 100.30 is
				// matched against the row its rounding lands on.
				return UseCustomTickSize ? this.lastWithCustomTickSize : this.currentLast;
			}
		}

		public double CorrectPrevSettlementPrice
		{
			get
			{
				// Rounded on every read rather than stored in rounded form.
				return UseCustomTickSize ? Symbol.RoundPriceToTickSize(this.currentPrevSettlementPrice, CustomTickSize) : this.currentPrevSettlementPrice;
			}
		}

		private double _CurrentSize;

		/// <summary>
		/// Size of the most recent trade, or of the last seeded from a symbol snapshot or day bar.
		/// </summary>
		public double CurrentSize
		{
			get => _CurrentSize;
			private set => _CurrentSize = value;
		}

		private TradePriceDirection _CurrentPriceDirection;

		/// <summary>
		/// Up, Down or NoChanged, from comparing each new last price with the previous one.
		/// </summary>
		public TradePriceDirection CurrentPriceDirection
		{
			get => _CurrentPriceDirection;
			private set => _CurrentPriceDirection = value;
		}

		private int _NumberOfLevels;

		/// <summary>
		/// Passed as LevelsCount in the order-book request. Defaults to 10.
		/// </summary>
		public int NumberOfLevels
		{
			get => _NumberOfLevels;
			private set => _NumberOfLevels = value;
		}

		public override Symbol Symbol
		{
			// The order matters here. Handlers on the old symbol are removed first. PiqType is
			// parked at None and restored last, so the PiqType setter builds a fresh
			// position-in-queue calculator only after all readers and caches point at the new
			// symbol; if the saved type was None, nothing is rebuilt.
			set
			{
				this.UnsubscribeSymbol(base.Symbol); //for case when symbol is changed in settings

				var tempPiqType = this.PiqType; //to prevent InvalidateLocal due to changing inside in Symbol assigning
				this.PiqType = PositionInQueueType.None;
				base.Symbol = value;

				// Resets both keep-in-view triggers, so the trade count and the timer start fresh
				// for the new symbol.
				this.sameDirectionLastsCount = default;
				this.lastTimeTick = Core.Instance.TimeUtils.DateTimeUtcNow;

				// Seeds the last price and size from the symbol's snapshot, or NaN when there is
				// none, so Last marks and price direction don't carry over from the previous
				// symbol.
				if (value != null && !double.IsNaN(value.Last))
				{
					this.OnSymbolNewLast(value.Last, value.LastSize, default);
				}
				else
				{
					this.OnSymbolNewLast(double.NaN, double.NaN, default);
				}

				// Previous settlement is seeded the same way, with NaN when the symbol has none.
				if (value != null && !double.IsNaN(value.PrevSettlement))
				{
					this.OnSymbolNewDayBar(value.PrevSettlement);
				}
				else
				{
					this.OnSymbolNewDayBar(double.NaN);
				}

				// Cleared after seeding, so day-bar updates can keep supplying the last price
				// until a real trade arrives.
				this.receivedNewSymbolLast = default;
				this.SubscribeSymbol();

				//to be sure that current sessions container is the same as symbol sessions container in case we can switch sessions in settings
				if (this.calculateSessionHighLowBySymbol)
				{
					this.SessionsContainer = value?.FindSessionsContainer();
				}

				// All readers and caches get the new symbol. The session reader reloads
				// asynchronously; until it has data, RecalculateItems marks no session high or
				// low.
				this.vwapIndicatorDataReader.CurrentSymbol = value;
				this.sessionHighLowReader.Symbol = value;
				this.sessionHighLowReader.ReloadAsync();

				this.RecentCumulativeLevelsCache.CurrentSymbol = value;
				this.LiquidityChangesCache.CurrentSymbol = value;

				this.PiqType = tempPiqType;
			}
		}

		/// <summary>
		/// Either pause flag stops ProcessCenterAnimation from queuing any steps.
		/// </summary>
		public bool PauseScrollAnimation { get; set; } = false;

		public bool PauseScrollAnimationWhenUnfocused { get; set; } = false;

		internal RecentCumulativeLevelsCache RecentCumulativeLevelsCache { get; private set; }

		internal LiquidityChangesCache LiquidityChangesCache { get; private set; }

		/// <summary>
		/// True while the VWAP reader is still loading.
		/// </summary>
		public bool IsIndicatorModeActive => IsVwapLoading;

		public bool ReduceOnlyMode { get; set; } = false;

		public bool MarkPriceMode { get; set; } = false;

		public bool IsVwapLoading => this.vwapIndicatorDataReader.IsLoading;

		private PositionInQueueType _PiqType;

		/// <summary>
		/// Any change disposes the current calculator and creates a new one through
		/// PositionInQueueCalculatorBase.Create. Assigning an equal value returns early, so nothing
		/// is rebuilt.
		/// </summary>
		private PositionInQueueType PiqType
		{
			get => _PiqType;
			set
			{
				if (_PiqType == value)
				{
					return;
				}

				_PiqType = value;

				if (this.PositionInQueueCalculator != null)
				{
					this.PositionInQueueCalculator.Dispose();
				}

				this.PositionInQueueCalculator = PositionInQueueCalculatorBase.Create(_PiqType, this);
			}
		}

		internal PositionInQueueDisplayingType PositionInQueueDisplayingType { get; set; }

		internal PositionInQueueCalculatorBase PositionInQueueCalculator { get; private set; }

		private bool _GetMBOBidItems;

		internal bool GetMBOBidItems
		{
			get => _GetMBOBidItems;
			set => _GetMBOBidItems = value;
		}

		private bool _GetMBOAskItems;

		internal bool GetMBOAskItems
		{
			get => _GetMBOAskItems;
			set => _GetMBOAskItems = value;
		}

		private bool _GetMBOBidAskItems;

		internal bool GetMBOBidAskItems
		{
			get => _GetMBOBidAskItems;
			set => _GetMBOBidAskItems = value;
		}

		/// <summary>
		/// True when any MBO flag is set, or when the position-in-queue type is one of the four
		/// volume-based types. None and MicroPrice don't request per-order items.
		/// </summary>
		private bool GetMBOItems
		{
			get => GetMBOBidItems
				|| GetMBOAskItems
				|| GetMBOBidAskItems

				|| PiqType == PositionInQueueType.MaxVolume
				|| PiqType == PositionInQueueType.MedianVolume
				|| PiqType == PositionInQueueType.AverageVolume
				|| PiqType == PositionInQueueType.RealOrdersVolume;
		}

		/// <summary>
		/// Both this property and HighLowBySessionHistoryType trigger a reader reload on every set,
		/// even when the value is unchanged.
		/// </summary>
		internal bool CalculateHighLowBySession
		{
			get => this.sessionHighLowReader.Enable;

			set
			{
				this.sessionHighLowReader.Enable = value;
				this.sessionHighLowReader.ReloadAsync();
			}
		}

		internal ChartHistoryType HighLowBySessionHistoryType
		{
			get => this.sessionHighLowReader.HistoryType;

			set
			{
				this.sessionHighLowReader.HistoryType = value;
				this.sessionHighLowReader.ReloadAsync();
			}
		}

		#endregion

		#region Fields

		/// <summary>
		/// Defaults to 0.1; ResetScale replaces it with the symbol's tick size, or 0 when there is
		/// no data. Here it only serves as a zero guard in CalculateTickTopWithScalperHeight.
		/// </summary>
		public double Tick_Value = 0.1;

		internal bool recalculatedOrDisposedComplete;

		/// <summary>
		/// Last top price that ProcessCenterAnimation put on animationQueue.
		/// </summary>
		private double animationPrice;

		/// <summary>
		/// Selects the price that centering aims at: the bid, the ask, or the center.
		/// </summary>
		private ScalperAutoCenterType autoCenterType;

		private bool keepInView;

		/// <summary>
		/// True when high/low sessions follow the symbol's own container; false when a custom
		/// session is pinned in settings.
		/// </summary>
		private bool calculateSessionHighLowBySymbol;

		/// <summary>
		/// Start of the current CenteringTime interval. It is reset on symbol change and each time
		/// the time trigger fires.
		/// </summary>
		private DateTime lastTimeTick;

		/// <summary>
		/// Number of consecutive trades whose TickDirection matched the previous trade's. It is
		/// reset when the direction changes, on symbol change, and when the tick trigger fires.
		/// </summary>
		private int sameDirectionLastsCount;

		private TickDirection tickDirection;

		private double currentLast;

		private double lastWithCustomTickSize;

		private double currentPrevSettlementPrice;

		/// <summary>
		/// Set by the first live trade. Until then, day-bar updates may supply the last price.
		/// </summary>
		private bool receivedNewSymbolLast;

		private readonly SessionHighLowReaderBySession sessionHighLowReader;

		private Plugins.Scalper.ScalperVwapIndicator vwapIndicatorDataReader;

		/// <summary>
		/// Row index to price, and price to row index, for the rows of the latest recalculation.
		/// Both are replaced as whole objects under ObjectSynchronizer and never edited in place.
		/// </summary>
		private Dictionary<int, double> indexToPriceDictionary;

		private Dictionary<double, int> priceToIndexDictionary;
		#endregion

		/// <summary>
		/// DeltaCalculationType is set before RecentCumulativeLevelsCache exists, and the cache is
		/// then built with that value. The global custom-session handlers attached here are removed
		/// only in Dispose.
		/// </summary>
		public DOMDataModelBase(IShowInSpread showInSpread)
		{
			this.ShowInSpread = showInSpread;

			this.indexToPriceDictionary = new Dictionary<int, double>();
			this.priceToIndexDictionary = new Dictionary<double, int>();

			this.currentLast = double.NaN;

			this.NumberOfLevels = TickHeightPixelMin;

			this.currentPrevSettlementPrice = double.NaN;

			this.DeltaCalculationType = DeltaCalculationTypeWithDefault.Default;
			this.autoCenterType = ScalperAutoCenterType.Center;
			this.AutoCenteringAnimationMultiplier = 1;

			this.calculateSessionHighLowBySymbol = true;

			this.UseCenteringByTime = false;
			this.UseCenteringByTicks = false;
			this.CenteringTime = 15;
			this.CenteringTicks = TickHeightPixelMin;
			this.tickDirection = default;

			Core.Instance.CustomSessions.Updated += this.KeepCustomSessionIsCurrent;
			Core.Instance.CustomSessions.Assignments.Updated += this.OnCustomSessionsAssignmentsUpdated;

			this.sessionHighLowReader = new SessionHighLowReaderBySession();

			this.RecentCumulativeLevelsCache = new RecentCumulativeLevelsCache(this, this.DeltaCalculationType);
			this.LiquidityChangesCache = new LiquidityChangesCache(this);

			this.PositionInQueueDisplayingType = PositionInQueueDisplayingType.Column;

			// The VWAP reader is built with this model and gets its settings initialized right
			// away, so Settings and the Symbol setter can use it.
			this.vwapIndicatorDataReader = new Plugins.Scalper.ScalperVwapIndicator(this);
			this.vwapIndicatorDataReader.InitSettings();
		}

		#region Override methods

		/// <summary>
		/// Rebuilds Items in order: fetch the aggregated book, compute per-side stats, set best
		/// bid/ask and high/low, optionally re-center, then lay rows from Tick_Top downward (asks,
		/// then spread, then bids) until TickOnScalperCount rows exist. Any exception is logged and
		/// the previous Items stay in place.
		/// </summary>
		public override void RecalculateItems()
		{
			try
			{
				if (double.IsNaN(Tick_Top))
				{
					return;
				}

				// A missing symbol, or one in the Fake state, leaves the previous rows untouched.
				if (Symbol == null || Symbol.State == BusinessObjectState.Fake)
				{
					return;
				}

				var data = new List<ScalperDataItemBase>();
				// maxSize restarts from zero, then is raised by every book level on both sides and
				// by every row built below.
				this.maxSize = default;

				// Requests exact aggregation at the custom tick when one is set, otherwise at the
				// symbol tick. Cumulative totals and imbalance percentages are included so each
				// row can copy them.
				DepthOfMarketAggregatedCollections depthOfMarketAggregatedCollections = Symbol.DepthOfMarket.GetDepthOfMarketAggregatedCollections(new GetDepthOfMarketParameters()
				{
					GetLevel2ItemsParameters = new GetLevel2ItemsParameters
					{
						AggregateMethod = AggregateMethod.Exact,
						CustomTickSize = CustomTickSize.IsNanOrDefault() ? Symbol.TickSize : CustomTickSize,
						CalculateCumulative = true,
						LevelsCount = NumberOfLevels,
						ImplicitOrderBookType = SupportImpliedBook ? BookType : ImplicitOrderBookType.None,
						GetMBOItems = this.GetMBOItems,
					},

					CalculateImbalancePercent = true
				});

				// Element 0 of this collection also serves below as the best ask. The stats loop
				// uses locals named top...Bid, but they describe the asks.
				var topData = depthOfMarketAggregatedCollections.Asks;

				var topTotalBidsSize = 0d;
				var topMaxBidSize = 0d;
				// The minimums start at double.MaxValue so the first level replaces them. An
				// empty book reports 0.
				var topMinBidSize = double.MaxValue;

				var topAllBidsCount = 0d;
				var topMaxBidCount = 0d;
				var topMinBidCount = double.MaxValue;

				var topTotalBidsMoney = 0d;
				var topMaxBidMoney = 0d;
				var topMinBidMoney = double.MaxValue;

				foreach (Level2Item item in topData)
				{
					if (this.maxSize < item.Size)
					{
						this.maxSize = item.Size;
					}

					topTotalBidsSize = topTotalBidsSize + item.Size;

					if (topMaxBidSize < item.Size)
					{
						topMaxBidSize = item.Size;
					}

					if (topMinBidSize > item.Size)
					{
						topMinBidSize = item.Size;
					}

					if (this.maxCount < item.NumberOrders)
					{
						this.maxCount = item.NumberOrders;
					}

					topAllBidsCount = topAllBidsCount + item.NumberOrders;

					if (topMaxBidCount < item.NumberOrders)
					{
						topMaxBidCount = item.NumberOrders;
					}

					if (topMinBidCount > item.NumberOrders)
					{
						topMinBidCount = item.NumberOrders;
					}

					// Price × Size goes through decimal to drop binary float noise. For example,
					// 0.1 × 3 is 0.30000000000000004 as a double and becomes 0.3.
					var val = (double)(decimal)(item.Price * item.Size);

					topTotalBidsMoney = topTotalBidsMoney + val;

					if (topMaxBidMoney < val)
					{
						topMaxBidMoney = val;
					}

					if (topMinBidMoney > val)
					{
						topMinBidMoney = val;
					}
				}

				this.AsksTotal = topTotalBidsSize;
				this.MaxAskSize = topMaxBidSize;
				// An empty side leaves the double.MaxValue sentinel in place, and it is reported
				// as 0.
				this.MinAskSize = topMinBidSize == double.MaxValue ? 0d : topMinBidSize;

				this.AsksCountTotal = topAllBidsCount;
				this.MaxAskCount = topMaxBidCount;
				this.MinAskCount = topMinBidCount == double.MaxValue ? 0d : topMinBidCount;

				this.AsksMoneyTotal = topTotalBidsMoney;
				this.MaxAskMoney = topMaxBidMoney;
				this.MinAskMoney = topMinBidMoney == double.MaxValue ? 0d : topMinBidMoney;

				// The bid side is accumulated the same way. bottomData[0] then supplies the best
				// bid.
				var bottomData = depthOfMarketAggregatedCollections.Bids;

				var bottomTotalBidsSize = 0d;
				var bottomMaxBidSize = 0d;
				var bottomMinBidSize = double.MaxValue;

				var bottomAllBidsCount = 0d;
				var bottomMaxBidCount = 0d;
				var bottomMinBidCount = double.MaxValue;

				var bottomTotalBidsMoney = 0d;
				var bottomMaxBidMoney = 0d;
				var bottomMinBidMoney = double.MaxValue;

				foreach (Level2Item item in bottomData)
				{
					if (this.maxSize < item.Size)
					{
						this.maxSize = item.Size;
					}

					bottomTotalBidsSize = bottomTotalBidsSize + item.Size;

					if (bottomMaxBidSize < item.Size)
					{
						bottomMaxBidSize = item.Size;
					}

					if (bottomMinBidSize > item.Size)
					{
						bottomMinBidSize = item.Size;
					}

					if (this.maxCount < item.NumberOrders)
					{
						this.maxCount = item.NumberOrders;
					}

					bottomAllBidsCount = bottomAllBidsCount + item.NumberOrders;

					if (bottomMaxBidCount < item.NumberOrders)
					{
						bottomMaxBidCount = item.NumberOrders;
					}

					if (bottomMinBidCount > item.NumberOrders)
					{
						bottomMinBidCount = item.NumberOrders;
					}

					var val = (double)(decimal)(item.Price * item.Size);

					bottomTotalBidsMoney = bottomTotalBidsMoney + val;

					if (bottomMaxBidMoney < val)
					{
						bottomMaxBidMoney = val;
					}

					if (bottomMinBidMoney > val)
					{
						bottomMinBidMoney = val;
					}
				}

				this.BidsTotal = bottomTotalBidsSize;
				this.MaxBidSize = bottomMaxBidSize;
				this.MinBidSize = bottomMinBidSize == double.MaxValue ? 0d : bottomMinBidSize;

				this.BidsCountTotal = bottomAllBidsCount;
				this.MaxBidCount = bottomMaxBidCount;
				this.MinBidCount = bottomMinBidCount == double.MaxValue ? 0d : bottomMinBidCount;

				this.BidsMoneyTotal = bottomTotalBidsMoney;
				this.MaxBidMoney = bottomMaxBidMoney;
				this.MinBidMoney = bottomMinBidMoney == double.MaxValue ? 0d : bottomMinBidMoney;

				// Best bid comes from the top book level, else from the quote rounded to the
				// active tick, else 0, so the comparisons below still have a number to use.
				if (bottomData.Length != 0)
				{
					CurrentBid = bottomData[0].Price;
				}
				else if (!double.IsNaN(Symbol.Bid))
				{
					CurrentBid = CustomTickSize.IsNanOrDefault() ? Symbol.RoundPriceToTickSize(Symbol.Bid) :
						Symbol.RoundPriceToTickSize(Symbol.Bid, CustomTickSize);
				}
				else
				{
					CurrentBid = 0;
				}

				// The book ask is rounded to the symbol tick here, and again to the custom tick
				// just below when one is set.
				if (topData.Length != 0)
				{
					this.CurrentAsk = Symbol.RoundPriceToTickSize(topData[0].Price);
				}
				else if (!double.IsNaN(Symbol.Ask))
				{
					CurrentAsk = CustomTickSize.IsNanOrDefault() ? Symbol.RoundPriceToTickSize(Symbol.Ask) :
						Symbol.RoundPriceToTickSize(Symbol.Ask, CustomTickSize);
				}
				else
				{
					CurrentAsk = 0;
				}

				if (!CustomTickSize.IsNanOrDefault())
				{
					CurrentAsk = Symbol.RoundPriceToTickSize(CurrentAsk, CustomTickSize);
				}

				// The session reader takes precedence when it is enabled. With NoData, high and
				// low are NaN, no row price equals NaN, and no High or Low mark appears. Otherwise
				// the symbol's own High and Low are rounded to the active tick.
				if (this.sessionHighLowReader.Enable)
				{
					if (!this.sessionHighLowReader.NoData)
					{
						CurrentHigh = CustomTickSize.IsNanOrDefault() ? Symbol.RoundPriceToTickSize(this.sessionHighLowReader.CurrentHigh) :
						Symbol.RoundPriceToTickSize(this.sessionHighLowReader.CurrentHigh, CustomTickSize);

						CurrentLow = CustomTickSize.IsNanOrDefault() ? Symbol.RoundPriceToTickSize(this.sessionHighLowReader.CurrentLow) :
						Symbol.RoundPriceToTickSize(this.sessionHighLowReader.CurrentLow, CustomTickSize);
					}
					else
					{
						CurrentHigh = double.NaN;
						CurrentLow = double.NaN;
					}
				}
				else
				{
					CurrentHigh = CustomTickSize.IsNanOrDefault() ? Symbol.RoundPriceToTickSize(Symbol.High) :
						Symbol.RoundPriceToTickSize(Symbol.High, CustomTickSize);

					CurrentLow = CustomTickSize.IsNanOrDefault() ? Symbol.RoundPriceToTickSize(Symbol.Low) :
						Symbol.RoundPriceToTickSize(Symbol.Low, CustomTickSize);
				}

				// A locked book would put bid and ask on the same row, so the ask is moved by a
				// step count of 1 through Symbol.Ceil to keep them apart.
				if (CurrentBid == CurrentAsk)
				{
					CurrentAsk = (double)Symbol.Ceil(CurrentAsk, 1m, true, CustomTickSize);
				}

				// This direction uses the TickBottom of the previous build, because the new rows
				// don't exist yet.
				this.CenterDirection = CalculateCenterDirection(GetCenterPrice());

				// Auto-centering may move Tick_Top here, which is why top is read only after this
				// step.
				if (AutoCenter)
				{
					CalculateAtoCentrValue();
				}

				var top = Tick_Top;
				// bottom is TickOnScalperCount steps below top: the lowest price that can appear
				// on screen.
				var bottom = GetScalperBottomSafe();

				// A zero top or bottom (after ResetScale with no data, for example) stops here,
				// after the stats and best prices have already been updated.
				if (Symbol.State == BusinessObjectState.Fake
					|| top == default || bottom == default)
				{
					return;
				}

				// Asks are built upward from the higher of the best ask and bottom, so ask prices
				// below the window are skipped. topIndex walks topData in step with the price
				// loop; a -1 from FindIndex means no level at or above from, so every ask row
				// comes out empty.
				var from = Math.Max(CurrentAsk, bottom);
				var topDataCount = topData.Length;
				var topIndex = Array.FindIndex(topData, item => item.Price >= from);
				if (topIndex == -1)
				{
					topIndex = topDataCount;
				}
				// Prices go through decimal at each step, so repeated tick additions still equal
				// book prices. For example, 1.1 + 0.1 is 1.2000000000000002 as a double, becomes
				// 1.2, and matches the level.
				for (var curPrice = from; (double)(decimal)curPrice <= top; curPrice += this.Tick_ValueFunc(curPrice, VariableTickMovemementType.Right))
				{
					curPrice = (double)(decimal)curPrice;

					var item = default(Level2Item);

					if (topIndex < topDataCount)
					{
						item = topData[topIndex];
					}

					ScalperDataItemBase last;

					// When a book level sits at this price, its values are copied and the index
					// advances. Otherwise an empty ask row with zero size fills the gap.
					if (item != null && item.Price == curPrice)
					{
						topIndex++;

						last = new ScalperDataItemBase
						{
							Type = ScalperDataItemType.Ask,
							Price = item.Price,
							Size = item.Size,
							CumulativeSize = item.Cumulative,
							CumulativeCount = item.CumulativeCount,
							CumulativeMoney = item.CumulativeMoney,
							Imbalance = item.ImbalancePercent,
							DetailedLevels = item.DetailedLevels,
							NumberOrders = item.NumberOrders
						};

						if (this.maxSize < last.Size)
						{
							this.maxSize = last.Size;
						}
					}
					else
					{
						last = new ScalperDataItemBase
						{
							Type = ScalperDataItemType.Ask,

							Price = curPrice,

							Size = 0
						};
					}

					// Every row, empty or not, is passed to LiquidityChangesCache.
					this.LiquidityChangesCache.AddItem(last);

					//для вывода high low
					if (last.Price == CurrentHigh)
					{
						last.AdditionalType |= ScalperDataItemAdditionalType.High;
					}

					if (last.Price == CurrentLow)
					{
						last.AdditionalType |= ScalperDataItemAdditionalType.Low;
					}

					// With no ask quote (CurrentAsk is 0), the first row built, which is the
					// lowest ask row, gets the BestAsk mark.
					if ((data.Count == 0 && CurrentAsk == 0) || CurrentAsk == last.Price)
					{
						last.AdditionalType |= ScalperDataItemAdditionalType.BestAsk;
					}

					if (last.Price == CorrectLastPrice)
					{
						last.AdditionalType |= ScalperDataItemAdditionalType.Last;
					}

					if (last.Price == CorrectPrevSettlementPrice)
					{
						last.AdditionalType |= ScalperDataItemAdditionalType.PrevSettlementPrice;
					}

					if (last.Price == this.vwapIndicatorDataReader.CurrentVwap)
					{
						last.AdditionalType |= ScalperDataItemAdditionalType.Vwap;
					}

					data.Add(last);
				}

				// Asks were built in ascending order; reversing puts the highest price first, so
				// rows run from top to bottom.
				data.Reverse();

				// Empty spread rows run from one tick below the ask down to just above the bid.
				// The loop stops at the row limit, at top, or after 1001 spread rows.
				if (!CollapseSpread)
				{
					int i = 0;

					// Starts at the lower of Tick_Top and the ask minus one leftward tick, so a
					// top that sits inside the spread starts the rows there.
					for (double curPrice = Math.Min(Tick_Top, CurrentAsk - Tick_ValueFunc(CurrentAsk, VariableTickMovemementType.Left));
						(double)(decimal)curPrice > CurrentBid && curPrice <= top && data.Count < TickOnScalperCount;
						curPrice -= Tick_ValueFunc(curPrice, VariableTickMovemementType.Left))
					{
						curPrice = (double)(decimal)curPrice;

						var spreadItem = new ScalperDataItemBase
						{
							Type = ScalperDataItemType.Spread,
							Price = curPrice
						};
						//для вывода high low
						if (spreadItem.Price == CurrentHigh)
						{
							spreadItem.AdditionalType |= ScalperDataItemAdditionalType.High;
						}

						if (spreadItem.Price == CurrentLow)
						{
							spreadItem.AdditionalType |= ScalperDataItemAdditionalType.Low;
						}

						if (spreadItem.Price == CorrectLastPrice)
						{
							spreadItem.AdditionalType |= ScalperDataItemAdditionalType.Last;
						}

						if (spreadItem.Price == CorrectPrevSettlementPrice)
						{
							spreadItem.AdditionalType |= ScalperDataItemAdditionalType.PrevSettlementPrice;
						}

						if (spreadItem.Price == this.vwapIndicatorDataReader.CurrentVwap)
						{
							spreadItem.AdditionalType |= ScalperDataItemAdditionalType.Vwap;
						}

						data.Add(spreadItem);

						i++;
						//ограничиваем количество добавляемых в спрэд уровней
						if (i > 1000)
						{
							break;
						}
					}
				}
				else if (ShowInSpread != null)
				{
					// With a collapsed spread, only prices from ShowInSpread that lie strictly
					// between bid and ask are shown, highest first, each still bound by top and
					// the row limit.
					foreach (var price in ShowInSpread.GetTradeObjectsPrices().OrderByDescending(a => a))
					{
						if (price > CurrentBid && price < CurrentAsk && price <= top && data.Count < TickOnScalperCount)
						{
							var spreadItem = new ScalperDataItemBase
							{
								Type = ScalperDataItemType.Spread,
								Price = price
							};
							//для вывода high low
							if (spreadItem.Price == CurrentHigh)
							{
								spreadItem.AdditionalType |= ScalperDataItemAdditionalType.High;
							}

							if (spreadItem.Price == CurrentLow)
							{
								spreadItem.AdditionalType |= ScalperDataItemAdditionalType.Low;
							}

							if (spreadItem.Price == CorrectLastPrice)
							{
								spreadItem.AdditionalType |= ScalperDataItemAdditionalType.Last;
							}

							if (spreadItem.Price == CorrectPrevSettlementPrice)
							{
								spreadItem.AdditionalType |= ScalperDataItemAdditionalType.PrevSettlementPrice;
							}

							if (spreadItem.Price == this.vwapIndicatorDataReader.CurrentVwap)
							{
								spreadItem.AdditionalType |= ScalperDataItemAdditionalType.Vwap;
							}

							data.Add(spreadItem);
						}
					}
				}

				// Bids run down from the lower of the best bid and top until data holds
				// TickOnScalperCount rows, filling whatever space the asks and spread left. Book
				// levels above the starting price are skipped via FindIndex.
				var midTopStart = Math.Min(CurrentBid, top);
				var bottomDataCount = bottomData.Length;
				var bottomIndex = Array.FindIndex(bottomData, item => item.Price <= midTopStart);
				if (bottomIndex == -1)
				{
					bottomIndex = bottomDataCount;
				}
				// There is no price floor: once the book runs out, each further row gets zero
				// size.
				for (var curPrice = midTopStart; data.Count < TickOnScalperCount; curPrice -= Tick_ValueFunc(curPrice, VariableTickMovemementType.Left))
				{
					curPrice = (double)(decimal)curPrice;

					var item = default(Level2Item);
					if (bottomIndex < bottomDataCount)
					{
						item = bottomData[bottomIndex];
					}

					ScalperDataItemBase bid;

					if (item != null && item.Price == curPrice)
					{
						bottomIndex++;

						bid = new ScalperDataItemBase
						{
							Type = ScalperDataItemType.Bid,
							Price = item.Price,
							Size = item.Size,
							CumulativeSize = item.Cumulative,
							CumulativeCount = item.CumulativeCount,
							CumulativeMoney = item.CumulativeMoney,
							Imbalance = item.ImbalancePercent,
							DetailedLevels = item.DetailedLevels,
							NumberOrders = item.NumberOrders
						};

						if (this.maxSize < bid.Size)
						{
							this.maxSize = bid.Size;
						}
					}
					else
					{
						bid = new ScalperDataItemBase
						{
							Type = ScalperDataItemType.Bid,

							Price = curPrice,

							Size = 0
						};
					}

					this.LiquidityChangesCache.AddItem(bid);

					//для вывода high low
					if (bid.Price == CurrentHigh)
					{
						bid.AdditionalType |= ScalperDataItemAdditionalType.High;
					}

					if (bid.Price == CurrentLow)
					{
						bid.AdditionalType |= ScalperDataItemAdditionalType.Low;
					}

					if (bid.Price == CurrentBid)
					{
						bid.AdditionalType |= ScalperDataItemAdditionalType.BestBid;
					}

					if (bid.Price == CorrectLastPrice)
					{
						bid.AdditionalType |= ScalperDataItemAdditionalType.Last;
					}

					if (bid.Price == CorrectPrevSettlementPrice)
					{
						bid.AdditionalType |= ScalperDataItemAdditionalType.PrevSettlementPrice;
					}

					if (bid.Price == this.vwapIndicatorDataReader.CurrentVwap)
					{
						bid.AdditionalType |= ScalperDataItemAdditionalType.Vwap;
					}

					data.Add(bid);
				}

				// Both maps are built from scratch. If a price appears twice in data, the
				// price-to-index map keeps the later index.
				var newIndexToValueDictionary = new Dictionary<int, double>();
				var newValueToIndexDictionary = new Dictionary<double, int>();

				for (int i = 0; i < data.Count; i++)
				{
					var item = data[i];

					newIndexToValueDictionary[i] = item.Price;
					newValueToIndexDictionary[item.Price] = i;
				}

				lock (this.ObjectSynchronizer) //чтобы при вычислениях в дефолтном потоке в библиотеке мы потом не конфликтовали при использовании в главном потоке
				{
					// The maps and Items are swapped together under the lock, so a reader never
					// pairs rows from one build with maps from another.
					this.priceToIndexDictionary = newValueToIndexDictionary;
					this.indexToPriceDictionary = newIndexToValueDictionary;

					this.Items.Clear();
					Items = data;

					// With no rows, TickBottom keeps its previous value.
					if (data.Count > 0)
					{
						this.TickBottom = data.Last().Price;
					}
				}

				// Re-evaluated against the TickBottom just set by the new rows.
				this.CenterDirection = CalculateCenterDirection(GetCenterPrice());
			}

			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		/// <summary>
		/// возвращает шаг для заданной цены
		/// </summary>
		public double Tick_ValueFunc(double price, VariableTickMovemementType moveType = VariableTickMovemementType.Unknown)
		{
			// A custom tick size overrides variable ticks entirely and is returned for every
			// price.
			if (!CustomTickSize.IsNanOrDefault())
			{
				return CustomTickSize;
			}

			// Otherwise the price is rounded to the symbol tick and its variable-tick band is
			// looked up. The result is 0 when no band covers the price.
			var symbol = Symbol;
			var roundPrice = (decimal)symbol.RoundPriceToTickSize(price);
			var variableTickSize = symbol.FindVariableTick((double)roundPrice);
			if (variableTickSize == null)
			{
				return 0;
			}

			// At a band edge the step depends on direction. Moving right from a right border uses
			// the next band's tick; moving left from a left border uses the previous band's. For
			// example, with bands 0..1 at 0.01 and 1..10 at 0.05, stepping right from 1.00 uses
			// 0.05 and stepping left uses 0.01.
			if (moveType == VariableTickMovemementType.Right
				&& variableTickSize.RightBorder == (double)roundPrice)
			{
				variableTickSize = symbol.NextVariableTickSizeRight(variableTickSize);
			}

			if (moveType == VariableTickMovemementType.Left
				&& variableTickSize.LeftBorder == (double)roundPrice)
			{
				variableTickSize = symbol.NextVariableTickSizeLeft(variableTickSize);
			}

			return variableTickSize.TickSize;
		}

		private double GetScalperBottomSafe()
		{
			// Price TickOnScalperCount steps below Tick_Top, computed through Symbol.Ceil with the
			// custom tick when one is set.
			return (double)Symbol.Ceil(Tick_Top, (decimal)-TickOnScalperCount, true, CustomTickSize);
		}

		/// <summary>
		/// при вызове пересчитывает верхний тик исходя из выделенной высоты и видимых уровней в скальпере
		/// </summary>
		private void CalculateTickTopWithScalperHeight(int height, decimal center)
		{
			// A zero Tick_Value (set by ResetScale when there is no data) or a zero center leaves
			// Tick_Top unchanged.
			if (Tick_Value == default || center == decimal.Zero)
			{
				return;
			}

			//проводим расчет от центровочного значения так чтобы в центре отобразилась центровочная цена
			Tick_Top = GetTickTopForCenter(height, (double)center);
		}

		/// <summary>
		/// Подготавливает Tick_Top чтобы в центре отображался Center price
		/// </summary>
		public double GetTickTopForCenter(int height, double center)
		{
			// Guards the division below by returning the current top unchanged.
			if (Tick_HeightPixel == 0)
			{
				return Tick_Top;
			}

			var lastStepUp = (decimal)Symbol.RoundPriceToTickSize(center);

			// при 16 уровнях нам нужно подняться на 7 тиков выше центра (цены)
			var lastBalancedStep = (int)Math.Round(height / 2d / Tick_HeightPixel) - 1;

			// Walks up from the rounded center one variable tick at a time. For example, height
			// 320 with 20-pixel rows gives 320 / 2 / 20 = 8, minus 1 = 7 steps; a center of 100.00
			// with a 0.25 tick then yields a top of 101.75.
			for (int i = 0; i < lastBalancedStep; i++)
			{
				lastStepUp += (decimal)Tick_ValueFunc((double)lastStepUp, VariableTickMovemementType.Right);
			}

			return (double)lastStepUp;
		}

		/// <summary>
		/// Positions the ladder around the current quotes. With no data, top, tick, bid and ask are
		/// zeroed so RecalculateItems stops early. Otherwise bid and ask come from the symbol, are
		/// rounded, and Tick_Top is set so the chosen price sits in the middle.
		/// </summary>
		public override void ResetScale()
		{
			this.isNoQuoteOnResetScale = true;

			if (this.HasNoData)
			{
				this.Tick_Top = default;
				this.Tick_Value = default;

				this.CurrentBid = this.CurrentAsk = default;

				return;
			}

			Tick_Value = Symbol.TickSize;
			double myBid = Symbol.Bid;
			double myAsk = Symbol.Ask;

			//чтобы перестраховаться от ошибки - биржа может не прислать bid или ask
			if (double.IsNaN(myBid))
			{
				// A missing side is rebuilt one step away from the other side through Symbol.Ceil,
				// so the center price still has two quotes to work from.
				myBid = (double)Symbol.Ceil(myAsk, decimal.MinusOne, true, CustomTickSize);
			}
			else if (double.IsNaN(myAsk))
			{
				myAsk = (double)Symbol.Ceil(myBid, decimal.One, true, CustomTickSize);
			}

			// Cleared only once quotes are resolved; it stays true when the method returns through
			// the no-data path.
			this.isNoQuoteOnResetScale = false;

			// Rounded to the symbol tick here; GetCenterPrice rounds again to the custom tick when
			// one is in use.
			myBid = Symbol.RoundPriceToTickSize(myBid);
			myAsk = Symbol.RoundPriceToTickSize(myAsk);

			CurrentBid = myBid;
			CurrentAsk = myAsk;

			var center = GetCenterPrice();

			// Records whether the view had zero height at the time of the reset.
			this.isNoHeightOnResetScale = Height == 0;

			CalculateTickTopWithScalperHeight(Height, (decimal)center);
		}
		/// <summary>
		/// используется для обработки события изменения размера скальпера
		/// </summary>
		internal override void HighTicksByScalperGrow(int height)
		{
			if (Symbol == null)
			{
				return;
			}

			// Moves Tick_Top by -height steps through Symbol.Ceil. With CollapseSpread on and both
			// quotes known, a top landing in the range (bid, ask] snaps to the bid, so the hidden
			// spread is crossed in one move.
			var lastTopLocal = (double)Symbol.Ceil(Tick_Top, (decimal)-height, true, CustomTickSize);
			//если цена перекрыла спред то прыгаем через него
			if (CollapseSpread && CurrentBid != default && CurrentAsk != default)
			{
				if (lastTopLocal <= CurrentAsk && lastTopLocal > CurrentBid)
				{
					lastTopLocal = Symbol.RoundPriceToTickSize(CurrentBid);
				}
			}
			if (!CustomTickSize.IsNanOrDefault())
			{
				// Final rounding to the custom tick keeps the top on a row price.
				lastTopLocal = Symbol.RoundPriceToTickSize(lastTopLocal, CustomTickSize);
			}
			Tick_Top = lastTopLocal;
		}
		/// <summary>
		/// используется для обработки события изменения размера скальпера
		/// </summary>
		internal override void DropTicksByScalperGrow(int height)
		{
			if (Symbol == null)
			{
				return;
			}
			// Mirror of HighTicksByScalperGrow: +height steps, and a top landing in the range
			// [bid, ask) snaps to the ask.
			var lastTopLocal = (double)Symbol.Ceil(Tick_Top, (decimal)height, true, CustomTickSize);
			//если цена перекрыла спред то прыгаем через него
			if (CollapseSpread && CurrentBid != default && CurrentAsk != default)
			{
				if (lastTopLocal < CurrentAsk && lastTopLocal >= CurrentBid)
				{
					lastTopLocal = Symbol.RoundPriceToTickSize(CurrentAsk);
				}
			}
			if (!CustomTickSize.IsNanOrDefault())
			{
				lastTopLocal = Symbol.RoundPriceToTickSize(lastTopLocal, CustomTickSize);
			}
			Tick_Top = lastTopLocal;
		}

		public double GetCenterPrice()
		{
			double priceForCenter;

			// For the Center type with bid 100.00 and ask 100.50, the mid is 100.25, which a 0.25
			// tick keeps as is. With CollapseSpread on, the ask is used instead of the mid.
			switch (this.autoCenterType)
			{
				case ScalperAutoCenterType.Bid:
					priceForCenter = CurrentBid;
					break;

				case ScalperAutoCenterType.Ask:
					priceForCenter = CurrentAsk;
					break;

				default: // ScalperAutoCenterType.Center
					if (CollapseSpread)
					{
						priceForCenter = CurrentAsk;
					}
					else
					{
						priceForCenter = (CurrentBid + CurrentAsk) / 2;
					}

					break;
			}

			if (UseCustomTickSize)
			{
				priceForCenter = Symbol.RoundPriceToTickSize(priceForCenter, CustomTickSize);
			}
			else
			{
				priceForCenter = Symbol.RoundPriceToTickSize(priceForCenter);
			}

			return priceForCenter;
		}

		/// <summary>
		/// Returns Up when one tick above the ask is above Tick_Top, Down when one tick below the
		/// bid is below TickBottom, and None otherwise; Up is checked first. For example, top
		/// 100.50, ask 100.50 and a 0.25 tick give 100.75 &gt; 100.50, so the result is Up.
		/// </summary>
		private ScalperAutocenterDirection CalculateCenterDirection(double price)
		{
			double top = Tick_Top;//верхняя цена в скальпере
			double bottom = TickBottom;//нижняя цена в скальпере
			double upPrice = CustomTickSize.IsNanOrDefault() ? CurrentAsk + Symbol.TickSize : CurrentAsk + CustomTickSize;
			double downPrice = CustomTickSize.IsNanOrDefault() ? CurrentBid - Symbol.TickSize : CurrentBid - CustomTickSize;

			if (upPrice > top)
			{
				return ScalperAutocenterDirection.Up;
			}
			else if (downPrice < bottom)
			{
				return ScalperAutocenterDirection.Down;
			}
			else
			{
				return ScalperAutocenterDirection.None;
			}
		}
		//вынесен, чтобы вызывать перед recalculate, а не при самом scroll
		public void CalculateAtoCentrValue()
		{
			if (double.IsNaN(Tick_Top))
			{
				return;
			}

			if (Symbol == null)
			{
				return;
			}

			// AutoCentering jumps Tick_Top straight to the centered position. KeepInView hands the
			// work to ProcessCenterAnimation, which queues steps instead.
			var center = GetCenterPrice();

			if (!keepInView)
			{
				CalculateTickTopWithScalperHeight(Height, (decimal)center);
				return;
			}

			ProcessCenterAnimation(center);
		}

		/// <summary>
		/// Queues intermediate top prices on animationQueue so the ladder scrolls toward the
		/// centered top in steps. Nothing is queued while a pause flag is set, when the direction
		/// is None, or for Up/Down while the queue still holds steps. A distance over 100 ticks
		/// clears the queue and queues a single jump.
		/// </summary>
		public void ProcessCenterAnimation(double autoCentrePrice)
		{
			//eсли приостановлена анимация, то не будем центровать и выходим
			if (PauseScrollAnimation || PauseScrollAnimationWhenUnfocused)
			{
				return;
			}

			var centerDirection = CalculateCenterDirection(autoCentrePrice);

			var newCenterTick = new decimal(Symbol.RoundPriceToTickSize(Tick_Top));

			var neededTickTop = GetTickTopForCenter(Height, autoCentrePrice);

			// Tick distance from the current rounded top to the centered top, counted by
			// Symbol.GetTicksCount at the active tick.
			var neededTickTopDiff = (long)Symbol.GetTicksCount((double)newCenterTick, newCenterTick - (decimal)neededTickTop, true, CustomTickSize);

			var animationMultiplier = AutoCenteringAnimationMultiplier;

			if (neededTickTopDiff > TickHeightPixelMax)
			{
				this.animationQueue.Clear();
				this.animationPrice = neededTickTop;
				this.animationQueue.Enqueue(this.animationPrice);
				return;
			}
			else if (centerDirection == ScalperAutocenterDirection.Up
				&& this.animationQueue.Count == 0)
			{
				// Enqueues every animationMultiplier-th step plus the final one. For example, 7
				// ticks with a multiplier of 3 enqueue at i = 0, 3 and 6, that is 1, 4 and 7 ticks
				// up.
				for (int i = 0; i < neededTickTopDiff; i++)
				{
					newCenterTick += (decimal)Tick_ValueFunc((double)newCenterTick, VariableTickMovemementType.Right);
					if (i % animationMultiplier == 0 || i == neededTickTopDiff - 1)
					{
						this.animationPrice = (double)newCenterTick;
						this.animationQueue.Enqueue(this.animationPrice);
					}
				}
				return;
			}
			else if (centerDirection == ScalperAutocenterDirection.Down
				&& this.animationQueue.Count == 0)
			{
				for (int i = 0; i < neededTickTopDiff; i++)
				{
					// Same stepping downward, using leftward ticks so band edges are handled from
					// the lower side.
					newCenterTick -= (decimal)Tick_ValueFunc((double)newCenterTick, VariableTickMovemementType.Left);
					if (i % animationMultiplier == 0 || i == neededTickTopDiff - 1)
					{
						this.animationPrice = (double)newCenterTick;
						this.animationQueue.Enqueue(this.animationPrice);
					}
				}
			}
		}

		public int IndexToPixel(int top, int index)
		{
			// For example, top 0, index 3 and 20-pixel rows give pixel 60.
			return top + index * Tick_HeightPixel;
		}

		public double IndexToPrice(int index)
		{
			// An unknown index yields 0.
			this.indexToPriceDictionary.TryGetValue(index, out double result);

			return result;
		}

		public int PriceToIndex(double price)
		{
			// A price that isn't on the ladder yields 0, the same as the first row. PriceToPixel
			// checks membership itself for that reason.
			this.priceToIndexDictionary.TryGetValue(price, out int result);

			return result;
		}

		public int PriceToPixel(int top, double price)
		{
			var result = top;

			// A price not on the ladder maps to the top pixel.
			if (this.priceToIndexDictionary.TryGetValue(price, out int index))
			{
				result = IndexToPixel(top, index);
			}

			return result;
		}

		public int PixelToIndex(int top, int pixel)
		{
			// Integer division, so pixel 75 with top 0 and 20-pixel rows gives index 3. Requires a
			// nonzero Tick_HeightPixel.
			return (pixel - top) / Tick_HeightPixel;
		}

		public double PixelToPrice(int top, int pixel)
		{
			var index = PixelToIndex(top, pixel);

			return IndexToPrice(index);
		}

		#endregion

		#region ISerializableObject Members

		public override IList<SettingItem> Settings
		{
			get
			{
				// Appends this model's items to the base list and nests the VWAP reader's and both
				// caches' settings as groups. The setter reads the same names back.
				var settings = base.Settings;

				var centerTypes = new List<SelectItem>();
				foreach (var enumItem in Enum.GetValues(typeof(ScalperAutoCenterType)))
				{
					centerTypes.Add(new SelectItem(enumItem.ToString(), (int)enumItem) { Text = loc._(enumItem.ToString()) });
				}

				var autoCenterSelectItems = new List<SelectItem>()
				{
					new SelectItem(loc._(AutoCenteringMode.NoCentering.ToString()), (int)AutoCenteringMode.NoCentering),
					new SelectItem(loc._(AutoCenteringMode.AutoCentering.ToString()), (int)AutoCenteringMode.AutoCentering),
					new SelectItem(loc._(AutoCenteringMode.KeepInView.ToString()), (int)AutoCenteringMode.KeepInView),
				};

				var bookTypes = new List<SelectItem>();
				foreach (ImplicitOrderBookType bookType in Enum.GetValues(typeof(ImplicitOrderBookType)))
				{
					bookTypes.Add(new SelectItem(loc._(bookType.ToString()), (int)bookType));
				}

				// Shared relation: items that carry it are visible only while CutPrice is true.
				var visibility = new SettingItemRelationVisibility(nameof(CutPrice), true);

				settings.Add(new SettingItemBoolean(nameof(CutPrice), CutPrice)
				{
					Text = loc._("Cut Price"),
					SortIndex = 22
				});

				settings.Add(new SettingItemInteger(nameof(CutDigitsCount), CutDigitsCount)
				{
					Text = loc._("Cut Digits Count"),
					SortIndex = 24,
					Minimum = 0,
					Maximum = TickHeightPixelMax,
					Increment = 1,
					Relation = visibility,
				});

				settings.Add(new SettingItemSelectorLocalized(nameof(AutoCenteringMode), autoCenterSelectItems.GetItemByValue((int)AutoCenteringMode), autoCenterSelectItems)
				{
					Text = loc._("Auto Centering Mode"),
					SortIndex = 30,
					VisibilityMode = VisibilityMode.TradePlatform
				});

				//настройки центра
				settings.Add(new SettingItemSelectorLocalized(nameof(autoCenterType), centerTypes.GetItemByValue((int)this.autoCenterType), centerTypes)
				{
					Text = loc._("Adjusting By Price"),
					SortIndex = 35,
					Relation = new SettingItemRelationEnability(nameof(AutoCenter), true),
					VisibilityMode = VisibilityMode.TradeSettings
				});

				// Shows the three items below only while AutoCenteringMode is KeepInView, the mode
				// in which TickAsync and ProcessCenterAnimation use them.
				var nonKeepInViewRelation = new SettingItemRelationVisibility(nameof(AutoCenteringMode), (int)AutoCenteringMode.KeepInView);
				// The enable toggle on this item and the next carries UseCenteringByTime and
				// UseCenteringByTicks; the setter reads them back from setting.Enabled.
				settings.Add(new SettingItemInteger(nameof(CenteringTime), CenteringTime)
				{
					Text = "Centering after time (sec.)",
					Minimum = 1,
					Increment = 1,
					SortIndex = 30,
					UseEnabilityToggler = true,
					Enabled = UseCenteringByTime,
					Relation = nonKeepInViewRelation
				});

				settings.Add(new SettingItemInteger(nameof(CenteringTicks), CenteringTicks)
				{
					Text = "Centering after ticks",
					Minimum = 1,
					Increment = 1,
					SortIndex = 30,
					UseEnabilityToggler = true,
					Enabled = UseCenteringByTicks,
					Relation = nonKeepInViewRelation
				});

				settings.Add(new SettingItemInteger(nameof(AutoCenteringAnimationMultiplier), AutoCenteringAnimationMultiplier)
				{
					Text = "Auto Centering Animation Multiplier",
					Minimum = 1,
					Increment = 1,
					Maximum = TickHeightPixelMin,
					SortIndex = 30,
					Relation = nonKeepInViewRelation
				});

				settings.Add(new SettingItemSelectorLocalized(nameof(BookType), bookTypes.GetItemByValue((int)BookType),
					bookTypes, 0)
				{
					Text = loc._("Book type"),
					SortIndex = 37,
					VisibilityMode = SupportImpliedBook ? VisibilityMode.TradePlatform : VisibilityMode.TradeSettings
				});

				settings.Add(
				new SettingItemInteger(nameof(NumberOfLevels), NumberOfLevels, 36)
				{
					Text =
						loc._("Number of levels")
						,
					Minimum = 1
				});

				settings.Add(new SettingItemBoolean(nameof(CollapseSpread), CollapseSpread)
				{
					Text = loc._("Collapse spread"),
					SortIndex = 40
				});

				// The increment is the lot step when quantities are shown in lots and the notional
				// step otherwise; DecimalPlaces is derived from it. Without a symbol it stays 1.
				var volumeFilterIncrement = 1d;

				if (Symbol != null)
				{
					volumeFilterIncrement = Application.Instance.NeedDisplayQuantityInLots(Symbol.SymbolType) ? Symbol.LotStep : Symbol.NotionalValueStep;
				}

				settings.Add(
				new SettingItemDouble(nameof(this.VolumeAnalysisFilterVolume), this.VolumeAnalysisFilterVolume, 50)
				{
					Text =
						loc._("Volume Analysis Filter Volume")
						,
					Increment = volumeFilterIncrement,
					DecimalPlaces = CoreMath.GetValuePrecision((decimal)volumeFilterIncrement),
					Minimum = default,
					ValueChangingBehavior = SettingItemValueChangingBehavior.ByEndEditWithCaptionChanging,
				});

				// Session selector: the first item stands for the symbol's own sessions and has a
				// null value; each custom session follows, keyed by its Id.
				var symbolSelectItem = new SelectItem(AppPLuginStrings.Symbol, null);

				var selectItems = new List<SelectItem> { symbolSelectItem };

				selectItems.AddRange(Core.Instance.CustomSessions.Select(a => new SelectItem(a.Name, a.Id)));

				string symbolSessionId = (this.SessionsContainer as CustomSessionsContainer)?.Id;

				SelectItem settingItem;

				// When pinned to a custom session, the matching item is preselected, with the
				// first item as fallback. When following the symbol, the symbol item is selected.
				if (!this.calculateSessionHighLowBySymbol)
				{
					settingItem = selectItems.FirstOrDefault(item => (object)item.Value == symbolSessionId)
						?? selectItems.First();
				}
				else
				{
					settingItem = symbolSelectItem;
				}

				settings.Add(new SettingItemSelectorLocalized(AppPLuginStrings.Session, settingItem, selectItems, 60)
				{
					Text = loc._("High Low"),
					ValueChangingBehavior = SettingItemValueChangingBehavior.ByEndEditWithCaptionChanging,
				});

				var deltaCalculationTypeVariants = VolumeProfileUtils.GetLocalizedDeltaCalculationType(Symbol);

				settings.Add(
				new SettingItemSelectorLocalized(nameof(DeltaCalculationType),
				new SelectItem(nameof(DeltaCalculationTypeWithDefault.Default), (int)DeltaCalculationType),
				deltaCalculationTypeVariants, 70)
				{
					Text = loc._("Profile Delta Calculation"),
					ValueChangingBehavior = SettingItemValueChangingBehavior.ByEndEditWithCaptionChanging,
				});

				var positionInQueueTypes = new List<SelectItem>
				{
					new SelectItem(loc._(nameof(PositionInQueueType.None)), (int)PositionInQueueType.None),
					new SelectItem(loc._(nameof(PositionInQueueType.MaxVolume)), (int)PositionInQueueType.MaxVolume),
					new SelectItem(loc._(nameof(PositionInQueueType.AverageVolume)), (int)PositionInQueueType.AverageVolume),
					new SelectItem(loc._(nameof(PositionInQueueType.MedianVolume)), (int)PositionInQueueType.MedianVolume),
					new SelectItem(loc._(nameof(PositionInQueueType.RealOrdersVolume)), (int)PositionInQueueType.RealOrdersVolume),
					new SelectItem(loc._(nameof(PositionInQueueType.MicroPrice)), (int)PositionInQueueType.MicroPrice),
				};

				settings.Add(
				new SettingItemSelectorLocalized(nameof(PiqType),
				positionInQueueTypes.GetItemByValue((int)PiqType), positionInQueueTypes)
				{
					Text = loc._("PositionInQueue"),
				});

				var positionInQueueDisplayingTypes = new List<SelectItem>
				{
					new SelectItem(loc._(nameof(PositionInQueueDisplayingType.Column)), (int)PositionInQueueDisplayingType.Column),
					new SelectItem(loc._(nameof(PositionInQueueDisplayingType.Indicator)), (int)PositionInQueueDisplayingType.Indicator),
				};

				var piqddt = new SettingItemSelectorLocalized(nameof(PositionInQueueDisplayingType),
				positionInQueueDisplayingTypes.GetItemByValue((int)PositionInQueueDisplayingType), positionInQueueDisplayingTypes)
				{
					Text = loc._("Position In Queue Displaying Type"),
				};

				// Every position-in-queue type except None. The displaying-type item is shown only
				// while PiqType is one of these.
				var dartypes = positionInQueueTypes.Where(item => !ReferenceEquals(item, positionInQueueTypes[0])).ToArray();

				piqddt.Relation = new SettingItemRelationVisibility(nameof(PiqType), dartypes);

				settings.Add(piqddt);

				settings.Add(new SettingItemGroup(ChartsIds.VwapIndicator, this.vwapIndicatorDataReader.Settings));
				settings.Add(new SettingItemGroup(ChartsIds.RecentCumulativeLevelsCache, this.RecentCumulativeLevelsCache.Settings));
				settings.Add(new SettingItemGroup(ChartsIds.LiquidityChanges, this.LiquidityChangesCache.Settings));

				return settings;
			}

			set
			{
				// The base applies its settings first; each item below is applied only if present,
				// and a missing item leaves the current value as it is.
				base.Settings = value;

				var settings = new SettingsHolder(value);

				// AutoCenteringMode takes precedence. When only a boolean AutoCenter item is
				// present, true maps to AutoCentering and false to NoCentering.
				if (settings.TryGetValue(nameof(AutoCenteringMode), out SettingItem setting))
				{
					this.AutoCenteringMode = (AutoCenteringMode)((SelectItem)setting.Value).Value;
				}
				else if (settings.TryGetValue(nameof(AutoCenter), out setting))
				{
					AutoCenteringMode = (bool)setting.Value ? AutoCenteringMode.AutoCentering : AutoCenteringMode.NoCentering;
				}

				if (settings.TryGetValue(nameof(autoCenterType), out setting))
				{
					this.autoCenterType = (ScalperAutoCenterType)((SelectItem)setting.Value).Value;
				}

				if (settings.TryGetValue(nameof(CenteringTime), out setting))
				{
					CenteringTime = (int)setting.Value;
					UseCenteringByTime = setting.Enabled;
				}

				if (settings.TryGetValue(nameof(CenteringTicks), out setting))
				{
					CenteringTicks = (int)setting.Value;
					UseCenteringByTicks = setting.Enabled;
				}

				if (settings.TryGetValue(nameof(AutoCenteringAnimationMultiplier), out setting))
				{
					// The property clamps the stored value to 1..10.
					AutoCenteringAnimationMultiplier = (int)setting.Value;
				}

				if (settings.TryGetValue(nameof(BookType), out setting))
				{
					BookType = (ImplicitOrderBookType)((SelectItem)setting.Value).Value;
				}

				if (settings.TryGetValue(nameof(CollapseSpread), out setting))
				{
					CollapseSpread = (bool)setting.Value;
				}

				if (settings.TryGetValue(nameof(CutPrice), out setting))
				{
					CutPrice = (bool)setting.Value;
				}

				if (settings.TryGetValue(nameof(CutDigitsCount), out setting))
				{
					CutDigitsCount = (int)setting.Value;
				}

				if (settings.TryGetValue(nameof(NumberOfLevels), out setting))
				{
					NumberOfLevels = (int)setting.Value;
				}

				if (value.GetItemByName(nameof(this.VolumeAnalysisFilterVolume)) is SettingItemDouble si)
				{
					this.VolumeAnalysisFilterVolume = (double)si.Value;
				}

				if (value.GetItemByName(nameof(this.DeltaCalculationType)) is SettingItemSelectorLocalized deltaCalculationType)
				{
					this.DeltaCalculationType = (DeltaCalculationTypeWithDefault)(int)((SelectItem)deltaCalculationType.Value).Value;
				}

				if (value.GetItemByName(nameof(this.PiqType)) is SettingItemSelectorLocalized piqType)
				{
					this.PiqType = (PositionInQueueType)(int)((SelectItem)piqType.Value).Value;
				}

				if (value.GetItemByName(nameof(this.PositionInQueueDisplayingType)) is SettingItemSelectorLocalized piqdType)
				{
					this.PositionInQueueDisplayingType = (PositionInQueueDisplayingType)(int)((SelectItem)piqdType.Value).Value;
				}

				// A session id found among the custom sessions pins that session. When the lookup
				// yields null, the symbol's own container is used and later assignment updates
				// will follow it.
				if (value.GetItemByName(AppPLuginStrings.Session) is SettingItemSelectorLocalized assignedSessionId)
				{
					var sessionId = assignedSessionId.GetValue<string>();
					ISessionsContainer container = Core.Instance.CustomSessions[sessionId];

					if (container == null)
					{
						this.calculateSessionHighLowBySymbol = true;

						container = Symbol.FindSessionsContainer();
					}
					else
					{
						this.calculateSessionHighLowBySymbol = false;
					}

					// Reloads the session reader and raises SessionChanged, unless the container
					// is the same instance.
					this.SessionsContainer = container;
				}

				// Nested groups are handed to their owners last, after this model's own values are
				// applied.
				if (settings.TryGetValue(ChartsIds.VwapIndicator, out setting))
				{
					this.vwapIndicatorDataReader.Settings = (IList<SettingItem>)setting.Value;
				}

				if (settings.TryGetValue(ChartsIds.RecentCumulativeLevelsCache, out setting))
				{
					this.RecentCumulativeLevelsCache.Settings = (IList<SettingItem>)setting.Value;
				}

				if (settings.TryGetValue(ChartsIds.LiquidityChanges, out setting))
				{
					this.LiquidityChangesCache.Settings = (IList<SettingItem>)setting.Value;
				}
			}
		}
		#endregion

		#region Private methods

		private void SubscribeSymbol()
		{
			// Paired with UnsubscribeSymbol, which the Symbol setter calls with the previous
			// symbol before base.Symbol changes.
			if (Symbol != null)
			{
				Symbol.NewLast += this.OnSymbolNewLast;
				Symbol.NewDayBar += this.OnSymbolNewDayBar;
			}
		}

		private void UnsubscribeSymbol(Symbol symbol)
		{
			if (symbol != null)
			{
				symbol.NewLast -= this.OnSymbolNewLast;
				symbol.NewDayBar -= this.OnSymbolNewDayBar;
			}
		}

		protected override void OnCustomTickSizeChanged()
		{
			// Turning the custom tick off clears the custom-rounded last. Turning it on leaves
			// that value as it is until the next trade arrives.
			if (!UseCustomTickSize)
			{
				this.lastWithCustomTickSize = double.NaN;
			}
		}

		private void OnSymbolNewLast(Symbol symbol, Last last)
		{
			// Marks that a live trade has arrived, which stops day bars from overwriting the last
			// price from then on.
			this.receivedNewSymbolLast = true;

			this.OnSymbolNewLast(last.Price, last.Size, last.TickDirection);
		}

		private void OnSymbolNewDayBar(Symbol symbol, DayBar bar)
		{
			// A day bar's last is used only before any live trade and only when it differs from
			// the current last. Previous settlement is updated whenever the bar has one and it
			// differs.
			if (!this.receivedNewSymbolLast && !double.IsNaN(bar.Last) && this.currentLast != bar.Last)
			{
				this.OnSymbolNewLast(bar.Last, bar.LastSize, default);
			}

			if (!double.IsNaN(bar.PrevSettlementPrice) && this.currentPrevSettlementPrice != bar.PrevSettlementPrice)
			{
				this.OnSymbolNewDayBar(bar.PrevSettlementPrice);
			}
		}

		private void OnSymbolNewLast(double price, double size, TickDirection tickDirection)
		{
			// With a custom tick, both the old and the new price are compared after rounding to
			// it, so moves within one custom tick give NoChanged.
			if (UseCustomTickSize)
			{
				var lastWithCustomTickSize = this.lastWithCustomTickSize;
				this.lastWithCustomTickSize = Symbol.RoundPriceToTickSize(price, CustomTickSize);
				this.ProcessCurrentPriceDirection(lastWithCustomTickSize, this.lastWithCustomTickSize);
			}
			else
			{
				this.ProcessCurrentPriceDirection(this.currentLast, price);
			}

			// For example, directions Down, Up, Up, Up leave the count at 0 after the first Up,
			// then 1, then 2.
			if (this.tickDirection == tickDirection)
			{
				this.sameDirectionLastsCount++;
			}
			else
			{
				this.sameDirectionLastsCount = default;
			}

			this.tickDirection = tickDirection;

			this.currentLast = price;
			CurrentSize = size;
		}

		private void OnSymbolNewDayBar(double price)
		{
			this.currentPrevSettlementPrice = price;
		}

		public override void Dispose()
		{
			// Global custom-session handlers and symbol events are detached first; the readers,
			// caches and position-in-queue calculator are disposed next, and the base last.
			Core.Instance.CustomSessions.Updated -= this.KeepCustomSessionIsCurrent;
			Core.Instance.CustomSessions.Assignments.Updated -= this.OnCustomSessionsAssignmentsUpdated;

			this.UnsubscribeSymbol(Symbol);

			this.sessionHighLowReader.Dispose();
			this.RecentCumulativeLevelsCache.Dispose();
			this.LiquidityChangesCache.Dispose();

			this.vwapIndicatorDataReader.Dispose();

			this.PositionInQueueCalculator?.Dispose();

			base.Dispose();
		}

		public override void TimerTick()
		{
			// After the base tick, refreshes the session high/low, then the VWAP reader, then both
			// caches.
			base.TimerTick();

			//обновляем хай и лоу фона по сессии
			this.sessionHighLowReader?.UpdateCurrentSessionHighLow();
			this.vwapIndicatorDataReader?.OnCycle();
			this.RecentCumulativeLevelsCache?.UpdateCache();
			this.LiquidityChangesCache?.UpdateCache();
		}

		public override void TickAsync()
		{
			// Works only in KeepInView. NeedCentering fires when either enabled trigger is met,
			// and each trigger resets its own counter only when it fires. For example, with
			// CenteringTime 15, an elapsed 15.9 s truncates to 15 and fires.
			if (AutoCenteringMode == AutoCenteringMode.KeepInView)
			{
				bool needCenter = false;

				if (UseCenteringByTicks && this.sameDirectionLastsCount >= CenteringTicks)
				{
					this.sameDirectionLastsCount = 0;
					needCenter = true;
				}

				if (UseCenteringByTime)
				{
					var now = Core.Instance.TimeUtils.DateTimeUtcNow;
					if ((int)(now - this.lastTimeTick).TotalSeconds >= CenteringTime)
					{
						this.lastTimeTick = now;
						needCenter = true;
					}
				}

				if (needCenter)
				{
					_NeedCentering?.Invoke();
				}
			}
		}

		private void KeepCustomSessionIsCurrent(object _, CustomSessionEventArgs args)
		{
			// Reacts only to events for the current container. Removal drops the container, so the
			// getter falls back to the default; any other change reloads the reader and raises
			// SessionChanged.
			if (args.Container != this.SessionsContainer)
			{
				return;
			}

			if (args.Lifecycle == EntityLifecycle.Removed)
			{
				this.SessionsContainer = null;
				return;
			}

			this.SubscribeToSessionChanges();
		}

		private void OnCustomSessionsAssignmentsUpdated(object _, CustomSessionEventArgs args)
		{
			// Acts only when following the symbol. It re-resolves the symbol's container, which
			// triggers a reload only when a different instance comes back.
			if (!this.calculateSessionHighLowBySymbol)
			{
				return;
			}

			this.SessionsContainer = Symbol?.FindSessionsContainer();
		}

		private void SubscribeToSessionChanges()
		{
			// The reload is started before SessionChanged handlers run, and those handlers are
			// invoked through InvokeSafely.
			this.sessionHighLowReader.ReloadAsync();
			_sessionChanged?.InvokeSafely();
		}

		private void ProcessCurrentPriceDirection(double oldPrice, double newPrice)
		{
			// Strict comparisons, so a NaN on either side gives NoChanged; the first trade after
			// NaN seeding is an example.
			if (newPrice > oldPrice)
			{
				CurrentPriceDirection = TradePriceDirection.Up;
				return;
			}
			else if (newPrice < oldPrice)
			{
				CurrentPriceDirection = TradePriceDirection.Down;
				return;
			}

			CurrentPriceDirection = TradePriceDirection.NoChanged;
		}
		#endregion
	}
}
