/*
 * Base for per-symbol position bookkeeping in the emulator. Create picks a subclass from the
 * symbol's netting type. Each subclass records trades into positions and reports them through
 * MessageRaised and PnLChanged. The base holds the symbol, the optional fee calculator and the
 * account id shared by all subclasses, and supplies the unrealized and realized PnL math they
 * call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace EmulatorBase;

internal abstract class Binding
{
	protected readonly MessageSymbol _symbol;
	protected readonly FeeCalculator _feeCalculator;
	protected readonly string _accountId;

	public abstract IEnumerable<MessageOpenPosition> AllPositions { get; }

	public event Action<Message> MessageRaised;
	public event Action<string, PnL, PnL> PnLChanged;

	public Binding(MessageSymbol symbol, FeeCalculator feeCalculator, string accountId)
	{
		_symbol = symbol;
		_feeCalculator = feeCalculator;
		_accountId = accountId;
	}

	/// <summary>
	/// The delivered-asset list is built and materialised with ToArray before CloseAllPositions
	/// runs, so it still reflects the positions as they were before closing; each entry gets a new
	/// GUID id and the given creation time.
	/// </summary>
	public IEnumerable<MessageOpenDeliveredAsset> DeliverAllPositions(DateTime creationTime)
	{
		MessageOpenDeliveredAsset[] result = AllPositions.Select((MessageOpenPosition p) => new MessageOpenDeliveredAsset
		{
			Id = Guid.NewGuid().ToString(),
			AccountId = p.AccountId,
			SymbolId = p.SymbolId,
			Quantity = p.Quantity,
			CreationTime = creationTime
		}).ToArray();
		CloseAllPositions();
		return result;
	}
	internal abstract void ProcessTrade(MessageTrade trade, string positionId, bool reduceOnly);

	internal abstract void UpdatePnL(DomWrapper dom);

	internal abstract double GetPositionQuantity(MessageOpenOrder order);

	public abstract PnL GetUnrealizedPnL(string positionId);

	public abstract MessageOpenPosition GetPosition(string positionId);

	internal abstract void AddSwap(string positionId, double swap);

	internal abstract string ResolvePositionId(string id);

	internal abstract void CloseAllPositions();

	protected void RaiseMessage(Message message)
	{
		MessageRaised?.Invoke(message);
	}

	protected void RaisePnLChanged(string accountId, PnL oldPnL, PnL newPnL)
	{
		PnLChanged?.Invoke(accountId, oldPnL, newPnL);
	}

	/// <summary>
	/// A long position is valued at the best bid and a short one at the best ask, the price it
	/// could be closed at. An empty book or an unknown side gives NaN, which CalculatePnL passes
	/// through as NaN gross and net PnL. Net is gross plus the close fee exactly as the calculator
	/// returns it, or zero when there is no calculator; all four items use the quoting currency.
	/// </summary>
	protected PnL CalculateUnrealizedPnL(MessageOpenPosition position, DomWrapper dom, double swaps)
	{
		double num = position.Side switch
		{
			Side.Buy => dom.Bids?.FirstOrDefault()?.Price ?? double.NaN,
			Side.Sell => dom.Asks?.FirstOrDefault()?.Price ?? double.NaN,
			_ => double.NaN,
		};
		double value = _feeCalculator?.CalculateFee(position.Quantity, PositionImpactType.Close, num) ?? 0.0;
		double num2 = CalculatePnL(new PnLRequestParameters
		{
			OpenPrice = position.OpenPrice,
			ClosePrice = num,
			Quantity = position.Quantity,
			Side = position.Side
		}, _symbol);
		return new PnL
		{
			GrossPnL = new PnLItem
			{
				Value = num2,
				AssetID = _symbol.QuotingCurrencyAssetID
			},
			NetPnL = new PnLItem
			{
				Value = num2 + value,
				AssetID = _symbol.QuotingCurrencyAssetID
			},
			Fee = new PnLItem
			{
				Value = value,
				AssetID = _symbol.QuotingCurrencyAssetID
			},
			Swaps = new PnLItem
			{
				Value = swaps,
				AssetID = _symbol.QuotingCurrencyAssetID
			}
		};
	}

	/// <summary>
	/// Netting types other than the five handled here throw.
	/// </summary>
	public static Binding Create(MessageSymbol symbol, FeeCalculator feeCalculator, string accountId)
	{
		if (symbol.NettingType == NettingType.FIFOWithMultiplePositionsPerSymbol)
		{
			return new FifoMultiplePositionsBinding(symbol, feeCalculator, accountId);
		}
		if (symbol.NettingType == NettingType.FIFOWithOnePositionPerSymbol)
		{
			return new FifoOnePositionBinding(symbol, feeCalculator, accountId);
		}
		if (symbol.NettingType == NettingType.FIFODeliverable)
		{
			return new DeliverableBinding(symbol, feeCalculator, accountId);
		}
		if (symbol.NettingType == NettingType.Hedged)
		{
			return new HedgedBinding(symbol, feeCalculator, accountId);
		}
		if (symbol.NettingType == NettingType.ManualSettlement)
		{
			return new ManualSettlementBinding(symbol, feeCalculator, accountId);
		}
		throw new Exception("_symbol.NettingType is unknown");
	}

	/// <summary>
	/// Quantity is scaled to money per price unit: Units multiplies by lot size, Points by the
	/// first tick's cost over its size, and other quoting types leave it unchanged. For example,
	/// Units with lot size 100 and a buy of 2 from 10 to 10.5 gives 200 × 0.5 = 100. Points with
	/// tick cost 5 and size 0.25, quantity 2 and a 1.0 move gives 2 × 20 × 1 = 40.
	/// </summary>
	internal static double CalculatePnL(PnLRequestParameters parameters, MessageSymbol symbol)
	{
		if (double.IsNaN(parameters.ClosePrice))
		{
			return double.NaN;
		}
		double num = parameters.Quantity;
		if (symbol.QuotingType == SymbolQuotingType.Units)
		{
			num *= symbol.LotSize;
		}
		else if (symbol.QuotingType == SymbolQuotingType.Points)
		{
			VariableTick tick = ((MessageSymbolInfo)symbol).VariableTickList.First();
			num *= tick.TickCost / tick.TickSize;
		}
		double num2 = ((parameters.Side == Side.Buy) ? (parameters.ClosePrice - parameters.OpenPrice) : (parameters.OpenPrice - parameters.ClosePrice));
		return num * num2;
	}
}
