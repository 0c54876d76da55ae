// The Renko brick builders' base under the names its two subclasses (HistoryProcessorRenkoHL, HistoryProcessorRenkoHeikinAshi)
// use: it is the builder base 냭.RenkoBuilder (src/_/RenkoBuilder.cs). Each name below is joined to the RenkoBuilder
// member of the same signature and role; nothing is computed here.
using TradingPlatform.BusinessLayer;

namespace HistoryProcessorRenko;

internal abstract class HistoryProcessorRenkoBase : 냭.RenkoBuilder
{
    protected HistoryProcessorRenkoBase(bool useBothWicks) : base(useBothWicks) { }

    // Repaints the current brick from an item (the subclasses call it with the last history item).
    protected void CalculateBarPrices(IHistoryItem item) => HandleUpdatedHistoryItem(item);
    // Starts the current brick at a price.
    protected void CalculateBarPrices(double open, double volume, double quoteAssetVolume, long ticksLeft, double openInterest, double fundingRate) => StartCurrentBar(open, volume, quoteAssetVolume, ticksLeft, openInterest, fundingRate);
    protected void GetOHLCFromItem(IHistoryItem item, out double price, out double volume, out double quoteAssetVolume, out double openInterest, out double fundingRate) => GetItemValues(item, out price, out volume, out quoteAssetVolume, out openInterest, out fundingRate);
    // Whether the item is complete (a finished bar), the RenkoBuilder check the last item of a history passes before it is used.
    protected bool IsSessionStarted(IHistoryItem item) => IsItemComplete(item);
    protected void SetCurrentBar(IList<IHistoryItem> items, bool replaceFirst) => AppendCurrentBar(items, replaceFirst);
    // Resets the tracked extremes of the current brick once bricks closed.
    protected void FillBaseItem() => ResetCurrentBarExtremes();
    protected void CalculateBar(IList<IHistoryItem> items, Trend trend) => AddBrick(items, trend);
    protected void CalculateBar(IList<IHistoryItem> items, double volume, double quoteAssetVolume) => AddVolume(items, volume, quoteAssetVolume);
    protected void CalculateBar(IList<IHistoryItem> items) => SpreadBrickTimes(items);
    protected double BrickSizeValue(Trend trend) => GetBrickOffset(trend);

    protected IHistoryItem BaseItem { get => _lastItem; set => _lastItem = value; }
    protected HistoryItemBar _baseItemBar => _baseBar;
    protected bool _isFirstBar { get => _firstBrick; set => _firstBrick = value; }
    protected Symbol BrickSize => _symbol;
    protected int BrickCountValue => _brickSize;
    // The aggregation's ShowWicks: session and current-brick extremes are tracked for the wicks.
    protected bool HighLowVisibility => _showWicks;
    // Tick periods: items are single prices of the history type and bring their volume.
    protected bool ShowWicks => _isTickPeriod;
    protected HistoryType OriginalHistoryType => _historyType;
    protected double SessionHigh { get => _sessionHigh; set => _sessionHigh = value; }
    protected double SessionLow { get => _sessionLow; set => _sessionLow = value; }
    protected double CurrentBarRealHigh { get => _currentBarHigh; set => _currentBarHigh = value; }
    protected double CurrentBarRealLow { get => _currentBarLow; set => _currentBarLow = value; }
}
