/*
 * Sizes order quantities and totals from the free balance of one crypto asset on the selected
 * account, for the slider, the balance link and the quantity/total conversions. PopulateAction
 * picks the assets from the symbol, then binds the account. Binding subscribes to that account's
 * balance events, so that balance changes for the tracked asset refresh the link text and
 * recalculate the order. The slider and the link put the available balance into quantity when the
 * total and balance assets match, and into total otherwise.
 */
using TradingPlatform.BusinessLayer;

namespace DeribitVendor;

class DeribitBalanceCalculator : CryptoBalanceCalculator
{
    private const string LinkUSD = "USD";

    /// <summary>
    /// Cached balance of BalanceAsset. It is null when there is no account, the account is not
    /// Fine, or it holds no balance for that asset.
    /// </summary>
    private CryptoAssetBalances currentBalance;

    private CryptoAccount currentAccount;

    protected Asset TotalAsset { get; set; }

    protected Asset BalanceAsset { get; set; }

    protected CryptoAssetBalances CurrentBalance
    {
        get => currentBalance;
        // The link and recalculation refresh only when the reference changes, so assigning the
        // same object again does nothing here.
        set
        {
            if (currentBalance == value)
                return;

            currentBalance = value;
            base.UpdateTotalLink();
            base.Recalculate();
        }
    }

    private CryptoAccount CurrentAccount
    {
        get => currentAccount;
        // The same account still refreshes the balance. A new account moves the BalanceUpdated
        // handler off the old account, so only one account's events are handled.
        set
        {
            if (currentAccount == value)
            {
                UpdateBalance();
                return;
            }

            if (currentAccount != null)
                currentAccount.BalanceUpdated -= OnBalanceUpdated;

            currentAccount = value;

            if (currentAccount != null)
                currentAccount.BalanceUpdated += OnBalanceUpdated;

            UpdateBalance();
        }
    }

    protected override Asset GetTotalAsset()
    {
        return TotalAsset;
    }

    protected override void PopulateAction(SettingItem[] orderSettings, OrderRequestParameters requestParameters)
    {
        // Assets are resolved before the account is bound, because binding reads BalanceAsset
        // through GetCurrentBalance.
        OnRequestParametersChanged(requestParameters);
        base.PopulateAction(orderSettings, requestParameters);

        CurrentAccount = requestParameters.Account as CryptoAccount;

        if (!DisplayQuantityInLots && orderSettings?.GetItemByName(QUANTITY_NAME) is SettingItemDouble quantitySetting)
        {
            // The quantity is labelled in whichever symbol asset is not the total asset.
            var dimensionAsset = TotalAsset == RequestParameters.Symbol.Product ? RequestParameters.Symbol.QuotingCurrency : RequestParameters.Symbol.Product;

            if (dimensionAsset != null)
                quantitySetting.Dimension = dimensionAsset.Name;
        }
    }

    protected override void OnPercentChanged()
    {
        var sliderPercent = base.GetSliderPercent();

        if (!sliderPercent.HasValue || CurrentBalance == null || RequestParameters == null)
            return;

        var balance = GetBalanceAvailableForTrading();

        // For example, a balance of 2 at 25% gives an amount of 0.5.
        var amount = balance * sliderPercent.Value / 100;
        // Matching assets apply the amount as quantity and derive the total from it. Otherwise the
        // amount becomes the total and the quantity is derived. Risk follows the quantity in both
        // cases.
        if (TotalAsset == BalanceAsset)
        {
            base.UpdateQuantity(amount);
            base.UpdateTotal(base.GetQuantity());
            base.UpdateRisk(base.GetQuantity());
            base.UpdateRiskPercent(base.GetRisk());
        }
        else
        {
            base.UpdateTotal(amount);
            base.UpdateQuantity(base.GetTotal());
            base.UpdateRisk(base.GetQuantity());
            base.UpdateRiskPercent(base.GetRisk());
        }
    }

    protected override ulong CalculateSliderStep()
    {
        if (RequestParameters == null || CurrentBalance == null)
            return base.CalculateSliderStep();

        double? q;
        if (TotalAsset == BalanceAsset)
        {
            double? orderQuantityWithoutSign = base.GetTotal();
            q = orderQuantityWithoutSign;
        }
        else
        {
            q = base.GetQuantity();
        }

        if (!q.HasValue)
            return base.CalculateSliderStep();

        var availableAmountToTrade = GetBalanceAvailableForTrading();
        // Using 1 instead of zero keeps the division defined when nothing is available.
        if (availableAmountToTrade == 0)
            availableAmountToTrade = 1;

        // The step is the percent scaled by 100. For example, 0.5 of 2 available gives 0.5 * 10000
        // / 2 = 2500.
        return (ulong)(q.Value * 100 * 100 / availableAmountToTrade);
    }

    protected override double CalculateQuantity(double total, double fillPrice)
    {
        if (RequestParameters?.Symbol == null)
            return base.CalculateQuantity(total, fillPrice);

        // A total in the quoting currency is divided by price, for example 100 at 50 gives 2, and
        // any other total is multiplied by price. Decimal casts throw on NaN, infinity or
        // out-of-range doubles, and a zero price throws DivideByZeroException.
        return (double)(TotalAsset == RequestParameters.Symbol.QuotingCurrency ? (decimal)total / (decimal)fillPrice : (decimal)total * (decimal)fillPrice);
    }

    protected override double CalculateTotal(double quantity, double fillPrice)
    {
        if (RequestParameters?.Symbol == null)
            return base.CalculateTotal(quantity, fillPrice);

        // This is the inverse of CalculateQuantity, so a quantity of 2 at 50 gives 100 when the
        // total is in the quoting currency.
        return (double)(TotalAsset == RequestParameters.Symbol.QuotingCurrency ? (decimal)quantity * (decimal)fillPrice : (decimal)quantity / (decimal)fillPrice);
    }

    protected override string GetTotalLinkText()
    {
        if(CurrentBalance == null)
            return base.GetTotalLinkText();

        return CurrentBalance.Asset.FormatPriceWithCurrency(GetBalanceAvailableForTrading(), true);
    }

    protected override void OnLinkAction(object obj)
    {
        if (CurrentBalance == null || RequestParameters == null)
            return;

        var availableBalance = GetBalanceAvailableForTrading();
        if (TotalAsset == BalanceAsset)
            base.UpdateQuantity(availableBalance);
        else
            base.UpdateTotal(availableBalance);
    }

    private void OnBalanceUpdated(object sender, CryptoAccountEventArgs e)
    {
         // Events for other assets on the same account are ignored.
         if(CurrentBalance == null || e.Balances.AssetId != CurrentBalance.AssetId)
           return;

        base.UpdateTotalLink();
        base.Recalculate();
    }

    private CryptoAssetBalances GetCurrentBalance()
    {
        if (CurrentAccount == null || CurrentAccount.State != BusinessObjectState.Fine || BalanceAsset == null)
            return null;

        return CurrentAccount.TryGetAssetBalances(BalanceAsset.Id, out var balance) ? balance : null;
    }

    private double GetBalanceAvailableForTrading()
    {
        return CurrentBalance?.AvailableBalance ?? 0;
    }

    private void OnRequestParametersChanged(OrderRequestParameters requestParameters)
    {
        if (requestParameters?.Symbol?.QuotingCurrency == null)
            return;

        // A quoting currency with id "USD" makes the product both the total and balance asset. Any
        // other quoting currency takes both roles itself.
        if (requestParameters.Symbol.QuotingCurrency.Id == LinkUSD)
        {
            TotalAsset = requestParameters.Symbol.Product;
            BalanceAsset = requestParameters.Symbol.Product;
        }
        else
        {
            TotalAsset = requestParameters.Symbol.QuotingCurrency;
            BalanceAsset = requestParameters.Symbol.QuotingCurrency;
        }
    }

    private void UpdateBalance()
    {
        // The finally block refreshes the link and recalculates even if the balance lookup throws,
        // and again when the setter has already done so.
        try
        {
            CurrentBalance = GetCurrentBalance();
        }
        finally
        {
            base.UpdateTotalLink();
            base.Recalculate();
        }
    }
}
