/*
 * Computes order-ticket balances from the balance entry whose asset is the selected symbol's base
 * asset. PopulateAction picks that asset before the base class runs. The available amount is then
 * derived from that entry's wallet, margin and profit figures. Quantity and total conversions
 * switch to a per-unit notional value when the current symbol carries one in its additional info.
 */
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using TradingPlatform.BusinessLayer;
using 낙;

namespace BinanceVendor.BalanceCalculators.UmCurrent;

internal class UmCurrentBalanceCalculator : FuturesBalanceCalculator
{
	private string? _balanceCurrency;

	/// <inheritdoc />
	protected override string BalanceCurrency => _balanceCurrency;
	
	private BinanceAccountBalance? CurrentBalance =>
		_context.Cache.AccountInfo.Balances?.FirstOrDefault(IsBalanceCurrency);

	/// <inheritdoc />
	public UmCurrentBalanceCalculator(VendorContext context) : base(context)
	{
	}

	/// <inheritdoc />
	protected override void PopulateAction(SettingItem[] orderSettings, OrderRequestParameters? requestParameters)
	{
		// Reset first so that a request without a known symbol does not keep the previous order's
		// asset.
		this._balanceCurrency = null;
		if (requestParameters?.Symbol != null && _context.Cache.Symbols.TryGetValue(requestParameters.Symbol.Id, out var symbol))
		{
			this._balanceCurrency = symbol.BaseAsset;
		}

		base.PopulateAction(orderSettings, requestParameters);
	}

	/// <inheritdoc />
	protected override double? GetAvailableForOrder()
	{
		// Example: wallet 100, open-order margin 10, position margin 20 and unrealized profit 5
		// give 75; no matching balance entry yields null.
		var balance = this.CurrentBalance;

		return balance == null
			? null
			: balance.WalletBalance - balance.OpenOrderInitialMargin - balance.PositionInitialMargin + balance.UnrealizedProfit;
	}

	/// <inheritdoc />
	protected override double CalculateQuantity(double total, double fillPrice)
	{
		var oneUnitOfNotionalValue = GetNotionalValue();
		// With notional value N, quantity = total × price / N, so total 100 at price 50 with N 10
		// gives 500; CalculateTotal inverts this back to 100.
		return oneUnitOfNotionalValue is null
			? base.CalculateQuantity(total, fillPrice)
			: (double)(decimal)((decimal)total * (decimal)fillPrice / (decimal)oneUnitOfNotionalValue.Value);
	}

	/// <inheritdoc />
	protected override double CalculateTotal(double quantity, double fillPrice)
	{
		var oneUnitOfNotionalValue = GetNotionalValue();
		return oneUnitOfNotionalValue is null
			? base.CalculateTotal(quantity, fillPrice)
			: (double)(decimal)((decimal)quantity * (decimal)oneUnitOfNotionalValue.Value / (decimal)fillPrice);
	}

	private double? GetNotionalValue()
	{
		var additionalInfoCollection = CurrentSymbol?.AdditionalInfo;
		if (additionalInfoCollection == null)
		{
			return null;
		}

		return !additionalInfoCollection.TryGetItem(a.co.냶냷(), out var notionalValueItem)
			? null
			: (double)notionalValueItem.Value;
	}

	private bool IsBalanceCurrency(BinanceAccountBalance balance) =>
		balance.Asset == BalanceCurrency;
}
