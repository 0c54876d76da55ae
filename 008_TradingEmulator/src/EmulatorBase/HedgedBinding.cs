/*
 * Keeps hedged positions for one symbol, one per opening order, so long and short positions can
 * exist side by side. Each position stores its fills in order. A fill on the same side adds to
 * them and re-averages the open price, while an opposite-side fill, or a fill naming a position
 * id, removes the oldest fills first and books realized PnL on the trade. Every change raises a
 * new MessageOpenPosition snapshot or a MessageClosePosition, and UpdatePnL revalues every
 * position against the order book, keeps each one's swaps, and reports the summed total through
 * PnLChanged.
 */
using System.Collections.Generic;
using System.Linq;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace EmulatorBase;

internal sealed class HedgedBinding : Binding
{
	/// <summary>
	/// Total last reported through PnLChanged, passed as the old value on the next report; null
	/// when nothing has been reported yet or all positions are gone.
	/// </summary>
	private PnL _lastPnL;

	/// <summary>
	/// Keyed by the opening trade's order id, which is also stored as the position id, so lookups
	/// by either id hit the same entry.
	/// </summary>
	private readonly Dictionary<string, PositionData> _positions;

	public override IEnumerable<MessageOpenPosition> AllPositions => _positions.Values.Select((PositionData p) => p.Position).ToArray();

	public HedgedBinding(MessageSymbol symbol, FeeCalculator feeCalculator, string accountId)
		: base(symbol, feeCalculator, accountId)
	{
		_positions = new Dictionary<string, PositionData>();
	}

	internal override void ProcessTrade(MessageTrade trade, string positionId, bool reduceOnly)
	{
		if (string.IsNullOrEmpty(trade.OrderId))
		{
			return;
		}
		// A trade from the order that opened a position either adds to it or, on the opposite
		// side, reduces it.
		if (_positions.TryGetValue(trade.OrderId, out var value))
		{
			if (trade.Side == value.Position.Side)
			{
				value.OpenTrades.Add(new PriceLevelItem
				{
					Price = trade.Price,
					Size = trade.Quantity
				});
				// Sums use decimal to cut binary rounding; for example, fills of 2 at 100 and 1 at
				// 103 give quantity 3 and open price (200 + 103) / 3 = 101.
				decimal num = value.OpenTrades.Sum((PriceLevelItem p) => (decimal)p.Size);
				value.Position.Quantity = (double)num;
				value.Position.OpenPrice = (double)(value.OpenTrades.Sum((PriceLevelItem p) => (decimal)p.Price * (decimal)p.Size) / num);
				RaiseMessage(new MessageOpenPosition(value.Position.SymbolId)
				{
					AccountId = trade.AccountId,
					OpenPrice = value.Position.OpenPrice,
					PositionId = value.Position.PositionId,
					Quantity = value.Position.Quantity,
					Side = value.Position.Side,
					OpenTime = value.Position.OpenTime,
					OpenOrderId = value.Position.OpenOrderId
				});
				// Adding to a position books only the opening fee, so the trade's net PnL equals
				// that fee and no gross PnL is set.
				trade.PositionImpactType = PositionImpactType.Open;
				double num2 = _feeCalculator?.CalculateFee(trade.Quantity, trade.PositionImpactType, trade.Price) ?? 0.0;
				trade.Fee = new PnLItem
				{
					Value = num2,
					AssetID = _symbol.QuotingCurrencyAssetID
				};
				trade.NetPnl = new PnLItem
				{
					Value = num2,
					AssetID = _symbol.QuotingCurrencyAssetID
				};
			}
			else
			{
				ClosePositionPart(trade, value);
			}
		}
		else
		{
			// A trade from a different order that names a position id closes part of that
			// position, found by scanning for a matching PositionId.
			if (!string.IsNullOrEmpty(positionId))
			{
				value = _positions.Values.FirstOrDefault((PositionData p) => p.Position.PositionId == positionId);
				if (value != null)
				{
					ClosePositionPart(trade, value);
					return;
				}
			}
			else
			{
				// No position id means a new position is opened, keyed and identified by this
				// trade's order id.
				value = new PositionData
				{
					Position = new MessageOpenPosition(trade.SymbolId)
					{
						AccountId = trade.AccountId,
						OpenPrice = trade.Price,
						PositionId = trade.OrderId,
						Quantity = trade.Quantity,
						Side = trade.Side,
						OpenTime = trade.DateTime,
						OpenOrderId = trade.OrderId
					},
					OpenTrades = new List<PriceLevelItem>
					{
						new PriceLevelItem
						{
							Price = trade.Price,
							Size = trade.Quantity
						}
					}
				};
				_positions[trade.OrderId] = value;
				RaiseMessage(new MessageOpenPosition(value.Position.SymbolId)
				{
					AccountId = trade.AccountId,
					OpenPrice = value.Position.OpenPrice,
					PositionId = value.Position.PositionId,
					Quantity = value.Position.Quantity,
					Side = value.Position.Side,
					OpenTime = value.Position.OpenTime,
					OpenOrderId = value.Position.OpenOrderId
				});
				trade.PositionImpactType = PositionImpactType.Open;
				double num3 = _feeCalculator?.CalculateFee(trade.Quantity, trade.PositionImpactType, trade.Price) ?? 0.0;
				trade.Fee = new PnLItem
				{
					Value = num3,
					AssetID = _symbol.QuotingCurrencyAssetID
				};
				trade.NetPnl = new PnLItem
				{
					Value = num3,
					AssetID = _symbol.QuotingCurrencyAssetID
				};
			}
		}
	}

	internal override void UpdatePnL(DomWrapper dom)
	{
		// With no positions, a null total is reported once so listeners drop the last value, and
		// nothing more is reported until positions return.
		if (!_positions.Any())
		{
			if (_lastPnL != null)
			{
				RaisePnLChanged(_accountId, _lastPnL, null);
				_lastPnL = null;
			}
			return;
		}
		PnL pnL = new PnL
		{
			GrossPnL = new PnLItem
			{
				Value = 0.0,
				AssetID = _symbol.QuotingCurrencyAssetID
			},
			NetPnL = new PnLItem
			{
				Value = 0.0,
				AssetID = _symbol.QuotingCurrencyAssetID
			},
			Fee = new PnLItem
			{
				Value = 0.0,
				AssetID = _symbol.QuotingCurrencyAssetID
			},
			Swaps = new PnLItem
			{
				Value = 0.0,
				AssetID = _symbol.QuotingCurrencyAssetID
			}
		};
		foreach (PositionData value in _positions.Values)
		{
			// CalculateUnrealizedPnL makes a new object each time, so swaps already accrued,
			// including those added by AddSwap, are passed in to carry over.
			value.UnrealizedPl = CalculateUnrealizedPnL(value.Position, dom, value.UnrealizedPl?.Swaps.Value ?? 0.0);
			pnL.GrossPnL.Value += value.UnrealizedPl.GrossPnL.Value;
			pnL.NetPnL.Value += value.UnrealizedPl.NetPnL.Value;
			pnL.Fee.Value += value.UnrealizedPl.Fee.Value;
			pnL.Swaps.Value += value.UnrealizedPl.Swaps.Value;
		}
		// Reported on every call, even when the totals are unchanged.
		RaisePnLChanged(_accountId, _lastPnL, pnL);
		_lastPnL = pnL;
	}

	internal override double GetPositionQuantity(MessageOpenOrder order)
	{
		// The order's PositionId is looked up as a key; an unknown id gives quantity 0.
		if (!_positions.TryGetValue(order.PositionId, out var value))
		{
			return 0.0;
		}
		return value.Position.Quantity;
	}

	public override PnL GetUnrealizedPnL(string positionId)
	{
		if (!_positions.TryGetValue(positionId, out var value))
		{
			return null;
		}
		return value.UnrealizedPl;
	}

	public override MessageOpenPosition GetPosition(string positionId)
	{
		if (!_positions.TryGetValue(positionId, out var value))
		{
			return null;
		}
		return value.Position;
	}

	internal override void AddSwap(string positionId, double swap)
	{
		// UnrealizedPl is null until UpdatePnL runs, so a zero PnL is made here to hold the swap.
		if (_positions.TryGetValue(positionId, out var value))
		{
			value.UnrealizedPl ??= new PnL
			{
				GrossPnL = new PnLItem { Value = 0.0, AssetID = _symbol.QuotingCurrencyAssetID },
				NetPnL = new PnLItem { Value = 0.0, AssetID = _symbol.QuotingCurrencyAssetID },
				Fee = new PnLItem { Value = 0.0, AssetID = _symbol.QuotingCurrencyAssetID },
				Swaps = new PnLItem { Value = 0.0, AssetID = _symbol.QuotingCurrencyAssetID },
			};
			value.UnrealizedPl.Swaps.Value += swap;
		}
	}

	/// <summary>
	/// Position ids are already the order ids used as keys, so no mapping is needed.
	/// </summary>
	internal override string ResolvePositionId(string id)
	{
		return id;
	}

	internal override void CloseAllPositions()
	{
		// Each position gets a MessageClosePosition, with no realized PnL or fee booked, before
		// the whole dictionary is cleared.
		foreach (MessageOpenPosition allPosition in AllPositions)
		{
			RaiseMessage(new MessageClosePosition
			{
				PositionId = allPosition.PositionId
			});
		}
		_positions.Clear();
	}

	/// <summary>
	/// Consumes the position's fills oldest first until the trade's quantity is used up, splitting
	/// a fill that is larger than what remains. For example, fills [2 at 100, 3 at 101] and a close
	/// of 4 take 2 at 100 and 2 at 101, leaving 1 at 101 at the front; the closed part averages
	/// (200 + 202) / 4 = 100.5.
	/// </summary>
	private void ClosePositionPart(MessageTrade trade, PositionData positionData)
	{
		decimal num = (decimal)trade.Quantity;
		List<PriceLevelItem> list = new List<PriceLevelItem>();
		while (positionData.OpenTrades.Any() && num > 0m)
		{
			PriceLevelItem priceLevelItem = positionData.OpenTrades.First();
			if ((decimal)priceLevelItem.Size == num)
			{
				positionData.OpenTrades.Remove(priceLevelItem);
				list.Add(priceLevelItem);
				num = 0m;
				break;
			}
			if ((decimal)priceLevelItem.Size > num)
			{
				positionData.OpenTrades.Remove(priceLevelItem);
				positionData.OpenTrades.Insert(0, new PriceLevelItem
				{
					Price = priceLevelItem.Price,
					Size = (double)((decimal)priceLevelItem.Size - num)
				});
				list.Add(new PriceLevelItem
				{
					Price = priceLevelItem.Price,
					Size = (double)num
				});
				num = 0m;
				break;
			}
			positionData.OpenTrades.Remove(priceLevelItem);
			list.Add(priceLevelItem);
			num -= (decimal)priceLevelItem.Size;
		}
		trade.PositionImpactType = PositionImpactType.Close;
		decimal num2 = list.Sum((PriceLevelItem p) => (decimal)p.Size);
		double num3 = (double)(list.Sum((PriceLevelItem p) => (decimal)p.Price * (decimal)p.Size) / num2);
		// The PnL side is the opposite of the closing trade's side, which is the position's own
		// side, so a sell that closes a long earns close minus open.
		double num4 = CalculatePnL(new PnLRequestParameters
		{
			OpenPrice = num3,
			ClosePrice = trade.Price,
			Quantity = (double)num2,
			Side = ((trade.Side == Side.Buy) ? Side.Sell : Side.Buy)
		}, _symbol);
		// The close fee is charged on the quantity actually taken from fills, at the trade price.
		double num5 = _feeCalculator?.CalculateFee((double)num2, trade.PositionImpactType, trade.Price) ?? 0.0;
		string quotingCurrencyAssetID = _symbol.QuotingCurrencyAssetID;
		trade.GrossPnl = new PnLItem
		{
			Value = num4,
			AssetID = quotingCurrencyAssetID
		};
		trade.NetPnl = new PnLItem
		{
			Value = num4 + num5,
			AssetID = quotingCurrencyAssetID
		};
		trade.Fee = new PnLItem
		{
			Value = num5,
			AssetID = quotingCurrencyAssetID
		};
		// Leftover fills re-average the position and raise an updated snapshot; with none left,
		// the position is removed and its close is raised.
		if (positionData.OpenTrades.Any())
		{
			decimal num6 = positionData.OpenTrades.Sum((PriceLevelItem p) => (decimal)p.Size);
			positionData.Position.OpenPrice = (double)(positionData.OpenTrades.Sum((PriceLevelItem p) => (decimal)p.Price * (decimal)p.Size) / num6);
			positionData.Position.Quantity = (double)num6;
			RaiseMessage(new MessageOpenPosition(positionData.Position.SymbolId)
			{
				AccountId = trade.AccountId,
				OpenPrice = positionData.Position.OpenPrice,
				PositionId = positionData.Position.PositionId,
				Quantity = positionData.Position.Quantity,
				Side = positionData.Position.Side,
				OpenTime = positionData.Position.OpenTime,
				OpenOrderId = positionData.Position.OpenOrderId
			});
		}
		else
		{
			_positions.Remove(positionData.Position.PositionId);
			RaiseMessage(new MessageClosePosition
			{
				PositionId = positionData.Position.PositionId
			});
		}
	}
}
