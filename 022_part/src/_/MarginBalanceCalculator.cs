/*
 * Computes how much of an asset a margin account can put into an order, optionally including what
 * it may borrow. The margin type and side-effect type are read in PopulateAction and re-read when
 * either setting changes, which relinks the total and recalculates. GetAvailableBalance combines
 * the free amount with the max borrowable amount.
 */
using BinanceAPI.Models.Trading;
using BinanceVendor.Business;
using TradingPlatform.BusinessLayer;

// ReSharper disable IdentifierTypo

namespace 낙;

/// <summary>
/// Рассчитывает наибольшее доступное количество инструмента,
/// на который текущий счет может выставить ордер.
/// </summary>
internal class MarginBalanceCalculator : MultiAssetBalanceCalculator
{
	private readonly VendorCache _context;
	private readonly BinanceMaxBorrowableProvider _maxBorrowableProvider;

	/// <summary>
	/// Both values are filled by PopulateAction and stay null until it runs.
	/// </summary>
	private string _marginType;
	private string _sideEffectType;

	/// <inheritdoc />
	public double AvailableBalance => this.GetAvailableBalance() ?? default;

	/// <inheritdoc />
	public new double Quantity => this.GetQuantity() ?? double.NaN;

	/// <inheritdoc />
	public new double Total => this.GetTotal() ?? double.NaN;

	/// <summary>
	/// Рассчитывает наибольшее доступное количество инструмента,
	/// на который текущий счет может выставить ордер.
	/// </summary>
	public MarginBalanceCalculator(VendorCache context, BinanceMaxBorrowableProvider maxBorrowableProvider)
	{
		this._context = context;
		this._maxBorrowableProvider = maxBorrowableProvider;
		this.AsyncBehavior = true;
	}

	/// <inheritdoc />
	protected override void PopulateAction(SettingItem[] orderSettings, OrderRequestParameters? requestParameters)
	{
		this._marginType = OrderAdditionalParameters.냯(orderSettings);
		this._sideEffectType = OrderAdditionalParameters.냶(orderSettings);
		base.PopulateAction(orderSettings, requestParameters);
	}

	/// <inheritdoc />
	protected override void OnOrderSettingChanged(string settingName)
	{
		if (settingName == a.co.낒냍())
		{
			this._marginType = OrderAdditionalParameters.냯(RequestParameters.AdditionalParameters);
			base.UpdateTotalLink();
			base.Recalculate();
		}
		else if (settingName == a.co.낒낖())
		{
			_sideEffectType = OrderAdditionalParameters.냶(RequestParameters.AdditionalParameters);
			base.UpdateTotalLink();
			base.Recalculate();
		}
		else
		{
			base.OnOrderSettingChanged(settingName);
		}
	}

	/// <inheritdoc />
	protected override double? GetAvailableBalance()
	{
		var symbol = RequestParameters.Symbol.Id;
		var asset = CurrentBalance.AssetId;
		var available = default(double);
		BinanceMaxBorrowable? maxBorrowable = null;
		// One margin type uses the shared account balance and an asset-wide borrow limit; every
		// other type looks up the isolated-margin entry for the symbol.
		if (this._marginType == a.co.낒냉())
		{
			available = base.GetAvailableBalance() ?? default;
			if (_sideEffectType == a.co.낒냒())
			{
				_maxBorrowableProvider.TryGet(asset, out maxBorrowable);
			}
		}
		else
		{
			var info = this._context.IsolatedMarginAccountInformation.Assets.FirstOrDefault(r => r.Symbol == symbol);
			if (info != null)
			{
				// The entry holds both sides of the pair. The side whose asset matches the current
				// balance is used, otherwise the quote side. A missing entry leaves zero.
				available = (double)(info.BaseAsset.Asset == asset ? info.BaseAsset : info.QuoteAsset).Free.Value;
			}

			if (_sideEffectType == a.co.낒냒())
			{
				this._maxBorrowableProvider.TryGet(symbol, asset, out maxBorrowable);
			}
		}

		// Example: free 50 plus borrowable 20 gives 70. When borrowing is off or no borrowable
		// value is given, only the free amount is returned.
		return available + (double)(maxBorrowable?.Amount ?? default);
	}
}
