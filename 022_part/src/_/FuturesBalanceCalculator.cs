using BinanceAPI.Models.Trading;
using TradingPlatform.BusinessLayer;

namespace 낙;

/// <summary>
/// Отвечает за рассчет доступного и необходимого баланса записанного в Total.Available и Total.Required для order ticket'а с
/// фьючерсами (для FuturesUsdtMargin, FuturesCoinMargin, delivery modes).
/// </summary>
internal class FuturesBalanceCalculator : MarginBasedBalanceCalculator
{
	private protected readonly VendorContext _context;

	private string _marginMode;

	/// <inheritdoc />
	protected override string BalanceCurrency
	{
		get
		{
			// In one margin mode the balance comes from the single order currency. In the other,
			// balances are converted into one common asset and summed.
			return _context.Cache.MarginMode == a.co.낭냇()
				? base.BalanceCurrency
				: a.co.낭넁();
		}
	}

	/// <summary>
	/// Отвечает за рассчет доступного и необходимого баланса записанного в Total.Available и Total.Required для order ticket'а с
	/// фьючерсами (для FuturesUsdtMargin, FuturesCoinMargin, delivery modes).
	/// </summary>
	public FuturesBalanceCalculator(VendorContext context)
	{
		_context = context;
		_marginMode = context.Cache.MarginMode;
	}

	/// <inheritdoc />
	protected override double? GetAvailableForOrder()
	{
		return _context.Cache.MarginMode == a.co.낭냇()
			? !string.IsNullOrEmpty(BalanceCurrency) && _context.Cache.AccountInfo.TryGetBalance(BalanceCurrency, out var balance) ? balance.MaxWithdrawAmount : null
			: SumByAssetIndex(_context, r => r.MaxWithdrawAmount);
	}

	/// <inheritdoc />
	protected override int? GetLeverage()
	{
		var additionalInfoCollection = CurrentSymbol?.AdditionalInfo;
		if (additionalInfoCollection == null)
		{
			return null;
		}

		// A leverage item that is not an int yields null.
		return !additionalInfoCollection.TryGetItem(a.co.낭낳(), out var leverageItem)
			? null
			: leverageItem.Value is int leverage ? leverage : null;
	}

	/// <inheritdoc />
	protected override void CurrentAccountOnUpdated(Account? account)
	{
		// When the cached margin mode changed since the last update, the balance asset is
		// re-resolved before the base update runs.
		if (this._marginMode != _context.Cache.MarginMode)
		{
			this.UpdateBalanceAsset();
		}

		this._marginMode = _context.Cache.MarginMode;
		base.CurrentAccountOnUpdated(account);
	}

	#region CW internals

	internal static double SumByAssetIndex(VendorContext context, Func<BinanceAccountBalance, double> selector, params string[] assets)
	{
		var result = 0M;

		// An empty assets list means every balance counts.
		foreach (var balance in context.Cache.AccountInfo.Balances!.Where(r => assets.Length == 0 || assets.Contains(r.Asset)))
		{
			// Assets with a zero wallet balance are skipped. Assets with no index for the
			// asset-plus-common-asset symbol add nothing to the sum.
			if (balance.WalletBalance == 0)
			{
				continue;
			}

			var symbol = $"{balance.Asset}{a.co.낭넁()}";
			if (context.Cache.AssetIndices != null && context.Cache.AssetIndices.TryGetValue(symbol, out var assetIndex))
			{
				result += assetIndex.Index * (decimal)selector(balance);
			}
		}

		return (double)result;
	}

	#endregion
}
