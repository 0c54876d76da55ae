#nullable enable

using System;
using System.Collections.Generic;
using System.Linq;

using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

public class MarketDepthDataProvider
{

    /// <summary>
    /// Gets list of level 2 items used to display DOM data.
    /// </summary>
    public List<MarketDepthDataContainer> DataContainers { get; }

    /// <summary>
    /// Gets or sets the number of levels for the Level 2 depth of market.
    /// </summary>
    public int Level2Count { get; set; }

    /// <summary>
    /// Gets the maximum ask or bid value considering up to n levels.
    /// </summary>
    public double MaxAskBidSize { get; private set; }

    /// <summary>
    /// Gets or sets custom tick size for DOM. Use double.NaN to handle with symbol's tick size.
    /// </summary>
    public double CustomTickSize { get; set; }

    /// <summary>
    /// Determines whether the dom should be aggregated by price.
    /// </summary>
    public bool AggregateByPrice { get; set; }

    /// <summary>
    /// Gets or sets source of data for DOM levels. Could be overridden with <see cref="OnExternalSource"/>.
    /// </summary>
    public Symbol? CurrentSymbol
    {
        get => this._currentSymbol;
        set
        {
            // Reference comparison, so assigning the same symbol does not resubscribe.
            if (ReferenceEquals(this._currentSymbol, value))
                return;

            // Events are moved only while active; when inactive, setting IsActive later subscribes
            // to the symbol stored here.
            if (this.IsActive)
            {
                this.Level2UnsubscribeEvents(this._currentSymbol);
                this.Level2SubscribeEvents(value);
            }

            this._currentSymbol = value;
        }
    }

    /// <summary>
    /// Adds/removes event for changing level 2 levels count.
    /// </summary>
    public event Action? OnLevel2CountChanged;

    /// <summary>
    /// Adds/removes event for calculating DOM data.
    /// </summary>
    public event Action? OnCalculate;

    /// <summary>
    /// Adds/removes event providing external ask and bid Level2Item[] instead of data from the symbol. 
    /// </summary>
    public event Func<(Level2Item[] asks, Level2Item[] bids)>? OnExternalSource;

    /// <summary>
    /// Invoked on receiving new level2.
    /// </summary>
    public Action<Level2Quote>? OnNewLevel2Quote;

    /// <summary>
    /// Gets total bid size.
    /// </summary>
    public double TotalBid { get; private set; }

    /// <summary>
    /// Gets total ask size.
    /// </summary>
    public double TotalAsk { get; private set; }

    /// <summary>
    /// Gets or sets whether current provider is used for data processing.
    /// </summary>
    public bool IsActive
    {
        get => this._isActive;
        set
        {
            // Ignoring repeated values keeps the NewLevel2 handler from being added twice.
            if (this._isActive == value)
                return;

            this._isActive = value;

            if (value)
            {
                this.Level2SubscribeEvents(this.CurrentSymbol);
            }
            else
            {
                this.Level2UnsubscribeEvents(this.CurrentSymbol);
            }
        }
    }

    public MarketDepthDataProvider()
    {
        this.CustomTickSize = double.NaN;

        this.DataContainers = new();

        this._askArray = Array.Empty<Level2Item>();
        this._bidArray = Array.Empty<Level2Item>();
    }

    public void Initialize()
    {
        this.Level2Count = 0;
        this.MaxAskBidSize = 0;

        // Level 2 updates are recalculated at most once per 500 ms (5,000,000 ticks).
        this._onNewLevelLimitTicks = TimeSpan.FromMilliseconds(500).Ticks;
    }

    public void Populate(int level2LevelsCount)
    {
        this.Level2Count = level2LevelsCount;

        this.Calculate(isForceUpdate: true);
    }

    /// <summary>
    /// Checks if delayed update required. Should be called frequently (per second, ex.).
    /// </summary>
    public void OnAsyncTimer()
    {
        if (!this.IsActive)
            return;

        // Updates dropped by the debounce are caught up here once the delay has passed.
        if (this._needCalculate && this.IsDelayComplete(out var current))
        {
            // This path does not update _lastNewLevelCalculationTicks, so the next quote may
            // calculate again at once.
            this.Calculate(false);
        }
    }

    /// <summary>
    /// Layout: bids in reverse order at indexes 0..length-1, then asks at length..2*length-1. With
    /// 3 levels per side the best bid is at index 2 and the best ask at index 3.
    /// </summary>
    private void Level2Initialize(Level2Item[] asks, Level2Item[] bids, bool isForceUpdate)
    {
        if (isForceUpdate)
        {
            this.DataContainers.Clear();
        }

        // Only the shorter side's count is laid out per side so both halves stay equal; totals
        // below still sum every item on each side.
        int length = Math.Min(bids.Length, asks.Length);
        int index = 0;

        for (int i = length - 1; i >= 0; i--)
        {
            if (this.DataContainers.Count <= index)
            {
                this.DataContainers.Add(new MarketDepthDataContainer());
            }

            this.DataContainers[index]?.Initialize(bids[i], PriceType.Bid);
            index++;
        }

        index = length;

        for (int i = 0; i < length; i++)
        {
            if (this.DataContainers.Count <= index)
            {
                this.DataContainers.Add(new MarketDepthDataContainer());
            }

            this.DataContainers[index]?.Initialize(asks[i], PriceType.Ask);
            index++;
        }

        this.TotalBid = bids.Sum(x => x.Size);
        this.TotalAsk = asks.Sum(x => x.Size);
    }

    public void Dispose()
    {
        this.Level2UnsubscribeEvents(this.CurrentSymbol);
    }

    private void Level2UnsubscribeEvents(Symbol? symbol)
    {
        if (symbol != null)
            symbol.NewLevel2 -= this.OnNewLevel2;
    }

    private void Level2SubscribeEvents(Symbol? symbol)
    {
        if (symbol != null)
            symbol.NewLevel2 += this.OnNewLevel2;
    }

    /// <summary>
    /// The quote callback runs on every update, even when the recalculation is deferred.
    /// </summary>
    private void OnNewLevel2(Symbol symbol, Level2Quote quote, DOMQuote snapshot)
    {
        this.OnNewLevelDebounce();
        this.OnNewLevel2Quote?.Invoke(quote);
    }

    private void OnNewLevelDebounce()
    {
        // The timestamp is saved only after a calculation, so quotes inside the window just set
        // the flag.
        if (this.IsDelayComplete(out var current))
        {
            this.Calculate(false);
            this._lastNewLevelCalculationTicks = current;
            return;
        }

        this._needCalculate = true;
    }

    private void Calculate(bool isForceUpdate = false)
    {
        // A symbol being deleted is skipped so its depth of market is not read.
        if (this.CurrentSymbol == null || this.CurrentSymbol.State == BusinessObjectState.Deleting)
            return;

        if (!this.IsActive)
            return;

        (Level2Item[] asks, Level2Item[] bids) collections;

        // An external source fully replaces the symbol's own depth of market.
        if (this.OnExternalSource != null)
        {
            collections = this.OnExternalSource();
        }
        else
        {
            var dom = this.CurrentSymbol.DepthOfMarket.GetDepthOfMarketAggregatedCollections(new GetDepthOfMarketParameters()
            {
                GetLevel2ItemsParameters = new GetLevel2ItemsParameters()
                {
                    AggregateMethod = this.AggregateByPrice ? AggregateMethod.PriceBased : AggregateMethod.TickBased,
                    CustomTickSize = this.CustomTickSize,
                    CalculateCumulative = true,
                    LevelsCount = this.Level2Count,
                },
                CalculateImbalancePercent = true,
            });

            collections = (dom.Asks, dom.Bids);
        }

        // Max on an empty array throws, so an empty side counts as 0.
        double asksMax = collections.asks.Any() ? collections.asks.Max(x => x.Size) : 0;
        double bidsMax = collections.bids.Any() ? collections.bids.Max(x => x.Size) : 0;

        this._askArray = collections.asks;
        this._bidArray = collections.bids;

        this.MaxAskBidSize = Math.Max(asksMax, bidsMax);

        // When the size no longer matches the 2 * min layout, the list is rebuilt and listeners
        // learn that the level count changed.
        if (Math.Min(this._askArray.Length, this._bidArray.Length) * 2 != this.DataContainers.Count)
        {
            isForceUpdate = true;
        }

        this.Level2Initialize(this._askArray, this._bidArray, isForceUpdate);

        if (isForceUpdate)
        {
            this.OnLevel2CountChanged?.Invoke();
        }

        this.OnCalculate?.Invoke();
    }

    private bool IsDelayComplete(out long current)
    {
        current = Core.Instance.TimeUtils.DateTimeUtcNow.Ticks;
        // Strict comparison: exactly 500 ms after the last calculation still counts as inside the
        // window.
        return current - this._lastNewLevelCalculationTicks > this._onNewLevelLimitTicks;
    }

    private bool _isActive;
    private Symbol? _currentSymbol;
    private bool _needCalculate;

    private long _onNewLevelLimitTicks;
    private long _lastNewLevelCalculationTicks;

    private Level2Item[] _askArray;
    private Level2Item[] _bidArray;
}
