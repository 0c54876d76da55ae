/*
 * Adjusts contract balance calculations for a USDT perpetual order form according to the selected
 * margin mode. PopulateAction finds the perpetual symbol and the margin mode setting before the
 * base setup runs, and every change of that setting refreshes the balance. In cross mode the
 * leverage is the symbol's cross rate and the balance comes from the base refresh; in any other
 * mode the plain leverage rate and a balance obtained through 냝냟.낒 for the symbol's base currency
 * are used.
 */
using HuobiGlobalFullVendor.API;
using TradingPlatform.BusinessLayer;

namespace 낣;

internal class UsdtSwapOrderCalculator : ContractBalanceCalculator
{
	private 낣낫 _perpetualSymbol;

	private SettingItemSelectorLocalized _marginModeSI;

	/// <summary>
	/// The setter moves the PropertyChanged handler from the old setting item to the new one, so
	/// only the current item triggers refreshes.
	/// </summary>
	protected SettingItemSelectorLocalized MarginModeSI
	{
		get
		{
			return _marginModeSI;
		}
		private set
		{
			if (_marginModeSI != null)
			{
                _marginModeSI.PropertyChanged -= new System.ComponentModel.PropertyChangedEventHandler(OnMarginModeChanged);
            }
			_marginModeSI = value;
			if (_marginModeSI != null)
			{
                _marginModeSI.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(OnMarginModeChanged);
            }
		}
	}

	/// <summary>
	/// Null when there is no setting item or no selected value; otherwise the selected item's Value
	/// is cast to the margin mode enum.
	/// </summary>
	protected HoubiGlobalDirevativeUsdtSwapMarginMode? MarginMode
	{
		get
		{
			if (MarginModeSI?.Value == null)
			{
				return null;
			}
			return (HoubiGlobalDirevativeUsdtSwapMarginMode)((SelectItem)_marginModeSI.Value).Value;
		}
	}

	public UsdtSwapOrderCalculator(낰.낰냨 bpxObj, 낣납 dataProvider)
		: base(bpxObj, dataProvider)
	{
	}

	/// <summary>
	/// A symbol that is not found or is not a 낣낫 leaves _perpetualSymbol null.
	/// </summary>
	protected override void PopulateAction(SettingItem[] orderSettings, OrderRequestParameters requestParameters)
	{
		낣낙 product;
		_perpetualSymbol = (냝냪.낿(requestParameters.SymbolId, out product) ? (product as 낣낫) : null);
		MarginModeSI = orderSettings.GetItemByName(a.az.낒낸()) as SettingItemSelectorLocalized;
		base.PopulateAction(orderSettings, requestParameters);
	}

	private void OnMarginModeChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
	{
        RefreshBalance();
	}

	/// <summary>
	/// A missing margin mode counts as non-cross, so LeverageRate is returned; a null symbol gives
	/// null.
	/// </summary>
	protected override int? GetLeverage()
	{
		HoubiGlobalDirevativeUsdtSwapMarginMode? marginMode = MarginMode;
		if (!(marginMode == HoubiGlobalDirevativeUsdtSwapMarginMode.Cross))
		{
			return _perpetualSymbol?.LeverageRate;
		}
		return _perpetualSymbol?.CrossLeverageRate;
	}

	/// <summary>
	/// With no margin mode the balance stays as it was; outside cross mode a missing symbol or
	/// failed lookup sets AvailableBalance to null.
	/// </summary>
	protected override void RefreshBalance()
	{
		HoubiGlobalDirevativeUsdtSwapMarginMode? marginMode = MarginMode;
		if (!marginMode.HasValue)
		{
			return;
		}
		HoubiGlobalDirevativeUsdtSwapMarginMode? mode = marginMode;
		if (mode != HoubiGlobalDirevativeUsdtSwapMarginMode.Cross)
		{
			if (_perpetualSymbol != null && 냝냟.낒(_perpetualSymbol.BaseCurrency, out double balance))
			{
				AvailableBalance = balance;
			}
			else
			{
				AvailableBalance = null;
			}
		}
		else
		{
            base.RefreshBalance();
		}
	}
}
