/*
 * Emits four single-level quotes for one history bar, always in the order Open, High, Low, Close,
 * at TimeLeft and then one, two and three DateTime ticks later. Around each point the bid lies
 * minus ticks lower and the ask plus ticks higher, using the first variable tick size. The bar
 * volume is divided evenly across the four quotes, and a non-bar first item yields nothing.
 */
using EmulatorBasedHelper;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.PresentationLayer.Plugins.HistoryEmulator.EveryPriceInsideBar;

internal sealed class OhlcQuoteMaker : QuoteMaker
{
	/// <summary>
	/// Ticks added to each point for the ask; e.g. High 50, tick 0.5, plus 2 gives an ask of 51.
	/// </summary>
	private readonly int plus;

	/// <summary>
	/// Ticks subtracted from each point for the bid; e.g. Low 48, tick 0.5, minus 1 gives a bid of
	/// 47.5.
	/// </summary>
	private readonly int minus;

	public OhlcQuoteMaker(MessageSymbol symbol, bool needQuoteEveryTick, double volumeMultiplier, int plus, int minus)
		: base(symbol, needQuoteEveryTick, volumeMultiplier)
	{
		this.plus = plus;
		this.minus = minus;
	}

	public override IEnumerable<QuotesHolder> MakeQuotes(IHistoryItem[] items)
	{
		// An empty array throws on items[0]; any later items in the array are ignored.
		if (items[0] is not HistoryItemBar item)
		{
			return Array.Empty<QuotesHolder>();
		}
		// Each of the four quotes takes a quarter of the volume, e.g. 40 becomes 10 before
		// RoundSize.
		double size = RoundSize(item.Volume * (1.0 / 4.0));
		return new QuotesHolder[4]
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
							// Every level calls First on the variable tick list again; an empty
							// list throws InvalidOperationException.
							Id = QuoteIdGenerator.NextId(),
							Price = item.Open - (double)minus * base.MessageSymbol.VariableTickList.First().TickSize,
							Size = size
						}
					},
					Asks = new List<PriceLevelItem>
					{
						new PriceLevelItem
						{
							Id = QuoteIdGenerator.NextId(),
							Price = item.Open + (double)plus * base.MessageSymbol.VariableTickList.First().TickSize,
							Size = size
						}
					}
				}
			},
			new QuotesHolder
			{
				Dom = new DomWrapper
				{
					SymbolId = base.MessageSymbol.Id,
					QuoteTime = item.TimeLeft.AddTicks(1L),
					Bids = new List<PriceLevelItem>
					{
						new PriceLevelItem
						{
							// The High quote always precedes Low, one DateTime tick after Open,
							// regardless of bar direction.
							Id = QuoteIdGenerator.NextId(),
							Price = item.High - (double)minus * base.MessageSymbol.VariableTickList.First().TickSize,
							Size = size
						}
					},
					Asks = new List<PriceLevelItem>
					{
						new PriceLevelItem
						{
							Id = QuoteIdGenerator.NextId(),
							Price = item.High + (double)plus * base.MessageSymbol.VariableTickList.First().TickSize,
							Size = size
						}
					}
				}
			},
			new QuotesHolder
			{
				Dom = new DomWrapper
				{
					SymbolId = base.MessageSymbol.Id,
					QuoteTime = item.TimeLeft.AddTicks(2L),
					Bids = new List<PriceLevelItem>
					{
						new PriceLevelItem
						{
							Id = QuoteIdGenerator.NextId(),
							Price = item.Low - (double)minus * base.MessageSymbol.VariableTickList.First().TickSize,
							Size = size
						}
					},
					Asks = new List<PriceLevelItem>
					{
						new PriceLevelItem
						{
							Id = QuoteIdGenerator.NextId(),
							Price = item.Low + (double)plus * base.MessageSymbol.VariableTickList.First().TickSize,
							Size = size
						}
					}
				}
			},
			new QuotesHolder
			{
				Dom = new DomWrapper
				{
					SymbolId = base.MessageSymbol.Id,
					QuoteTime = item.TimeLeft.AddTicks(3L),
					Bids = new List<PriceLevelItem>
					{
						new PriceLevelItem
						{
							// The Close quote is stamped three ticks after TimeLeft and is the
							// last element of the array.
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
