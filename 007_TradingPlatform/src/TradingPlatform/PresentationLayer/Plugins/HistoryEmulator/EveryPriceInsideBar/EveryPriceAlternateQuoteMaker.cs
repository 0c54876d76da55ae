/*
 * Expands one history bar into a run of single-level quotes that sweeps its price range. The run
 * starts with a quote at Open, then walks in fixed tick strides either down from High or up from
 * Low, and ends with a quote at Close. Each quote puts its bid minus ticks below its price and its
 * ask plus ticks above it, and each gets an equal share of the bar volume. Timestamps start at
 * TimeLeft and rise by one DateTime tick per quote, which keeps the run in order.
 */
using EmulatorBasedHelper;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.PresentationLayer.Plugins.HistoryEmulator.EveryPriceInsideBar;

internal sealed class EveryPriceAlternateQuoteMaker : QuoteMaker
{
	/// <summary>
	/// Tick offset added above each price for the ask; minus is the matching offset below it for
	/// the bid.
	/// </summary>
	private readonly int plus;

	private readonly int minus;

	/// <summary>
	/// ByBarType lets each bar's Open and Close choose the sweep; any other value fixes the sweep
	/// for every bar.
	/// </summary>
	private readonly EveryPriceInsideBarDirection direction;

	/// <summary>
	/// Stride of the sweep in ticks; a larger value gives fewer intermediate quotes across the same
	/// range.
	/// </summary>
	private readonly int divider;

	public EveryPriceAlternateQuoteMaker(MessageSymbol symbol, bool needQuoteEveryTick, double volumeMultiplier, int plus, int minus, EveryPriceInsideBarDirection direction, int divider)
		: base(symbol, needQuoteEveryTick, volumeMultiplier)
	{
		this.plus = plus;
		this.minus = minus;
		this.direction = direction;
		this.divider = divider;
	}

	public override IEnumerable<QuotesHolder> MakeQuotes(IHistoryItem[] items)
	{
		// Only items[0] is examined; an empty array throws, and a non-bar item returns no quotes.
		if (items[0] is not HistoryItemBar item)
		{
			return Array.Empty<QuotesHolder>();
		}
		List<QuotesHolder> list = new List<QuotesHolder>();
		// A rising bar (Close above Open) sweeps up from Low; a falling or flat bar, including
		// Close equal to Open, sweeps down from High.
		EveryPriceInsideBarDirection direction = ((this.direction == EveryPriceInsideBarDirection.ByBarType) ? ((item.Close > item.Open) ? EveryPriceInsideBarDirection.DownUpDown : EveryPriceInsideBarDirection.UpDownUp) : this.direction);
		// Only the first variable tick entry supplies the tick size for every price in the bar; an
		// empty list makes First throw.
		double tickSize = base.MessageSymbol.VariableTickList.First().TickSize;
		// Step count is the range in ticks divided by divider, truncated, plus one for the
		// starting price: High 10.5, Low 10.0, tick 0.1 and divider 2 give 5 ticks, then 2.5
		// truncated to 2, so num is 3.
		int num = (int)(Math.Round((item.High - item.Low) / tickSize) / (double)divider) + 1;
		// Volume is split over the num sweep quotes plus the open and close quotes, so num + 2
		// shares: volume 100 with num 3 gives 20 per quote before RoundSize.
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
		// Because ByBarType was resolved above, only these two cases arise from it; any other
		// value adds no sweep quotes and leaves just open and close.
		switch (direction)
		{
		case EveryPriceInsideBarDirection.UpDownUp:
			// Steps divider ticks each from High downward, so a divider above one widens the
			// stride and the walk still spans the bar's range.
			for (int j = 0; j < num; j++)
			{
				double value = item.High - (double)j * tickSize * (double)divider;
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
			// Steps divider ticks each from Low upward, mirroring the downward case.
			for (int i = 0; i < num; i++)
			{
				// With the example numbers this visits 10.0, 10.2 and 10.4, stamped at TimeLeft
				// plus one, two and three ticks.
				double value2 = item.Low + (double)i * tickSize * (double)divider;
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
		// Close is stamped one tick after the last sweep quote (num + 1), keeping timestamps
		// strictly increasing; with num 3 it falls at TimeLeft plus four ticks.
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
