/*
 * Turns one history bar into a single quote snapshot at the bar's Close, stamped with the bar's
 * TimeLeft. The snapshot has one bid level and one ask level, and both carry the bar's full volume
 * after RoundSize. Only the first input item is read, and an item that is not a bar yields no
 * quotes.
 */
using EmulatorBasedHelper;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.PresentationLayer.Plugins.HistoryEmulator.EveryPriceInsideBar;

internal sealed class ClosePriceQuoteMaker : QuoteMaker
{
	/// <summary>
	/// Tick offsets around Close: minus lowers the bid and plus raises the ask, e.g. Close 100,
	/// tick 0.25, minus 2, plus 1 gives bid 99.5 and ask 100.25; zero for both puts bid and ask on
	/// Close.
	/// </summary>
	private readonly int plus;

	private readonly int minus;

	public ClosePriceQuoteMaker(MessageSymbol symbol, bool needQuoteEveryTick, double volumeMultiplier, int plus, int minus)
		: base(symbol, needQuoteEveryTick, volumeMultiplier)
	{
		this.plus = plus;
		this.minus = minus;
	}

	public override IEnumerable<QuotesHolder> MakeQuotes(IHistoryItem[] items)
	{
		// An empty items array throws IndexOutOfRangeException here, before the type test runs.
		if (items[0] is not HistoryItemBar item)
		{
			return Array.Empty<QuotesHolder>();
		}
		double size = RoundSize(item.Volume);
		return new QuotesHolder[1]
		{
			new QuotesHolder
			{
				Dom = new DomWrapper
				{
					SymbolId = base.MessageSymbol.Id,
					QuoteTime = item.TimeLeft,
					Bids = new List<PriceLevelItem>
					{
						new PriceLevelItem
						{
							// Each level draws its own id from QuoteIdGenerator.NextId, so bid and
							// ask never share the same call's result.
							Id = QuoteIdGenerator.NextId(),
							Price = item.Close - (double)minus * base.MessageSymbol.VariableTickList.First().TickSize,
							Size = size
						}
					},
					Asks = new List<PriceLevelItem>
					{
						new PriceLevelItem
						{
							Id = QuoteIdGenerator.NextId(),
							Price = item.Close + (double)plus * base.MessageSymbol.VariableTickList.First().TickSize,
							Size = size
						}
					}
				}
			}
		};
	}
}
