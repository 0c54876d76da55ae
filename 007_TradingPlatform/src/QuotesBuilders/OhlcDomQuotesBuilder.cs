/*
 * Replays one bar as four DOM snapshots in the order Open, High, Low, Close, each one DateTime
 * tick after the previous, starting at the bar's start time. Each snapshot has a single ask at the
 * OHLC price and a single bid a configured number of ticks below it. The bar volume, or its tick
 * count when volume is NaN, is split in four and normalized once, and all eight levels share that
 * size. A first stack item that is not a bar produces no snapshots.
 */
namespace QuotesBuilders
{
    using EmulatorBasedHelper;

    internal sealed class OhlcDomQuotesBuilder : VolumeQuotesBuilder
    {
        /// <summary>
        /// Ticks between each ask and its bid, applied with the tick size of the first
        /// VariableTickList entry.
        /// </summary>
        private readonly int _offsetInTicks;

        public OhlcDomQuotesBuilder(TradingPlatform.BusinessLayer.Integration.MessageSymbol symbol, bool fixedVolume, double volume,
            int offsetBetweenBidAndAskInTicks)
            : base(symbol, fixedVolume, volume)
        {
            _offsetInTicks = offsetBetweenBidAndAskInTicks;
        }

        public override IEnumerable<QuotesHolder> Build(TradingPlatform.BusinessLayer.IHistoryItem[] stack)
        {
            var historyItemBar = stack[0] as TradingPlatform.BusinessLayer.HistoryItemBar;
            if (historyItemBar == null)
            {
                return Array.Empty<QuotesHolder>();
            }

            // Each snapshot gets a quarter share because four are emitted; volume 40 gives 10
            // before normalizing. NormalizeVolume may then clamp the value to MinLot or MaxLot,
            // round it down to a LotStep multiple, or replace it with the fixed volume.
            var portionOfVolume = NormalizeVolume((double.IsNaN(historyItemBar.Volume) ? historyItemBar.Ticks : historyItemBar.Volume) * 0.25);

            return
            [
                new()
                {
                    // Open snapshot at offset zero. With offset 1 and tick 0.5, an Open of 20.0
                    // quotes a bid of 19.5 and an ask of 20.0.
                    Dom = new DomWrapper
                    {
                        SymbolId = Symbol.Id,
                        QuoteTime = historyItemBar.TimeLeft,
                        Bids =
                        [
                            new()
                            {
                                Id = IdGenerator.NewId(),
                                Price = historyItemBar.Open - (_offsetInTicks * Symbol.VariableTickList.First().TickSize),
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
                },
                new()
                {
                    Dom = new DomWrapper
                    {
                            SymbolId = Symbol.Id,
                            QuoteTime = historyItemBar.TimeLeft.AddTicks(1),
                            Bids =
                            [
                                new()
                                {
                                    // High snapshot, one DateTime tick after the open.
                                    Id = IdGenerator.NewId(),
                                    Price = historyItemBar.High - (_offsetInTicks * Symbol.VariableTickList.First().TickSize),
                                    Size = portionOfVolume
                                }
                            ],
                            Asks =
                            [
                                new()
                                {
                                    Id = IdGenerator.NewId(),
                                    Price = historyItemBar.High,
                                    Size = portionOfVolume
                                }
                            ]
                    }
                },
                new()
                {
                    Dom = new DomWrapper
                    {
                        SymbolId = Symbol.Id,
                        QuoteTime = historyItemBar.TimeLeft.AddTicks(2),
                        Bids =
                        [
                            new()
                            {
                                // Low snapshot; its bid goes below Low itself by the offset.
                                Id = IdGenerator.NewId(),
                                Price = historyItemBar.Low - (_offsetInTicks * Symbol.VariableTickList.First().TickSize),
                                Size = portionOfVolume
                            }
                        ],
                        Asks =
                        [
                            new()
                            {
                                Id = IdGenerator.NewId(),
                                Price = historyItemBar.Low,
                                Size = portionOfVolume
                            }
                        ]
                    }
                },
                new()
                {
                    Dom = new DomWrapper
                    {
                        SymbolId = Symbol.Id,
                        QuoteTime = historyItemBar.TimeLeft.AddTicks(3),
                        Bids =
                        [
                            new()
                            {
                                // Close snapshot last, at offset three, so the sequence ends on
                                // the close price.
                                Id = IdGenerator.NewId(),
                                Price = historyItemBar.Close - (_offsetInTicks * Symbol.VariableTickList.First().TickSize),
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
                }
            ];
        }
    }
}
