/*
 * Spot-mode balance adjustment: for each position in a balances message, AvailableBalance is set
 * to Holding plus OutstandingHolding, so Holding 10 with an outstanding -3 gives 7.
 */
using System;
using WooXVendor.Core;

namespace WooXVendor.Streaming
{
    internal class SpotAccountModeHandler : IAccountModeHandler, IDisposable
    {
        public void UpdateBalances(BalancesStreamMessage ai)
        {
            foreach (var position in ai.Positions)
            {
                var value = position.Value;

                value.AvailableBalance = position.Value.Holding + position.Value.OutstandingHolding.Value;
            }
        }

        public void Dispose()
        {
        }
    }
}
