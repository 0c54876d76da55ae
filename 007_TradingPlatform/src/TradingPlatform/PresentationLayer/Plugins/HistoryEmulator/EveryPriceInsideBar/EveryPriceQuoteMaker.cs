/*
 * Converts one history bar into an ordered run of single-level quotes that passes through the
 * bar's price range. A first quote sits at Open, a sweep of num prices follows from High downward
 * or Low upward with divider ticks between them, and a last quote sits at Close. Bid and ask of
 * each quote lie minus and plus ticks around its price. All quotes share the volume equally and
 * are stamped one DateTime tick apart from TimeLeft onward.
 */
using EmulatorBasedHelper;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.PresentationLayer.Plugins.HistoryEmulator.EveryPriceInsideBar;

internal sealed class EveryPriceQuoteMaker : QuoteMaker
{
	/// <summary>
	/// Ask offset in ticks above every quoted price; minus is the bid offset below it, and a zero
	/// pair gives bid equal to ask.
	/// </summary>
	private readonly int plus;

	private readonly int minus;

	/// <summary>
	/// Sweep direction setting; ByBarType is resolved per bar in MakeQuotes, other values apply
	/// unchanged.
	/// </summary>
	private readonly EveryPriceInsideBarDirection direction;

	/// <summary>
	/// Number of ticks between consecutive sweep prices; it also divides the range when the step
	/// count is derived.
	/// </summary>
	private readonly int divider;

	public EveryPriceQuoteMaker(MessageSymbol symbol, bool needQuoteEveryTick, double volumeMultiplier, int plus, int minus, EveryPriceInsideBarDirection direction, int divider)
		: base(symbol, needQuoteEveryTick, volumeMultiplier)
	{
		this.plus = plus;
		this.minus = minus;
		this.direction = direction;
		this.divider = divider;
	}

	public override IEnumerable<QuotesHolder> MakeQuotes(IHistoryItem[] items)
	{
		// Reads only the first item: an empty array throws, and a non-bar item gives an empty
		// result.
		if (items[0] is not HistoryItemBar item)
		{
			return Array.Empty<QuotesHolder>();
		}
		List<QuotesHolder> list = new List<QuotesHolder>();
		// Close above Open selects the upward sweep from Low; Close at or below Open selects the
		// downward sweep from High.
		EveryPriceInsideBarDirection direction = ((this.direction == EveryPriceInsideBarDirection.ByBarType) ? ((item.Close > item.Open) ? EveryPriceInsideBarDirection.DownUpDown : EveryPriceInsideBarDirection.UpDownUp) : this.direction);
		// Tick size comes from the first variable tick entry alone and is reused for all prices;
		// First throws on an empty list.
		double tickSize = base.MessageSymbol.VariableTickList.First().TickSize;
		// Range in ticks is rounded, divided by divider, truncated, then one is added: High 20.0,
		// Low 19.0, tick 0.25 and divider 1 give 4 ticks, so num is 5.
		int num = (int)(Math.Round((item.High - item.Low) / tickSize) / (double)divider) + 1;
		// The divisor num + 2 counts the sweep quotes plus the open and close quotes; with num 5
		// and volume 70 each quote gets 10 before RoundSize.
		double size = RoundSize(item.Volume / (double)(num + 2));
		list.Add(new QuotesHolder
		{
			Dom = new DomWrapper
			{
				SymbolId = base.MessageSymbol.Id,
				QuoteTime = item.TimeLeft,
				Bids = new List<PriceLevelItem>
				{
					new PriceLevelItem
					{
						Id = QuoteIdGenerator.NextId(),
						Price = item.Open - (double)minus * tickSize,
						Size = size
					}
				},
				Asks = new List<PriceLevelItem>
				{
					new PriceLevelItem
					{
						Id = QuoteIdGenerator.NextId(),
						Price = item.Open + (double)plus * tickSize,
						Size = size
					}
				}
			}
		});
		// Only the two sweep directions emit intermediate quotes; any other value leaves the list
		// with just the open and close quotes.
		switch (direction)
		{
		case EveryPriceInsideBarDirection.UpDownUp:
			// Walks down from High divider ticks per step, so with a divider above one the sweep
			// skips prices but still spans the range.
			for (int j = 0; j < num; j++)
			{
				// With the example numbers this yields 20.0, 19.75, 19.5, 19.25 and 19.0 at
				// TimeLeft plus one to five ticks.
				double value = item.High - (double)j * (double)divider * tickSize;
				list.Add(new QuotesHolder
				{
					Dom = new DomWrapper
					{
						SymbolId = base.MessageSymbol.Id,
						QuoteTime = item.TimeLeft.AddTicks(1 + j),
						Bids = new List<PriceLevelItem>
						{
							new PriceLevelItem
							{
								Id = QuoteIdGenerator.NextId(),
								Price = value - (double)minus * tickSize,
								Size = size
							}
						},
						Asks = new List<PriceLevelItem>
						{
							new PriceLevelItem
							{
								Id = QuoteIdGenerator.NextId(),
								Price = value + (double)plus * tickSize,
								Size = size
							}
						}
					}
				});
			}
			break;
		case EveryPriceInsideBarDirection.DownUpDown:
			// Walks up from Low divider ticks per step, mirroring the downward sweep.
			for (int i = 0; i < num; i++)
			{
				double value2 = item.Low + (double)i * (double)divider * tickSize;
				list.Add(new QuotesHolder
				{
					Dom = new DomWrapper
					{
						SymbolId = base.MessageSymbol.Id,
						QuoteTime = item.TimeLeft.AddTicks(1 + i),
						Bids = new List<PriceLevelItem>
						{
							new PriceLevelItem
							{
								Id = QuoteIdGenerator.NextId(),
								Price = value2 - (double)minus * tickSize,
								Size = size
							}
						},
						Asks = new List<PriceLevelItem>
						{
							new PriceLevelItem
							{
								Id = QuoteIdGenerator.NextId(),
								Price = value2 + (double)plus * tickSize,
								Size = size
							}
						}
					}
				});
			}
			break;
		}
		// The Close quote goes one tick past the last sweep quote (num + 1), so with num 5 it is
		// stamped at TimeLeft plus six ticks and stays last in time.
		list.Add(new QuotesHolder
		{
			Dom = new DomWrapper
			{
				SymbolId = base.MessageSymbol.Id,
				QuoteTime = item.TimeLeft.AddTicks(num + 1),
				Bids = new List<PriceLevelItem>
				{
					new PriceLevelItem
					{
						Id = QuoteIdGenerator.NextId(),
						Price = item.Close - (double)minus * tickSize,
						Size = size
					}
				},
				Asks = new List<PriceLevelItem>
				{
					new PriceLevelItem
					{
						Id = QuoteIdGenerator.NextId(),
						Price = item.Close + (double)plus * tickSize,
						Size = size
					}
				}
			}
		});
		return list;
	}
}
