/*
 * Expands one bar into a sequence of DOM snapshots that walk through the price levels inside it.
 * The sequence starts with a snapshot at the open, then has one snapshot per level stepping from
 * High down or from Low up, and ends with a snapshot at the close. Each snapshot holds one ask and
 * one bid a fixed tick offset below it. Each QuoteTime is the bar start plus a rising count of
 * DateTime ticks, so the snapshots stay in time order within the bar. All levels carry the same
 * normalized size, a share of the bar volume spread over the levels plus the open and close
 * snapshots.
 */
namespace QuotesBuilders
{
    using EmulatorBasedHelper;

    internal sealed class EveryPriceDomQuotesBuilder : VolumeQuotesBuilder
    {
        /// <summary>
        /// Distance in ticks by which every bid is placed below its ask.
        /// </summary>
        private readonly int _offsetInTicks;
        /// <summary>
        /// Number of price ticks between consecutive levels. It is both the divisor of the level
        /// count and the step multiplier of the walk, which keeps the two consistent.
        /// </summary>
        private readonly int _ticksPerInterval;
        private readonly EmulatorBasedHelper.EveryPriceInsideBarDirection _priceDirection;

        public EveryPriceDomQuotesBuilder(TradingPlatform.BusinessLayer.Integration.MessageSymbol symbol, bool fixedVolume, double volume,
            int offsetBetweenBidAndAskInTicks, EmulatorBasedHelper.EveryPriceInsideBarDirection priceDirection,
            int ticksPerInterval)
            : base(symbol, fixedVolume, volume)
        {
            _offsetInTicks = offsetBetweenBidAndAskInTicks;
            _priceDirection = priceDirection;
            _ticksPerInterval = ticksPerInterval;
        }

        public override IEnumerable<QuotesHolder> Build(TradingPlatform.BusinessLayer.IHistoryItem[] stack)
        {
            var historyItemBar = stack[0] as TradingPlatform.BusinessLayer.HistoryItemBar;
            if (historyItemBar == null)
            {
                return Array.Empty<QuotesHolder>();
            }

            var quotes = new List<QuotesHolder>();
            // Auto resolves to Up only when Close is strictly above Open, so a flat or falling bar
            // walks Down. An explicit direction is used as given.
            var effectivePriceDirection =
                _priceDirection == EmulatorBasedHelper.EveryPriceInsideBarDirection.Auto
                    ? historyItemBar.Close > historyItemBar.Open
                        ? EmulatorBasedHelper.EveryPriceInsideBarDirection.Up
                        : EmulatorBasedHelper.EveryPriceInsideBarDirection.Down
                    : _priceDirection;
            // The tick size comes from the first VariableTickList entry, and the same size is used
            // for every level and offset.
            var tickSize = Symbol.VariableTickList.First().TickSize;
            // Counts levels from one end inclusive: the range is rounded to whole ticks, divided
            // by the interval, truncated, and one is added. For example, High 101.00, Low 100.00,
            // tick 0.25 and interval 2 give round(4)=4, then 4/2=2, so 3 levels. With interval 3
            // instead, 4/3 truncates to 1, giving 2 levels, so the walk stops short of the far
            // end.
            var priceLevels = (int)(Math.Round((historyItemBar.High - historyItemBar.Low) / tickSize) / _ticksPerInterval) + 1;
            // Divided by levels plus two so that the open and close snapshots get a share too;
            // volume 50 over 3 levels gives 10 before normalizing. Volume is not replaced by Ticks
            // here, so a NaN volume reaches NormalizeVolume as NaN and becomes MaxLot unless the
            // size is fixed.
            var portionOfVolume = NormalizeVolume(historyItemBar.Volume / (priceLevels + 2));

            // Opening snapshot at the bar start time, with offset zero and the ask at Open.
            quotes.Add(new QuotesHolder
            {
                Dom = new DomWrapper
                {
                    SymbolId = Symbol.Id,
                    QuoteTime = historyItemBar.TimeLeft,
                    Bids =
                    [
                        new()
                        {
                            Id = IdGenerator.NewId(),
                            Price = historyItemBar.Open - (_offsetInTicks * tickSize),
                            Size = portionOfVolume
                        }
                    ],
                    Asks =
                    [
                        new()
                        {
                            Id = IdGenerator.NewId(),
                            Price = historyItemBar.Open,
                            Size = portionOfVolume
                        }
                    ]
                }
            });

            // Only Up and Down run a level walk; any other resolved value leaves just the open and
            // close snapshots.
            switch (effectivePriceDirection)
            {
                case EmulatorBasedHelper.EveryPriceInsideBarDirection.Down:
                    for (var i = 0; i < priceLevels; i++)
                    {
                        // The ask steps down one interval per level from High, and the bid keeps the
                        // same offset below it.
                        var price = historyItemBar.High - (i * _ticksPerInterval * tickSize);

                        // QuoteTime offset i+1 places each level after the opening snapshot. In
                        // the example above, the asks go 101.00, 100.50, 100.00.
                        quotes.Add(new QuotesHolder
                        {
                            Dom = new DomWrapper
                            {
                                SymbolId = Symbol.Id,
                                QuoteTime = historyItemBar.TimeLeft.AddTicks(i + 1),
                                Bids =
                                [
                                    new()
                                    {
                                        Id = IdGenerator.NewId(),
                                        Price = price - (_offsetInTicks * tickSize),
                                        Size = portionOfVolume
                                    }
                                ],
                                Asks =
                                [
                                    new()
                                    {
                                        Id = IdGenerator.NewId(),
                                        Price = price,
                                        Size = portionOfVolume
                                    }
                                ]
                            }
                        });
                    }

                    break;

                case EmulatorBasedHelper.EveryPriceInsideBarDirection.Up:
                    for (var i = 0; i < priceLevels; i++)
                    {
                        // The ask steps up one interval per level from Low.
                        var price = historyItemBar.Low + (i * _ticksPerInterval * tickSize);

                        // Mirrors the Down walk, and bids still sit _offsetInTicks below each ask.
                        quotes.Add(new QuotesHolder
                        {
                            Dom = new DomWrapper
                            {
                                SymbolId = Symbol.Id,
                                QuoteTime = historyItemBar.TimeLeft.AddTicks(i + 1),
                                Bids =
                                [
                                    new()
                                    {
                                        Id = IdGenerator.NewId(),
                                        Price = price - (_offsetInTicks * tickSize),
                                        Size = portionOfVolume
                                    }
                                ],
                                Asks =
                                [
                                    new()
                                    {
                                        Id = IdGenerator.NewId(),
                                        Price = price,
                                        Size = portionOfVolume
                                    }
                                ]
                            }
                        });
                    }

                    break;
            }

            // Closing snapshot one DateTime tick after the last level, so its time follows every
            // walk snapshot.
            quotes.Add(new QuotesHolder
            {
                Dom = new DomWrapper
                {
                    SymbolId = Symbol.Id,
                    QuoteTime = historyItemBar.TimeLeft.AddTicks(priceLevels + 1),
                    Bids =
                    [
                        new()
                        {
                            Id = IdGenerator.NewId(),
                            Price = historyItemBar.Close - (_offsetInTicks * tickSize),
                            Size = portionOfVolume
                        }
                    ],
                    Asks =
                    [
                        new()
                        {
                            Id = IdGenerator.NewId(),
                            Price = historyItemBar.Close,
                            Size = portionOfVolume
                        }
                    ]
                }
            });

            // For Up or Down, the list holds priceLevels + 2 snapshots in time order.
            return quotes;
        }
    }
}
