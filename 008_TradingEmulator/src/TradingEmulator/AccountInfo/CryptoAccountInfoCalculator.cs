/*
 * Keeps per-asset crypto balances for an emulated account and turns trades, order reservations,
 * deposits and withdrawals into balance changes. The constructor clones the given balances into a
 * private array. Each later method finds an entry by asset id, changes it in place, and passes a
 * fresh clone to PushMessage, so published snapshots never share the live objects. A symbol links
 * two assets: the product asset, which moves by the traded quantity, and the quoting currency
 * asset, which moves by quantity times price.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using TradingEmulator.AccountInfo;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using a;

namespace TradingEmulator.AccountInfo;

internal sealed class CryptoAccountInfoCalculator : AccountInfoCalculatorBase
{
	/// <summary>
	/// Lookups use FirstOrDefault, so if two entries share an AssetId, only the first is ever
	/// updated.
	/// </summary>
	private readonly IEnumerable<MessageCryptoAssetBalances> assetBalances;

	public CryptoAccountInfoCalculator(List<MessageCryptoAssetBalances> balances)
	{
		// Cloning each input entry keeps later updates from changing the caller's objects.
		MessageCryptoAssetBalances[] copies = balances.Select(Clone).ToArray();
		assetBalances = copies;
	}

	public override IEnumerable<Message> GenerateNewAccountMsg()
	{
		// Fresh copies, so callers cannot alter internal balances through the result.
		MessageCryptoAssetBalances[] copies = assetBalances.Select(Clone).ToArray();
		return copies;
	}

	public override void UpdateByTrade(MessageTrade newTrade, MessageSymbol messageSymbol)
	{
		if (messageSymbol == null)
		{
			return;
		}
		// Signed quantity in asset units: with multiplier 1, buying 2 gives +2 and selling 2 gives
		// -2.
		double quantityChange = newTrade.Quantity * (double)((newTrade.Side == Side.Buy) ? 1 : (-1)) * GetQuantityMultiplier(messageSymbol);
		MessageCryptoAssetBalances messageCryptoAssetBalances = assetBalances.FirstOrDefault((MessageCryptoAssetBalances balance) => balance.AssetId == messageSymbol.ProductAssetId);
		// A symbol whose asset has no balance entry is skipped on that side, while the other side
		// is still updated.
		if (messageCryptoAssetBalances != null)
		{
			messageCryptoAssetBalances.TotalBalance += quantityChange;
			messageCryptoAssetBalances.AvailableBalance += quantityChange;
			PushMessage(Clone(messageCryptoAssetBalances));
		}
		MessageCryptoAssetBalances messageCryptoAssetBalances2 = assetBalances.FirstOrDefault((MessageCryptoAssetBalances balance) => balance.AssetId == messageSymbol.QuotingCurrencyAssetID);
		if (messageCryptoAssetBalances2 != null)
		{
			// Quote change is signed quantity times price plus any fee. Buying 2 at 100 with fee
			// 0.1 removes 200.1; selling 2 at 100 with fee 0.1 gives -199.9, so 199.9 is added.
			double num = quantityChange * newTrade.Price + ((newTrade.Fee != null) ? newTrade.Fee.Value : 0.0);
			messageCryptoAssetBalances2.TotalBalance -= num;
			messageCryptoAssetBalances2.AvailableBalance -= num;
			PushMessage(Clone(messageCryptoAssetBalances2));
		}
	}

	public override void UpdateUnrealized(PnL prevPl, PnL currentPl)
	{
	}

	public override void UpdateReservedByOrderAdd(MessageOpenOrder oom, MessageSymbol messageSymbol)
	{
		if (messageSymbol == null)
		{
			return;
		}
		// A buy reserves the quoting currency and a sell reserves the product; any other side
		// finds no entry, and nothing changes.
		MessageCryptoAssetBalances messageCryptoAssetBalances = oom.Side switch
		{
			Side.Buy => assetBalances.FirstOrDefault((MessageCryptoAssetBalances balance) => balance.AssetId == messageSymbol.QuotingCurrencyAssetID), 
			Side.Sell => assetBalances.FirstOrDefault((MessageCryptoAssetBalances balance) => balance.AssetId == messageSymbol.ProductAssetId), 
			_ => null, 
		};
		if (messageCryptoAssetBalances != null)
		{
			double reservedBalance = messageCryptoAssetBalances.ReservedBalance;
			MessageOpenOrder oom2 = oom;
			MessageSymbol messageSymbol2 = messageSymbol;
			// Buy reservations pass a market price of 0, so the order type that prices by
			// marketPrice reserves nothing here. An order priced 10 with 5 total, 2 filled and
			// multiplier 1 reserves 10 × 3 = 30.
			double reservedBalance2 = (messageCryptoAssetBalances.ReservedBalance = reservedBalance + ((oom.Side == Side.Buy) ? GetRequiredQuoteAmount(messageSymbol2, oom2, 0.0) : GetRequiredProductAmount(messageSymbol2, oom2)));
			// Recomputing from total keeps available equal to total minus the new reserved amount.
			messageCryptoAssetBalances.AvailableBalance = messageCryptoAssetBalances.TotalBalance - reservedBalance2;
			PushMessage(Clone(messageCryptoAssetBalances));
		}
	}

	public override void UpdateReservedByOrderRemove(MessageOpenOrder oom, MessageSymbol messageSymbol)
	{
		if (messageSymbol == null)
		{
			return;
		}
		MessageCryptoAssetBalances messageCryptoAssetBalances = oom.Side switch
		{
			Side.Buy => assetBalances.FirstOrDefault((MessageCryptoAssetBalances balance) => balance.AssetId == messageSymbol.QuotingCurrencyAssetID), 
			Side.Sell => assetBalances.FirstOrDefault((MessageCryptoAssetBalances balance) => balance.AssetId == messageSymbol.ProductAssetId), 
			_ => null, 
		};
		if (messageCryptoAssetBalances != null)
		{
			double reservedBalance = messageCryptoAssetBalances.ReservedBalance;
			MessageOpenOrder oom2 = oom;
			MessageSymbol messageSymbol2 = messageSymbol;
			// The released amount is recomputed from the order's unfilled quantity at removal
			// time, using the same formulas as UpdateReservedByOrderAdd.
			double reservedBalance2 = (messageCryptoAssetBalances.ReservedBalance = reservedBalance - ((oom.Side == Side.Buy) ? GetRequiredQuoteAmount(messageSymbol2, oom2, 0.0) : GetRequiredProductAmount(messageSymbol2, oom2)));
			messageCryptoAssetBalances.AvailableBalance = messageCryptoAssetBalances.TotalBalance - reservedBalance2;
			PushMessage(Clone(messageCryptoAssetBalances));
		}
	}

	public override bool CheckMargin(MessageOpenOrder oom, MessageSymbol messageSymbol, double price)
	{
		if (messageSymbol == null)
		{
			return false;
		}
		MessageCryptoAssetBalances messageCryptoAssetBalances = oom.Side switch
		{
			Side.Buy => assetBalances.FirstOrDefault((MessageCryptoAssetBalances balance) => balance.AssetId == messageSymbol.QuotingCurrencyAssetID), 
			Side.Sell => assetBalances.FirstOrDefault((MessageCryptoAssetBalances balance) => balance.AssetId == messageSymbol.ProductAssetId), 
			_ => null, 
		};
		if (messageCryptoAssetBalances == null)
		{
			return false;
		}
		// Unlike reservation, a buy here uses the supplied price for the market-priced type, and a
		// sell requires the unfilled quantity whatever the order type.
		double num = oom.Side switch
		{
			Side.Buy => GetRequiredQuoteAmount(messageSymbol, oom, price), 
			Side.Sell => (oom.TotalQuantity - oom.FilledQuantity) * GetQuantityMultiplier(messageSymbol), 
			_ => 0.0, 
		};
		// An equal amount passes; available already excludes what the reservation methods set
		// aside.
		return messageCryptoAssetBalances.AvailableBalance >= num;
	}

	internal override void CalcBalanceDeposit(double amount, string assetId)
	{
		// Checks run in order: id present, asset known, amount not negative. A failure throws
		// before any change, while zero passes and still pushes a message.
		if (string.IsNullOrEmpty(assetId))
		{
			throw new Exception(aa.넂());
		}
		MessageCryptoAssetBalances messageCryptoAssetBalances = assetBalances.FirstOrDefault((MessageCryptoAssetBalances balance) => balance.AssetId == assetId);
		if (messageCryptoAssetBalances == null)
		{
			throw new Exception(aa.낹());
		}
		if (amount < 0.0)
		{
			throw new Exception(aa.내());
		}
		messageCryptoAssetBalances.TotalBalance += amount;
		messageCryptoAssetBalances.AvailableBalance += amount;
		PushMessage(Clone(messageCryptoAssetBalances));
	}

	internal override void CalcBalanceWithdraw(double amount, string assetId)
	{
		if (string.IsNullOrEmpty(assetId))
		{
			throw new Exception(aa.넂());
		}
		MessageCryptoAssetBalances messageCryptoAssetBalances = assetBalances.FirstOrDefault((MessageCryptoAssetBalances balance) => balance.AssetId == assetId);
		if (messageCryptoAssetBalances == null)
		{
			throw new Exception(aa.낹());
		}
		if (amount < 0.0)
		{
			throw new Exception(aa.내());
		}
		// Limited by available rather than total, so reserved funds stay in place; withdrawing
		// exactly the available amount is allowed.
		if (amount > messageCryptoAssetBalances.AvailableBalance)
		{
			throw new Exception(aa.낯());
		}
		messageCryptoAssetBalances.TotalBalance -= amount;
		messageCryptoAssetBalances.AvailableBalance -= amount;
		PushMessage(Clone(messageCryptoAssetBalances));
	}

	private static double GetRequiredProductAmount(MessageSymbol symbol, MessageOpenOrder openOrder)
	{
		// For this order type a sell reserves no product.
		if (openOrder.OrderTypeId == aa.낷())
		{
			return 0.0;
		}
		return (openOrder.TotalQuantity - openOrder.FilledQuantity) * GetQuantityMultiplier(symbol);
	}

	private static double GetRequiredQuoteAmount(MessageSymbol symbol, MessageOpenOrder openOrder, double marketPrice = 0.0)
	{
		// Price stays 0 for types not listed, which makes the required quote amount 0.
		double num = 0.0;
		string orderTypeId = openOrder.OrderTypeId;
		if (orderTypeId == aa.낷())
		{
			num = marketPrice;
		}
		else if (orderTypeId == aa.냬())
		{
			num = openOrder.Price;
		}
		else if (orderTypeId == aa.냯() || orderTypeId == aa.납())
		{
			num = openOrder.TriggerPrice;
		}
		double num2 = (openOrder.TotalQuantity - openOrder.FilledQuantity) * GetQuantityMultiplier(symbol);
		return num * num2;
	}

	private static double GetQuantityMultiplier(MessageSymbol symbol)
	{
		// LotSize quoting returns the lot size. Ticks quoting returns the first variable tick's
		// cost divided by its size, so cost 0.5 over size 0.01 gives 50. Any other type, or no
		// tick entry, gives 1.
		SymbolQuotingType quotingType = symbol.QuotingType;
		if (quotingType != SymbolQuotingType.LotSize)
		{
			if (quotingType == SymbolQuotingType.Ticks)
			{
				VariableTick variableTick = ((IEnumerable<VariableTick>)symbol.VariableTickList).FirstOrDefault();
				if (variableTick == null)
				{
					return 1.0;
				}
				return variableTick.TickCost / variableTick.TickSize;
			}
			return 1.0;
		}
		return symbol.LotSize;
	}

	private static MessageCryptoAssetBalances Clone(MessageCryptoAssetBalances balance)
	{
		// A detached snapshot holding only these five fields.
		return new MessageCryptoAssetBalances
		{
			AccountId = balance.AccountId,
			AssetId = balance.AssetId,
			TotalBalance = balance.TotalBalance,
			AvailableBalance = balance.AvailableBalance,
			ReservedBalance = balance.ReservedBalance
		};
	}
}
