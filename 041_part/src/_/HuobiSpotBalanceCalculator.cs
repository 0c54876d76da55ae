/*
 * Fills in and keeps in step the total, quantity and slider values of a spot crypto order form,
 * based on the available balance of one asset. PopulateAction attaches the account, picks the
 * total and balance assets from the order side, looks up the quantity setting and then
 * recalculates. Assigning an account subscribes to its BalanceUpdated event, so each balance
 * update runs RefreshBalance, which stores the matching asset balance and so triggers
 * UpdateTotalLink and Recalculate. The slider, link and percent handlers convert between total and
 * quantity through the fill price.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace 낰;

internal class HuobiSpotBalanceCalculator : CryptoBalanceCalculator
{
	private SettingItemDouble _quantityItem;

	private CryptoAccount _currentAccount;

	private CryptoAssetBalances _currentBalance;

	private Asset _totalAsset;

	private Asset _balanceAsset;

	/// <summary>
	/// Setting the same account only refreshes the balance; a different account moves the
	/// BalanceUpdated handler from the old account to the new one before refreshing, so updates
	/// from the old account stop reaching this calculator.
	/// </summary>
	protected CryptoAccount CurrentAccount
	{
		get
		{
			return _currentAccount;
		}
		set
		{
			if ((object)_currentAccount == (object)value)
			{
                RefreshBalance();
				return;
			}
			if ((object)_currentAccount != null)
			{
				_currentAccount.BalanceUpdated -= new EventHandler<CryptoAccountEventArgs>(OnAccountBalanceUpdated);
			}
			_currentAccount = value;
			if ((object)_currentAccount != null)
			{
				_currentAccount.BalanceUpdated += new EventHandler<CryptoAccountEventArgs>(OnAccountBalanceUpdated);
			}
            RefreshBalance();
		}
	}

	/// <summary>
	/// Every assignment refreshes the total link text and recalculates, which is why RefreshBalance
	/// assigns only when a balance was actually found.
	/// </summary>
	private CryptoAssetBalances CurrentBalance
	{
		get
		{
			return _currentBalance;
		}
		set
		{
			_currentBalance = value;
			UpdateTotalLink();
			Recalculate();
		}
	}

	protected Asset TotalAsset
	{
		get
		{
			return _totalAsset;
		}
		set
		{
			_totalAsset = value;
		}
	}

	protected Asset BalanceAsset
	{
		get
		{
			return _balanceAsset;
		}
		set
		{
			_balanceAsset = value;
		}
	}

	/// <summary>
	/// PopulateAssets already calls UpdateQuantityDimension, but at that point _quantityItem is
	/// still null or left from an earlier form, so it is called again after the lookup; a null
	/// orderSettings leaves _quantityItem null.
	/// </summary>
	protected override void PopulateAction(SettingItem[] orderSettings, OrderRequestParameters requestParameters)
	{
		base.PopulateAction(orderSettings, requestParameters);
		CurrentAccount = requestParameters.Account as CryptoAccount;
        PopulateAssets();
		_quantityItem = ((orderSettings != null) ? orderSettings.GetItemByName(a.az.낒냶()) : null) as SettingItemDouble;
        UpdateQuantityDimension();
		PopulateTotal();
		UpdateTotalLink();
		Recalculate();
	}

	/// <summary>
	/// When the total is in the product asset, quantity is total times price, otherwise total
	/// divided by price; for example total 100 in the quoting currency at price 20 gives quantity
	/// 5.
	/// </summary>
	protected override double CalculateQuantity(double total, double fillPrice)
	{
		if ((object)TotalAsset == (object)base.RequestParameters.Symbol.Product)
		{
			return total * fillPrice;
		}
		return total / fillPrice;
	}

	/// <summary>
	/// Inverse of CalculateQuantity: quantity 5 at price 20 gives total 100 when the total asset is
	/// not the product.
	/// </summary>
	protected override double CalculateTotal(double quantity, double fillPrice)
	{
		if ((object)TotalAsset == (object)base.RequestParameters.Symbol.Product)
		{
			return quantity / fillPrice;
		}
		return quantity * fillPrice;
	}

	protected override Asset GetTotalAsset()
	{
		return TotalAsset;
	}

	/// <summary>
	/// Shows the available balance formatted in the balance asset; without a balance or a balance
	/// asset the base text is used.
	/// </summary>
	protected override string GetTotalLinkText()
	{
		double balance;
		double? available = GetAvailableBalance();
		if (available.HasValue)
		{
			balance = available.GetValueOrDefault();
			if (BalanceAsset != null)
			{
				return BalanceAsset.FormatPriceWithCurrency(balance, true);
			}
		}
		return base.GetTotalLinkText();
	}

	/// <summary>
	/// Expresses the current total (when total and balance share an asset) or quantity as a
	/// percentage of the available balance, scaled by a further 100; a zero balance is treated as 1
	/// to avoid dividing by zero. For example total 25 against balance 100 gives 25*100*100/100 =
	/// 2500.
	/// </summary>
	protected override ulong CalculateSliderStep()
	{
		double? available = GetAvailableBalance();
		if (available.HasValue)
		{
			double balance = available.GetValueOrDefault();
			if (balance == 0.0)
			{
				balance = 1.0;
			}
			double? value = ((object)TotalAsset == BalanceAsset) ? GetTotal() : GetQuantity();
			double? step = value * 100.0 * 100.0 / balance;
			return (ulong)step.Value;
		}
		return base.CalculateSliderStep();
	}

	/// <summary>
	/// Turns the slider percent into a share of the balance, for example balance 200 at 25 percent
	/// gives 50; when total and balance share an asset that amount goes to UpdateQuantity,
	/// otherwise to UpdateTotal, and the other field, risk and risk percent are derived from it.
	/// Without a balance or a percent nothing changes.
	/// </summary>
	protected override void OnPercentChanged()
	{
		double balance, percent;
		double? available = GetAvailableBalance();
		if (available.HasValue)
		{
			balance = available.GetValueOrDefault();
			available = GetSliderPercent();
			if (available.HasValue)
			{
				percent = available.GetValueOrDefault();
				double value;
				if ((object)TotalAsset == BalanceAsset)
				{
					value = balance * percent / 100.0;
					UpdateQuantity(value);
					UpdateTotal(GetQuantity());
					UpdateRisk(GetQuantity());
					UpdateRiskPercent(GetRisk());
					return;
				}
				value = balance * percent / 100.0;
				UpdateTotal(value);
				UpdateQuantity(GetTotal());
				UpdateRisk(GetQuantity());
				UpdateRiskPercent(GetRisk());
			}
		}
	}

	private void OnAccountBalanceUpdated(object sender, CryptoAccountEventArgs e)
	{
        RefreshBalance();
	}

	protected override void OnSideChanged()
	{
        PopulateAssets();
	}

	/// <summary>
	/// Clicking the link puts the whole available balance into the total when total and balance
	/// share an asset, otherwise into the quantity, marked as a user change.
	/// </summary>
	protected override void OnLinkAction(object obj)
	{
		double balance;
		double? available = GetAvailableBalance();
		if (available.HasValue)
		{
			balance = available.GetValueOrDefault();
			if ((object)TotalAsset == (object)BalanceAsset)
			{
				UpdateTotal(balance, SettingItemValueChangingReason.User);
			}
			else
			{
				UpdateQuantity(balance, SettingItemValueChangingReason.User);
			}
		}
	}

	/// <summary>
	/// CurrentBalance stays unchanged when there is no account, the account State is not zero, no
	/// balance asset is set, or the account holds no balances for that asset.
	/// </summary>
	protected virtual void RefreshBalance()
	{
		if (CurrentAccount == null || CurrentAccount.State != 0)
		{
			return;
		}
		if (BalanceAsset == null)
		{
			return;
		}
		if (!CurrentAccount.TryGetAssetBalances(BalanceAsset.Id, out var balances))
		{
			return;
		}
		CurrentBalance = balances;
	}

	/// <summary>
	/// For a buy both total and balance are in the quoting currency; for a sell the total stays in
	/// the quoting currency while the balance is the product. The balance is then refreshed for the
	/// newly chosen asset.
	/// </summary>
	protected virtual void PopulateAssets()
	{
		if (base.RequestParameters.Side == Side.Buy)
		{
			TotalAsset = base.RequestParameters.Symbol.QuotingCurrency;
			BalanceAsset = base.RequestParameters.Symbol.QuotingCurrency;
		}
		else
		{
			TotalAsset = base.RequestParameters.Symbol.QuotingCurrency;
			BalanceAsset = base.RequestParameters.Symbol.Product;
		}
        RefreshBalance();
		PopulateTotal();
        UpdateQuantityDimension();
	}

	protected virtual double? GetAvailableBalance()
	{
		return CurrentBalance?.AvailableBalance;
	}

	/// <summary>
	/// The quantity label shows the product name unless the total is in the product, in which case
	/// it shows the quoting currency; any missing piece leaves the label as it is.
	/// </summary>
	protected virtual void UpdateQuantityDimension()
	{
		if (_quantityItem == null || base.RequestParameters.Symbol == null || base.RequestParameters.Symbol.Product == null || base.RequestParameters.Symbol.QuotingCurrency == null)
		{
			return;
		}
		if ((object)TotalAsset == base.RequestParameters.Symbol.Product)
		{
			_quantityItem.Dimension = base.RequestParameters.Symbol.QuotingCurrency.Name;
		}
		else
		{
			_quantityItem.Dimension = base.RequestParameters.Symbol.Product.Name;
		}
	}
}
