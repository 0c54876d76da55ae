/*
 * Turns one history bar into synthetic top-of-book quotes for replay, each quote holding a single
 * bid level and a single ask level around a price taken from the bar. Every class reads only
 * items[0] and returns no quotes when that item is not a HistoryItemBar. The bid is placed
 * bidOffset ticks below the chosen price and the ask askOffset ticks above it, with the first
 * entry of Symbol.VariableTickList as the tick size; First() throws InvalidOperationException if
 * that list is empty. The classes differ in which prices they emit: the open alone,
 * open-high-low-close, or every price stepped through the bar's range. Quotes from one bar are
 * spaced one DateTime tick apart after bar.TimeLeft, so they keep their order and have distinct
 * times.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Trading_Platform.PresentationLayer.Plugins.Replay;

/// <summary>
/// Emits one quote per bar, centred on the open price and stamped at bar.TimeLeft, with both sides
/// sized from the full bar volume.
/// </summary>
internal sealed class NoBookDataSource : ReplayDataSource
{
    /// <summary>
    /// Whole ticks added above the base price for the ask. Together with the bid offset it sets the
    /// synthetic spread, so offsets of 1 and 1 put bid and ask two ticks apart.
    /// </summary>
    private readonly int askOffset;
    private readonly int bidOffset;

    public NoBookDataSource(MessageSymbol symbol, bool ignoreMinQuoteTime, double speed, int askOffset, int bidOffset) : base(symbol, ignoreMinQuoteTime, speed)
    {
        this.askOffset = askOffset;
        this.bidOffset = bidOffset;
    }

    /// <summary>
    /// Reads only items[0], so items must hold at least one element: an empty array throws
    /// IndexOutOfRangeException, and later elements are ignored. A first item that is not a bar
    /// yields an empty sequence rather than an error.
    /// </summary>
    public override IEnumerable<QuotesHolder> GetQuotes(IHistoryItem[] items)
    {
        if (items[0] is not HistoryItemBar bar)
            return Array.Empty<QuotesHolder>();

        // One size value is computed once and shared by the bid and the ask level.
        var size = ConvertSize(bar.Volume);

        return new QuotesHolder[]
        {
            new()
            {
                Dom = new DomWrapper
                {
                    SymbolId = Symbol.Id,
                    QuoteTime = bar.TimeLeft,
                    Bids = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            // Each level gets a fresh id from IdGenerator. With Open 100, tick
                            // size 0.25 and bidOffset 1, the bid is 100 - 1 * 0.25 = 99.75.
                            Id = IdGenerator.GetNext(),
                            Price = bar.Open - bidOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    },
                    Asks = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            // With askOffset 2 and the same inputs, the ask is 100 + 2 * 0.25 =
                            // 100.5. Zero offsets make both bid and ask equal the open.
                            Id = IdGenerator.GetNext(),
                            Price = bar.Open + askOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    }
                }
            }
        };
    }
}

/// <summary>
/// Builds the same single open-price quote as the class above: bid below and ask above bar.Open,
/// both sized from the full bar volume, stamped at bar.TimeLeft.
/// </summary>
internal sealed class ReplayDataSourceOpen : ReplayDataSource
{
    private readonly int askOffset;
    private readonly int bidOffset;

    public ReplayDataSourceOpen(MessageSymbol symbol, bool ignoreMinQuoteTime, double speed, int askOffset, int bidOffset) : base(symbol, ignoreMinQuoteTime, speed)
    {
        this.askOffset = askOffset;
        this.bidOffset = bidOffset;
    }

    public override IEnumerable<QuotesHolder> GetQuotes(IHistoryItem[] items)
    {
        // Only the first item is read. An empty array throws, and a non-bar item produces no
        // quotes.
        if (items[0] is not HistoryItemBar bar)
            return Array.Empty<QuotesHolder>();

        var size = ConvertSize(bar.Volume);

        return new QuotesHolder[]
        {
            new()
            {
                Dom = new DomWrapper
                {
                    SymbolId = Symbol.Id,
                    QuoteTime = bar.TimeLeft,
                    Bids = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            // The bid sits bidOffset ticks below the open, measured with the first
                            // tick size in VariableTickList.
                            Id = IdGenerator.GetNext(),
                            Price = bar.Open - bidOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    },
                    Asks = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            Id = IdGenerator.GetNext(),
                            Price = bar.Open + askOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    }
                }
            }
        };
    }
}

/// <summary>
/// Emits an opening quote, then a walk of quotes across the bar's range in steps of
/// tickDistribution ticks, then a closing quote, and divides the bar volume evenly among all of
/// them.
/// </summary>
internal sealed class ReplayDataSourceBarEveryTick : ReplayDataSource
{
    private readonly int askTicksOffset;
    private readonly int bidTicksOffset;
    /// <summary>
    /// May be Auto, which is resolved separately for each bar from that bar's open and close.
    /// </summary>
    private readonly EmulatorBasedHelper.EveryPriceInsideBarDirection direction;
    /// <summary>
    /// Number of ticks between consecutive walked prices; a larger value gives fewer quotes per
    /// bar.
    /// </summary>
    private readonly int tickDistribution;

    public ReplayDataSourceBarEveryTick(MessageSymbol symbol, bool ignoreMinQuoteTime, double speed, int askTicksOffset, int bidTicksOffset, EmulatorBasedHelper.EveryPriceInsideBarDirection direction, int tickDistribution) : base(symbol, ignoreMinQuoteTime, speed)
    {
        this.askTicksOffset = askTicksOffset;
        this.bidTicksOffset = bidTicksOffset;
        this.direction = direction;
        this.tickDistribution = tickDistribution;
    }

    public override IEnumerable<QuotesHolder> GetQuotes(IHistoryItem[] items)
    {
        if (items[0] is not HistoryItemBar bar)
            return Array.Empty<QuotesHolder>();

        var result = new List<QuotesHolder>();
        // Auto becomes Up when Close is above Open and Down otherwise, so a flat bar with Close
        // equal to Open walks downward.
        var dir = direction == EmulatorBasedHelper.EveryPriceInsideBarDirection.Auto ? bar.Close > bar.Open ? EmulatorBasedHelper.EveryPriceInsideBarDirection.Up : EmulatorBasedHelper.EveryPriceInsideBarDirection.Down : direction;
        // Only the first entry's tick size is used for every price in the bar.
        var tickSize = Symbol.VariableTickList.First().TickSize;
        // The range in ticks is rounded, divided by tickDistribution, truncated by the int cast,
        // then increased by one for the starting price. High 101, Low 100, tick 0.25 and
        // tickDistribution 2 give 4 ticks, 4 / 2 = 2, so 3 prices. With 5 ticks the division gives
        // 2.5, which truncates to 2, so there are again 3 prices and the walk stops one tick short
        // of the far extreme.
        var pricesInBar = (int)(Math.Round((bar.High - bar.Low) / tickSize) / tickDistribution) + 1;
        // Volume is split over the pricesInBar walked quotes plus the opening and closing quotes.
        // With 3 prices and volume 500, that is 500 / 5 = 100 per quote.
        var size = ConvertSize(bar.Volume / (pricesInBar + 2));
        // The opening quote is stamped at bar.TimeLeft and placed around the open price.
        result.Add(new QuotesHolder
        {
            Dom = new DomWrapper
            {
                SymbolId = Symbol.Id,
                QuoteTime = bar.TimeLeft,
                Bids = new List<PriceLevelItem>
                {
                    new PriceLevelItem
                    {
                        Id = IdGenerator.GetNext(),
                        Price = bar.Open - bidTicksOffset * tickSize,
                        Size = size,
                    }
                },
                Asks = new List<PriceLevelItem>
                {
                    new PriceLevelItem
                    {
                        Id = IdGenerator.GetNext(),
                        Price = bar.Open + askTicksOffset * tickSize,
                        Size = size,
                    }
                }
            }
        });
        // A resolved direction other than Up or Down matches no case, leaving only the opening and
        // closing quotes.
        switch (dir)
        {
            case EmulatorBasedHelper.EveryPriceInsideBarDirection.Down:
                for (var i = 0; i < pricesInBar; i++)
                {
                    // A Down bar walks from High toward Low, tickDistribution ticks at a time.
                    var price = bar.High - i * tickDistribution * tickSize;
                    // Quote i is stamped i + 1 DateTime ticks after TimeLeft, so the walk starts
                    // just after the opening quote at offset 0.
                    result.Add(new QuotesHolder
                    {
                        Dom = new DomWrapper
                        {
                            SymbolId = Symbol.Id,
                            QuoteTime = bar.TimeLeft.AddTicks(i + 1),
                            Bids = new List<PriceLevelItem>
                            {
                                new PriceLevelItem
                                {
                                    Id = IdGenerator.GetNext(),
                                    Price = price - bidTicksOffset * tickSize,
                                    Size = size,
                                }
                            },
                            Asks = new List<PriceLevelItem>
                            {
                                new PriceLevelItem
                                {
                                    Id = IdGenerator.GetNext(),
                                    Price = price + askTicksOffset * tickSize,
                                    Size = size,
                                }
                            }
                        }
                    });
                }
                break;
            case EmulatorBasedHelper.EveryPriceInsideBarDirection.Up:
                for (var i = 0; i < pricesInBar; i++)
                {
                    // An Up bar walks from Low toward High, tickDistribution ticks at a time.
                    var price = bar.Low + i * tickDistribution * tickSize;
                    // Uses the same timing as the Down walk. With Low 100, tick 0.25 and
                    // tickDistribution 2, the walked prices are 100, 100.5 and 101.
                    result.Add(new QuotesHolder
                    {
                        Dom = new DomWrapper
                        {
                            SymbolId = Symbol.Id,
                            QuoteTime = bar.TimeLeft.AddTicks(i + 1),
                            Bids = new List<PriceLevelItem>
                            {
                                new PriceLevelItem
                                {
                                    Id = IdGenerator.GetNext(),
                                    Price = price - bidTicksOffset * tickSize,
                                    Size = size,
                                }
                            },
                            Asks = new List<PriceLevelItem>
                            {
                                new PriceLevelItem
                                {
                                    Id = IdGenerator.GetNext(),
                                    Price = price + askTicksOffset * tickSize,
                                    Size = size,
                                }
                            }
                        }
                    });
                }
                break;
        }
        // The closing quote follows the last walked quote at offset pricesInBar + 1 ticks, so the
        // sequence ends on the close price even when the walk stopped short of it.
        result.Add(new QuotesHolder
        {
            Dom = new DomWrapper
            {
                SymbolId = Symbol.Id,
                QuoteTime = bar.TimeLeft.AddTicks(pricesInBar + 1),
                Bids = new List<PriceLevelItem>
                {
                    new PriceLevelItem
                    {
                        Id = IdGenerator.GetNext(),
                        Price = bar.Close - bidTicksOffset * tickSize,
                        Size = size,
                    }
                },
                Asks = new List<PriceLevelItem>
                {
                    new PriceLevelItem
                    {
                        Id = IdGenerator.GetNext(),
                        Price = bar.Close + askTicksOffset * tickSize,
                        Size = size,
                    }
                }
            }
        });
        // Holds pricesInBar + 2 quotes when the direction resolves to Up or Down, and 2 quotes
        // otherwise.
        return result;
    }
}

/// <summary>
/// Expands each bar into four quotes in the fixed order open, high, low, close, regardless of
/// whether the bar rose or fell.
/// </summary>
internal sealed class ReplayDataSourceBarFourTicks : ReplayDataSource
{
    private readonly int askOffset;
    private readonly int bidOffset;

    public ReplayDataSourceBarFourTicks(MessageSymbol symbol, bool ignoreMinQuoteTime, double speed, int askOffset, int bidOffset) : base(symbol, ignoreMinQuoteTime, speed)
    {
        this.askOffset = askOffset;
        this.bidOffset = bidOffset;
    }

    public override IEnumerable<QuotesHolder> GetQuotes(IHistoryItem[] items)
    {
        if (items[0] is not HistoryItemBar bar)
            return Array.Empty<QuotesHolder>();

        // Each of the four quotes carries a quarter of the bar volume; volume 400 gives 100 per
        // quote before ConvertSize.
        var size = ConvertSize(bar.Volume * 0.25);
        return new QuotesHolder[]
        {
            new()
            {
                Dom = new DomWrapper
                {
                    SymbolId = Symbol.Id,
                    QuoteTime = bar.TimeLeft,
                    Bids = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            Id = IdGenerator.GetNext(),
                            Price = bar.Open - bidOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    },
                    Asks = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            Id = IdGenerator.GetNext(),
                            Price = bar.Open + askOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    }
                }
            },
            new()
            {
                Dom = new DomWrapper
                {
                    SymbolId = Symbol.Id,
                    QuoteTime = bar.TimeLeft.AddTicks(1),
                    Bids = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            // This is the second quote, one DateTime tick after TimeLeft, centred
                            // on the high. The low and close quotes follow at two and three ticks.
                            Id = IdGenerator.GetNext(),
                            Price = bar.High - bidOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    },
                    Asks = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            Id = IdGenerator.GetNext(),
                            Price = bar.High + askOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    }
                }
            },
            new()
            {
                Dom = new DomWrapper
                {
                    SymbolId = Symbol.Id,
                    QuoteTime = bar.TimeLeft.AddTicks(2),
                    Bids = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            Id = IdGenerator.GetNext(),
                            Price = bar.Low - bidOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    },
                    Asks = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            Id = IdGenerator.GetNext(),
                            Price = bar.Low + askOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    }
                }
            },
            new()
            {
                Dom = new DomWrapper
                {
                    SymbolId = Symbol.Id,
                    QuoteTime = bar.TimeLeft.AddTicks(3),
                    Bids = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            Id = IdGenerator.GetNext(),
                            Price = bar.Close - bidOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    },
                    Asks = new List<PriceLevelItem>
                    {
                        new PriceLevelItem
                        {
                            Id = IdGenerator.GetNext(),
                            Price = bar.Close + askOffset * Symbol.VariableTickList.First().TickSize,
                            Size = size,
                        }
                    }
                }
            }
        };
    }
}
