namespace 낙;

using BinanceAPI.Models.Trading;

/// <summary>Sums of the futures account's asset balances (the futures account worker's totals).</summary>
internal static class AccountBalanceTotals
{
    /// <summary>The sum of a value over the account's assets, or over the named assets only; 0 before the account is loaded.</summary>
    public static double 낿(VendorContext context, Func<BinanceAccountBalance, double> value, params string[] assets)
        => context.Cache.AccountInfo?.Balances?
            .Where(b => assets.Length == 0 || assets.Contains(b.Asset))
            .Sum(value) ?? 0d;
}
