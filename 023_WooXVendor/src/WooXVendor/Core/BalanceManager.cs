/*
 * Keeps the latest balance per token and raises OnAddedBalance when a streamed balance is new or
 * differs from the stored one. Setting AccountMode builds the matching handler, which adjusts each
 * incoming balances message before it is compared and stored. Until AccountMode is set, no handler
 * runs.
 */
namespace WooXVendor.Core
{
   using System;
using System.Collections.Generic;
using WooXVendor.API;
using WooXVendor.Common;
using WooXVendor.Streaming;

internal class BalanceManager : IDisposable
{
    private readonly WooXInternalVendor vendor;
    private readonly Dictionary<string, Balance> balances;
    private IAccountModeHandler accountModeHandler;
    private WooXAccountMode accountMode;
    private Action<Balance> addedBalance;

    internal IReadOnlyDictionary<string, Balance> Balances => balances;

    internal WooXAccountMode AccountMode
    {
        get => accountMode;
        set
        {
            accountMode = value;
            accountModeHandler = CreateAccountModeHandler(accountMode, vendor);
        }
    }

    internal event Action<Balance> OnAddedBalance
    {
        add => addedBalance += value;
        remove => addedBalance -= value;
    }

    public BalanceManager(WooXInternalVendor wooXVendor)
    {
        vendor = wooXVendor;
        balances = new Dictionary<string, Balance>();
    }

    /// <summary>
    /// Bulk load keyed by Token; it overwrites existing entries and raises no event.
    /// </summary>
    internal void SetBalances(IEnumerable<Balance> ai)
    {
        foreach (var it in ai)
        {
            balances[it.Token] = it;
        }
    }

    internal void UpdateBalances(BalancesStreamMessage ai)
    {
        // The handler may change the message's values, so it runs before the comparison below.
        accountModeHandler?.UpdateBalances(ai);

        foreach (var balance in ai.Positions)
        {
            var holding = balance.Value;

            if (!balances.TryGetValue(balance.Key, out var holding2)
                || !TradingHelper.AreEqual(holding2, (Balance)holding))
            {
                // The dictionary key is written onto the balance so that the stored entry and
                // event subscribers carry the token.
                holding.Token = balance.Key;
                balances[balance.Key] = (Balance)holding;

                addedBalance?.Invoke((Balance)holding);
            }
        }
    }

    public void Dispose()
    {
        balances.Clear();
        accountModeHandler?.Dispose();
    }

    /// <summary>
    /// Any other mode throws ArgumentException; the exception reaches the AccountMode setter after
    /// accountMode has been assigned, and the previous handler stays in place.
    /// </summary>
    private static IAccountModeHandler CreateAccountModeHandler(WooXAccountMode ai, WooXInternalVendor aj)
    {
        return ai switch
        {
            WooXAccountMode.Spot => new SpotAccountModeHandler(),
            WooXAccountMode.SpotMagin => new SpotMarginAccountModeHandler(aj),
            WooXAccountMode.SpotFutures => new SpotFuturesAccountModeHandler(aj),
            _ => throw new ArgumentException($"{ExceptionMessages.UnsupportedAccountType}{ai}"),
        };
    }
}
}
