/*
 * Builds delta bars from trade ticks. Each bar stays open until its signed delta (buy volume minus
 * sell volume) reaches the configured value, and then a new bar begins. Initialize reads the delta
 * size and the symbol's delta calculation method. AggregateHistory turns a Last-tick history into
 * bars, and ProcessQuote continues the same aggregation on live trades while raising history
 * events. Both paths cut each trade into chunks of at most the delta value and pass them to the
 * shared core AggregateItem, which keeps the open bar and its running delta in _barCurrent and
 * _delta across calls.
 */
using System.Runtime.CompilerServices;
using TradingPlatform.BusinessLayer;

namespace HistoryProcessorDeltaBars;

/// <summary>
/// Represent a delta bars price series (volume profile) history processor.
/// </summary>
public sealed class HistoryProcessorDeltaBars : HistoryProcessor
{
    /// <summary>
    /// Delta size of one bar, copied from the aggregation in Initialize. Trades are also split into
    /// chunks of this size.
    /// </summary>
    private int _value;
    /// <summary>
    /// Decides how a tick's side is judged: by its aggressor flag, or, for TickDirection, by
    /// converting the tick direction.
    /// </summary>
    private DeltaCalculationType _method;
    /// <summary>
    /// Signed running delta of the open bar. Buys add their volume, sells subtract it and other
    /// flags add 0. It is reset to 0 when a bar closes exactly on the delta value.
    /// </summary>
    private double _delta;
    /// <summary>
    /// The bar still being built. It is null at start and after a bar closes exactly on the delta
    /// value.
    /// </summary>
    private HistoryItemBar _barCurrent;

    /// <summary>
    /// A method that results a delta bars aggregation information.
    /// </summary>
    /// <returns>An aggregation information instance.</returns>
    [RequiredByHistoryProcessors]
    public static HistoryAggregation GetInfo() => new HistoryAggregationDeltaBars(1000);

    /// <summary>
    /// Runs once before the type is first used. It checks the signatures of the Core assembly and
    /// of this assembly, and checks that both carry the same product and version; in the shown
    /// guard code a failed check ends the process.
    /// </summary>
    static HistoryProcessorDeltaBars()
    {
        Verification.SignatureGuard.EnsureSigned(typeof(Core).Assembly.Location);
        Verification.SignatureGuard.EnsureSigned(typeof(HistoryProcessorDeltaBars).Assembly.Location);
        Verification.AssemblyIdentityGuard.EnsureSameProduct(typeof(Core).Assembly, typeof(HistoryProcessorDeltaBars).Assembly);
    }

    /// <summary>
    /// Returns if it is required to subscribe a market quote depth updates or the current version doesn't support a quote depth.
    /// </summary>
    public override SubscribeQuoteType? GetSubscribeQuoteType => SubscribeQuoteType.Last;

    public HistoryProcessorDeltaBars()
    {
        IsResetOnDayOpeningAllowed = true;
    }

    /// <summary>
    /// Initializes a history processor before starting history processing.
    /// </summary>
    /// <param name="historyRequestParameters">History request parameters.</param>
    public override void Initialize(HistoryRequestParameters historyRequestParameters)
    {
        base.Initialize(historyRequestParameters);

        // Only delta-bar aggregations are accepted. Any other aggregation type throws, with its
        // name appended to the message.
        if (historyRequestParameters.Aggregation is not HistoryAggregationDeltaBars aggregation)
        {
            throw new InvalidOperationException(a.ah.냎() + historyRequestParameters.Aggregation.Name);
        }

        _value = aggregation.DeltaValue;
        // A null symbol falls back to the enum's default value.
        _method = historyRequestParameters.Symbol?.DeltaCalculationType ?? default;
    }

    /// <summary>
    /// Processes a source history according to the specified parameters.
    /// </summary>
    /// <param name="historyHolder">The source history holder that contains the history to process and specified parameters.</param>
    /// <returns>The processed result history.</returns>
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

        // The source must be tick history of Last trades, since each item is read for last price,
        // volume, aggressor flag and tick direction. Other aggregations or history types throw.
        if (historyHolder.RequestParameters.Aggregation is not HistoryAggregationTick aggregation)
        {
            throw new InvalidOperationException(a.ah.냯());
        }

        if (aggregation.HistoryType != HistoryType.Last)
        {
            throw new InvalidOperationException(a.ah.냬());
        }

        List<IHistoryItem> items = new();
        IList<IHistoryItem> history = historyHolder.History;
        // True when no bar was open on entry. If a bar is already open, the first bar completed in
        // this call is not added; it only switches isHistory on, so later bars and the final open
        // bar are returned.
        bool isHistory = _barCurrent == null;

        for (int i = 0; i < history.Count; i++)
        {
            // On cancellation the bars finished so far are returned, without the open bar.
            if (historyHolder.RequestParameters.CancellationToken.IsCancellationRequested)
            {
                return items;
            }

            IHistoryItem item = history[i];
            double price = item[PriceType.Last];
            double volume = item[PriceType.Volume];
            double openInterest = item[PriceType.OpenInterest];
            double fundingRate = item[PriceType.FundingRate];
            AggressorFlag flag = (AggressorFlag)item[PriceType.AggressorFlag];
            TickDirection direction = (TickDirection)item[PriceType.TickDirection];

            // Each trade is cut into whole chunks of _value plus a remainder, so one large trade
            // can close several bars. Example: with _value 1000 and no open bar, a 2500 buy gives
            // two 1000 chunks that each open and close a bar at once, then a 500 chunk that leaves
            // a new bar open with delta 500.
            int loops = (int)(volume / _value);
            for (int j = 0; j < loops; j++)
            {
                // Each chunk keeps the trade's own time, so bars cut from one trade share its
                // timestamp.
                IHistoryItem result = AggregateItem(history[i].TicksLeft, price, _value, flag, direction, openInterest, fundingRate);

                if (result != null)
                {
                    if (isHistory)
                    {
                        items.Add(result);
                    }
                    else
                    {
                        isHistory = true;
                    }
                }
            }

            // The leftover or fractional volume takes the same path. A zero remainder is skipped,
            // so a zero-volume tick adds nothing.
            double left = volume % _value;
            if (left != 0)
            {
                IHistoryItem result = AggregateItem(history[i].TicksLeft, price, left, flag, direction, openInterest, fundingRate);

                if(result != null)
                {
                    if (isHistory)
                    {
                        items.Add(result);
                    }
                    else
                    {
                        isHistory = true;
                    }
                }
            }
        }

        // The still-open bar is returned last as a partial bar. _barCurrent stays set, so later
        // ProcessQuote calls keep extending it.
        if (_barCurrent != null & isHistory)
        {
            items.Add(_barCurrent);
        }

        return items;
    }

    /// <summary>
    /// Processes a new bars. It updates a current bar and adds a new one.
    /// </summary>
    /// <param name="messageQuote">New quote message received.</param>
    public override void ProcessQuote(MessageQuote messageQuote)
    {
        // Only trade (Last) messages build bars; other quote messages are ignored.
        if (messageQuote is not Last last)
        {
            return;
        }

        double price = last.Price;
        double volume = last.Size;
        double volume2 = last.OpenInterest;
        double volume3 = last.QuoteAssetVolume;
        AggressorFlag flag = last.AggressorFlag;
        TickDirection direction = last.TickDirection;

        // Live trades are split into chunks exactly as in AggregateHistory, and each chunk raises
        // its own history events.
        int loops = (int)(volume / _value);
        for (int j = 0; j < loops; j++)
        {
            AggregateItem(messageQuote.Time.Ticks, price, _value, flag, direction, volume2);
        }

        double left = volume % _value;
        if (left != 0)
        {
            AggregateItem(messageQuote.Time.Ticks, price, left, flag, direction, volume2);
        }
    }

    /// <summary>
    /// A time left for the current bar finish.
    /// </summary>
    /// <returns>A time string value.</returns>
    public override string GetTimeToNextBar()
    {
        // With no open bar there is nothing to report, so null is returned.
        if (_barCurrent == null)
        {
            return null;
        }

        // Reports the delta still needed to close the bar, not a time. For _value 1000 and _delta
        // -350 this gives 650, formatted with the a.ah.납() string.
        return (_value - Math.Abs(_delta)).ToString(a.ah.납());
    }

    /// <summary>
    /// Processes an object disposing.
    /// </summary>
    public override void Dispose()
    {
        // After disposal, the next aggregated chunk starts a fresh bar.
        _barCurrent = null;

        base.Dispose();
    }

    /// <summary>
    /// Live wrapper around the core aggregation that turns its result into events. It passes NaN as
    /// the funding rate, so updates keep the bar's stored funding rate and new bars get NaN.
    /// </summary>
    private void AggregateItem(long time, double price, double volume, AggressorFlag flag, TickDirection direction, double volume2)
    {
        // Recorded before aggregating. True means this chunk will start a new bar.
        bool isHistory = _barCurrent == null ? true : false;
        IHistoryItem result = AggregateItem(time, price, volume, flag, direction, volume2, double.NaN);

        if (result != null)
        {
            // A bar finished, so it gets a final update. If an overflow or reset has already
            // opened a successor bar, that bar is announced as new.
            OnHistoryItemUpdated(new HistoryEventArgs
            {
                HistoryItem = result
            });

            if (_barCurrent != null)
            {
                OnNewHistoryItem(new HistoryEventArgs
                {
                    HistoryItem = _barCurrent
                });
            }
        }
        else
        {
            // No bar finished. A bar that this chunk just created is announced as new; otherwise
            // the open bar is reported as updated.
            if (isHistory)
            {
                OnNewHistoryItem(new HistoryEventArgs
                {
                    HistoryItem = _barCurrent
                });
            }
            else
            {
                OnHistoryItemUpdated(new HistoryEventArgs
                {
                    HistoryItem = _barCurrent
                });
            }
        }
    }

    /// <summary>
    /// Core aggregation shared by the history and live paths. It adds one chunk to the open bar and
    /// returns the bar it completed, or null when none completed; _barCurrent and _delta carry the
    /// state between calls.
    /// </summary>
    private IHistoryItem AggregateItem(long time, double price, double volume, AggressorFlag flag, TickDirection direction, double volume2, double volumeLast)
    {
        IHistoryItem result = null;
        // With no open bar, the chunk starts one. A chunk whose delta alone equals _value closes
        // that bar at once, as every full-size buy or sell chunk does.
        if (_barCurrent == null)
        {
            _barCurrent = new HistoryItemBar
            {
                TicksLeft = time,
                TicksRight = time + 1,
                Open = price,
                High = price,
                Low = price,
                Close = price,
                Volume = volume,
                Ticks = 1,
                OpenInterest = volume2,
                FundingRate = volumeLast
            };
            _delta = GetValueByFlag(volume, flag, direction);

            if (Math.Abs(_delta) == _value)
            {
                result = _barCurrent;
                _barCurrent = null;
                _delta = 0;
            }
        }
        else if (IsResetRequired(_barCurrent.TicksLeft, time))
        {
            // When the base class IsResetRequired asks for a reset between the bar's start and
            // this time, the open bar is closed whatever its delta and returned, and this chunk
            // starts the next bar.
            result = _barCurrent;
            _barCurrent = new HistoryItemBar
            {
                TicksLeft = time,
                TicksRight = time + 1,
                Open = price,
                High = price,
                Low = price,
                Close = price,
                Volume = volume,
                Ticks = 1,
                OpenInterest = volume2,
                FundingRate = volumeLast
            };
            _delta = GetValueByFlag(volume, flag, direction);
        }
        else
        {
            // Same bar: widen its time and price range, move the close and count the tick. A NaN
            // open interest or funding rate leaves the stored value as it is.
            _barCurrent.TicksRight = Math.Max(_barCurrent.TicksRight, time);
            _barCurrent.High = Math.Max(_barCurrent.High, price);
            _barCurrent.Low = Math.Min(_barCurrent.Low, price);
            _barCurrent.Close = price;
            _barCurrent.Ticks++;
            if (!double.IsNaN(volume2))
            {
                _barCurrent.OpenInterest = volume2;
            }
            if (!double.IsNaN(volumeLast))
            {
                _barCurrent.FundingRate = volumeLast;
            }
            _barCurrent.Volume += volume;
            _delta += GetValueByFlag(volume, flag, direction);

            // An exact hit on the delta value closes the bar and leaves no bar open.
            if (Math.Abs(_delta) == _value)
            {
                result = _barCurrent;
                _barCurrent = null;
                _delta = 0;
            }
            else if (Math.Abs(_delta) > _value)
            {
                // Overshoot: the excess moves into a new bar. Example: with _value 1000, an open
                // bar with _delta 700 plus a 500 buy makes 1200; the closed bar loses 200 volume,
                // and the new bar starts with volume 200 and delta 200. Chunks never exceed
                // _value, so the excess stays below _value.
                double difference = Math.Abs(_delta) - _value;
                _barCurrent.Volume -= difference;
                result = _barCurrent;
                _barCurrent = new HistoryItemBar
                {
                    TicksLeft = time,
                    TicksRight = time + 1,
                    Open = price,
                    High = price,
                    Low = price,
                    Close = price,
                    Volume = difference,
                    Ticks = 1,
                    OpenInterest = volume2,
                    FundingRate = volumeLast
                };
                _delta = GetValueByFlag(difference, flag, direction);
            }
        }

        return result;
    }

    /// <summary>
    /// Returns the signed contribution of a volume to the delta: +value for buys, -value for sells,
    /// and 0 for any other flag. With TickDirection the flag comes from converting the tick
    /// direction, not from the aggressor flag.
    /// </summary>
    private double GetValueByFlag(double value, AggressorFlag flag, TickDirection direction)
    {
        if (_method == DeltaCalculationType.TickDirection)
        {
            flag = Symbol.ConvertTickDirection(direction);
        }

        return flag switch
        {
            AggressorFlag.Buy => value,
            AggressorFlag.Sell => -value,
            _ => 0,
        };
    }
}
