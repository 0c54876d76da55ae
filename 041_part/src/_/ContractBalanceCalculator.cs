/*
 * Computes order quantity, order total and available margin for contract symbols on top of the
 * spot balance calculator. PopulateAction first resolves the contract for the requested symbol.
 * PopulateAssets then picks the total and balance asset depending on whether the contract is
 * inverse, and loads the balance. Every write to AvailableBalance reruns the base total link and
 * recalculation. The quantity and total conversions both go through the contract size, and
 * quantities are cut to whole contracts.
 */
using 낣;
using 낰;

namespace 낣;

using TradingPlatform.BusinessLayer;

internal class ContractBalanceCalculator : HuobiSpotBalanceCalculator
{
    protected readonly 낰냨 냝냪;
    protected readonly 낣납 냝냟;
    private 낣냝 contract;
    /// <summary>
    /// Null until RefreshBalance finds a balance for BalanceAsset; GetAvailableBalance then yields
    /// null too.
    /// </summary>
    private double? availableBalance;

    protected double? AvailableBalance
    {
        get => availableBalance;
        set
        {
            availableBalance = value;
            base.UpdateTotalLink();
            base.Recalculate();
        }
    }

    public ContractBalanceCalculator(낰냨 symbols, 낣납 balances)
    {
        냝냪 = symbols;
        냝냟 = balances;
    }

    protected override void PopulateAction(SettingItem[] orderSettings, OrderRequestParameters requestParameters)
    {
        // Contract is null when the lookup on 냝냪 returns false or the symbol is not a 낣냝; later
        // members dereference it without a check, so it must be set before them.
        contract = 냝냪.낿(requestParameters.SymbolId, out 낣낙 symbol) ? symbol as 낣냝 : null;
        base.PopulateAction(orderSettings, requestParameters);
    }

    protected override double CalculateQuantity(double total, double fillPrice)
    {
        // Inverse case: total is in the product asset, e.g. 0.01 × 30000 / 100 gives 3 contracts.
        // Linear case: 100 / 20 / 1 gives 5. The int cast drops any fraction toward zero.
        if (ReferenceEquals(TotalAsset, RequestParameters.Symbol.Product))
            return (int)(total * fillPrice / contract.ContractSize);

        return (int)(total / fillPrice / contract.ContractSize);
    }

    protected override double CalculateTotal(double quantity, double fillPrice)
    {
        // Inverse of CalculateQuantity: 3 / 30000 × 100 gives 0.01 in the product asset, and a
        // linear 5 × 20 × 1 gives 100.
        if (ReferenceEquals(TotalAsset, RequestParameters.Symbol.Product))
            return quantity / fillPrice * contract.ContractSize;

        return quantity * fillPrice * contract.ContractSize;
    }

    protected override void PopulateAssets()
    {
        if (contract.IsInverseContract)
        {
            TotalAsset = RequestParameters.Symbol.Product;
            BalanceAsset = RequestParameters.Symbol.Product;
        }
        else
        {
            TotalAsset = RequestParameters.Symbol.QuotingCurrency;
            BalanceAsset = RequestParameters.Symbol.QuotingCurrency;
        }

        // The balance is loaded after the assets are chosen, because RefreshBalance looks it up by
        // BalanceAsset.
        RefreshBalance();
        base.PopulateTotal();
    }

    protected override double? GetAvailableBalance()
    {
        // Margin is multiplied by leverage, e.g. a balance of 50 at leverage 10 gives 500; a null
        // LeverageRate makes the whole result null.
        if (contract != null && AvailableBalance.HasValue)
            return AvailableBalance * GetLeverage();

        return null;
    }

    protected virtual int? GetLeverage()
        => contract.LeverageRate;

    protected override void RefreshBalance()
    {
        // Both branches go through the AvailableBalance setter, so a missing balance also triggers
        // recalculation.
        if (BalanceAsset is not null && 냝냟.낒(BalanceAsset.Id, out double balance))
        {
            AvailableBalance = balance;
            return;
        }

        AvailableBalance = null;
    }

    /// <summary>
    /// Left empty, so the base implementation does not run for contracts.
    /// </summary>
    protected override void UpdateQuantityDimension()
    {
    }
}
