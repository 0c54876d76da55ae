/*
 * Keeps a hedged position book for one symbol, holding buy and sell exposure in two separate legs
 * instead of netting them. Opening fills are appended to their own side's leg. Closing fills
 * consume the opposite leg's oldest fills first and write realized PnL and fee onto the trade.
 * After each fill the leg's position is rebuilt as a size-weighted average, or closed and cleared
 * once no fills remain. Book updates and swap charges refresh each leg's unrealized PnL and pass
 * the combined total, before and after the change, to the base keeper.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingEmulator.PositionKeeping;
using TradingEmulator.EmulatorApi;

namespace TradingEmulator;

internal sealed class HedgedPositionTradingEmulator(MessageSymbol symbol, IFeeCalculator owner, string id)
	: PositionKeeper(symbol, owner, id)
{
	/// <summary>
	/// Open fills kept oldest first, so closes consume them in FIFO order.
	/// </summary>
	private readonly HedgeLeg buyLeg = new HedgeLeg
	{
		OpenTrades = new List<EmulatorBasedHelper.PriceLevelItem>()
	};

	/// <summary>
	/// Generated once per instance, so the buy leg keeps the same position id each time it reopens.
	/// </summary>
	private readonly string buyPositionId = System.Guid.NewGuid().ToString(a.aa.넉());

	private readonly HedgeLeg sellLeg = new HedgeLeg
	{
		OpenTrades = new List<EmulatorBasedHelper.PriceLevelItem>()
	};

	private readonly string sellPositionId = System.Guid.NewGuid().ToString(a.aa.넉());

	/// <summary>
	/// Materialized snapshot holding zero, one or two positions, leaving out legs with no open
	/// position.
	/// </summary>
	public override IEnumerable<MessageOpenPosition> AllPositions => (from leg in new[] { buyLeg, sellLeg }
		select leg.Position into position
		where position != null
		select position).ToArray();

	internal override double 낿(MessageOpenOrder order)
	{
		Side side = order.Side;
		// An order can only close exposure on the opposite side, so a buy order reports the sell
		// leg's quantity. It reports 0 when that leg is flat or the side is neither buy nor sell.
		HedgeLeg? leg = side == Side.Buy ? sellLeg : (side == Side.Sell ? buyLeg : null);
		MessageOpenPosition? position = leg?.Position;
		return position?.Quantity ?? 0.0;
	}

	internal override void 낿(MessageTrade trade, string positionId, bool isClosing)
	{
		HedgeLeg? leg;
		Side side;
		if (isClosing)
		{
			// A closing trade hits the opposite leg: a buy trade reduces the sell leg.
			side = trade.Side == Side.Buy ? Side.Sell : Side.Buy;
			leg = side == Side.Buy ? buyLeg : (side == Side.Sell ? sellLeg : null);
			if (leg == null)
			{
				return;
			}
			decimal remaining = (decimal)trade.Quantity;
			List<EmulatorBasedHelper.PriceLevelItem> closedTrades = new List<EmulatorBasedHelper.PriceLevelItem>();
			// Decimal arithmetic keeps the split remainders exact. Example: open fills 2@100 and
			// 3@105, closing 4: the first is consumed whole, leaving 2 to close. The second is
			// split, so 1@105 stays at the front and 2@105 is closed.
			while (leg.OpenTrades.Any() && remaining > 0m)
			{
				EmulatorBasedHelper.PriceLevelItem openTrade = leg.OpenTrades.First();
				if ((decimal)openTrade.Size == remaining)
				{
					leg.OpenTrades.Remove(openTrade);
					closedTrades.Add(openTrade);
					remaining = 0m;
				}
				else if ((decimal)openTrade.Size > remaining)
				{
					leg.OpenTrades.Remove(openTrade);
					leg.OpenTrades.Insert(0, new EmulatorBasedHelper.PriceLevelItem
					{
						Price = openTrade.Price,
						Size = (double)((decimal)openTrade.Size - remaining)
					});
					closedTrades.Add(new EmulatorBasedHelper.PriceLevelItem
					{
						Price = openTrade.Price,
						Size = (double)remaining
					});
					remaining = 0m;
				}
				else
				{
					leg.OpenTrades.Remove(openTrade);
					closedTrades.Add(openTrade);
					remaining -= (decimal)openTrade.Size;
				}
			}
			trade.PositionImpactType = PositionImpactType.Close;
			decimal closedQuantity = closedTrades.Sum((EmulatorBasedHelper.PriceLevelItem item) => (decimal)item.Size);
			// Size-weighted entry price of the consumed fills; in the example above (2*100 +
			// 2*105) / 4 = 102.5.
			double openPrice = (double)(closedTrades.Sum((EmulatorBasedHelper.PriceLevelItem item) => (decimal)item.Price * (decimal)item.Size) / closedQuantity);
			double grossPnl = PositionKeeper.CalculateGrossPnL(new PnLRequestParameters
			{
				OpenPrice = openPrice,
				ClosePrice = trade.Price,
				Quantity = (double)closedQuantity,
				Side = side
			}, messageSymbol);
			double fee = feeCalculator?.CalculateFee((double)closedQuantity, trade.PositionImpactType, trade.Price) ?? 0.0;
			string quotingCurrencyAssetID = messageSymbol.QuotingCurrencyAssetID;
			trade.GrossPnl = new PnLItem
			{
				Value = grossPnl,
				AssetID = quotingCurrencyAssetID
			};
			// Net is gross plus the fee exactly as the calculator returns it.
			trade.NetPnl = new PnLItem
			{
				Value = grossPnl + fee,
				AssetID = quotingCurrencyAssetID
			};
			trade.Fee = new PnLItem
			{
				Value = fee,
				AssetID = quotingCurrencyAssetID
			};
		}
		else
		{
			side = trade.Side;
			leg = side == Side.Buy ? buyLeg : (side == Side.Sell ? sellLeg : null);
			if (leg == null)
			{
				return;
			}
			// An opening trade realizes no PnL, so its net result is just its fee.
			leg.OpenTrades.Add(new EmulatorBasedHelper.PriceLevelItem
			{
				Price = trade.Price,
				Size = trade.Quantity
			});
			trade.PositionImpactType = PositionImpactType.Open;
			double fee = feeCalculator?.CalculateFee(trade.Quantity, trade.PositionImpactType, trade.Price) ?? 0.0;
			trade.Fee = new PnLItem
			{
				Value = fee,
				AssetID = messageSymbol.QuotingCurrencyAssetID
			};
			trade.NetPnl = new PnLItem
			{
				Value = fee,
				AssetID = messageSymbol.QuotingCurrencyAssetID
			};
		}
		// Rebuilt from every remaining fill. Example: fills 1@100 and 3@104 give quantity 4 at
		// (100 + 312) / 4 = 103. Open time and order id come from the latest trade.
		if (leg.OpenTrades.Any())
		{
			decimal totalSize = leg.OpenTrades.Sum((EmulatorBasedHelper.PriceLevelItem item) => (decimal)item.Size);
			leg.Position = new MessageOpenPosition(messageSymbol.Id)
			{
				PositionId = (side == Side.Buy ? buyPositionId : sellPositionId),
				AccountId = trade.AccountId,
				OpenPrice = (double)(leg.OpenTrades.Sum((EmulatorBasedHelper.PriceLevelItem item) => (decimal)item.Price * (decimal)item.Size) / totalSize),
				Quantity = (double)totalSize,
				Side = side,
				OpenTime = trade.DateTime,
				OpenOrderId = trade.OrderId
			};
			base.낿(leg.Position);
			return;
		}
		// The leg's old position id is read here, so it must be sent before the position is
		// nulled. The leg's last unrealized PnL is passed with null, then dropped.
		base.낿(new MessageClosePosition
		{
			PositionId = leg.Position.PositionId
		});
		leg.Position = null;
		base.낿(accountId, leg.UnrealizedPl, null);
		leg.UnrealizedPl = null;
	}

	internal override void 낿(EmulatorBasedHelper.DomWrapper dom)
	{
		if (buyLeg.Position == null && sellLeg.Position == null)
		{
			return;
		}
		PnL previousPnl = CreateTotalPnl();
		if (buyLeg.Position != null)
		{
			// Accumulated swaps are carried into the recalculated unrealized result so that a book
			// update does not lose them.
			buyLeg.UnrealizedPl = 낿(buyLeg.Position, dom, buyLeg.UnrealizedPl?.Swaps.Value ?? 0.0);
		}
		if (sellLeg.Position != null)
		{
			sellLeg.UnrealizedPl = 낿(sellLeg.Position, dom, sellLeg.UnrealizedPl?.Swaps.Value ?? 0.0);
		}
		낿(accountId, previousPnl, CreateTotalPnl());
	}

	public override PnL? 낿(string positionId)
	{
		// Ids are compared by value against the two fixed leg ids; any other id gives null.
		if (!(positionId == buyPositionId))
		{
			if (positionId == sellPositionId)
			{
				return sellLeg.UnrealizedPl;
			}
			return null;
		}
		return buyLeg.UnrealizedPl;
	}

	public override MessageOpenPosition? GetPosition(string positionId)
	{
		if (!(positionId == buyPositionId))
		{
			if (positionId == sellPositionId)
			{
				return sellLeg.Position;
			}
			return null;
		}
		return buyLeg.Position;
	}

	internal override void 낿(string positionId, double swap)
	{
		// Snapshot first, so the reported change reflects only this swap.
		PnL previousPnl = CreateTotalPnl();
		if (positionId == buyPositionId)
		{
			// Both legs share one accumulator path; a leg with no unrealized result yet starts one
			// that holds only the swap.
			AddSwap(buyLeg, swap);
		}
		if (positionId == sellPositionId)
		{
			AddSwap(sellLeg, swap);
		}
		낿(accountId, previousPnl, CreateTotalPnl());
	}

	/// <summary>
	/// Returns null for any id.
	/// </summary>
	internal override string? GetFillPositionId(string positionId)
	{
		return null;
	}

	private void AddSwap(HedgeLeg leg, double swap)
	{
		// A leg with no unrealized result yet, for example before any book update, gets one whose
		// components are zero apart from swaps.
		if (leg.UnrealizedPl == null)
		{
			leg.UnrealizedPl = new PnL
			{
				GrossPnL = new PnLItem { Value = 0.0, AssetID = messageSymbol.QuotingCurrencyAssetID },
				NetPnL = new PnLItem { Value = 0.0, AssetID = messageSymbol.QuotingCurrencyAssetID },
				Fee = new PnLItem { Value = 0.0, AssetID = messageSymbol.QuotingCurrencyAssetID },
				Swaps = new PnLItem { Value = swap, AssetID = messageSymbol.QuotingCurrencyAssetID }
			};
			return;
		}
		leg.UnrealizedPl.Swaps.Value += swap;
	}

	internal override void 낿()
	{
		// Both legs are reset unconditionally; a close message is sent only for a leg that holds a
		// position.
		if (buyLeg.Position != null)
		{
			base.낿(new MessageClosePosition
			{
				PositionId = buyLeg.Position.PositionId
			});
		}
		buyLeg.Position = null;
		buyLeg.UnrealizedPl = null;
		// Clearing the fills makes the next trade on this side start a fresh FIFO queue and
		// average price.
		buyLeg.OpenTrades.Clear();
		if (sellLeg.Position != null)
		{
			base.낿(new MessageClosePosition
			{
				PositionId = sellLeg.Position.PositionId
			});
		}
		sellLeg.Position = null;
		sellLeg.UnrealizedPl = null;
		sellLeg.OpenTrades.Clear();
	}

	/// <summary>
	/// Adds each component across both legs, counting a leg with no unrealized result as zero, all
	/// in the symbol's quoting currency.
	/// </summary>
	private PnL CreateTotalPnl()
	{
		return new PnL
		{
			GrossPnL = new PnLItem
			{
				Value = (buyLeg.UnrealizedPl?.GrossPnL.Value ?? 0.0) + (sellLeg.UnrealizedPl?.GrossPnL.Value ?? 0.0),
				AssetID = messageSymbol.QuotingCurrencyAssetID
			},
			NetPnL = new PnLItem
			{
				Value = (buyLeg.UnrealizedPl?.NetPnL.Value ?? 0.0) + (sellLeg.UnrealizedPl?.NetPnL.Value ?? 0.0),
				AssetID = messageSymbol.QuotingCurrencyAssetID
			},
			Fee = new PnLItem
			{
				Value = (buyLeg.UnrealizedPl?.Fee.Value ?? 0.0) + (sellLeg.UnrealizedPl?.Fee.Value ?? 0.0),
				AssetID = messageSymbol.QuotingCurrencyAssetID
			},
			Swaps = new PnLItem
			{
				Value = (buyLeg.UnrealizedPl?.Swaps.Value ?? 0.0) + (sellLeg.UnrealizedPl?.Swaps.Value ?? 0.0),
				AssetID = messageSymbol.QuotingCurrencyAssetID
			}
		};
	}
}
/// <summary>
/// Per-side state: FIFO fill queue, aggregated position (null while flat) and running unrealized
/// PnL including swaps.
/// </summary>
internal class HedgeLeg
{
	public MessageOpenPosition? Position { get; set; }

	public List<EmulatorBasedHelper.PriceLevelItem> OpenTrades { get; set; }

	public PnL? UnrealizedPl { get; set; }
}
