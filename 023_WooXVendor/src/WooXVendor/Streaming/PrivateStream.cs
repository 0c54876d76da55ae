/*
 * Polls account holdings through WooXClient as a queue-processed task and keeps the latest balance
 * per token. LoadBalances fills the map once without raising events. Each Process run fetches
 * holdings under a 30-second timeout, reports any error through OnError, and raises OnBalanceAdded
 * for each holding that is new or differs from the stored one.
 */
namespace WooXVendor.Streaming
{
   using System;
using System.Collections.Concurrent;
using System.Threading;
using System.Collections.Generic;
using WooXVendor.Core;

internal class PrivateStream : QueueProcessor
{
    private readonly ConcurrentDictionary<string, Balance> balances;
    private readonly WooXClient client;

    internal event Action<Balance> OnBalanceAdded;

    internal event Action<string> OnError;

    internal IReadOnlyDictionary<string, Balance> Balances => balances;

    public PrivateStream(WooXClient wooXClient)
    {
        client = wooXClient;
        balances = new ConcurrentDictionary<string, Balance>();
    }

    internal void LoadBalances(CancellationToken cancellationToken, out string error)
    {
        var holdings = client.GetHoldings(cancellationToken, out error);

        // On error, the map is left exactly as it was.
        if (!string.IsNullOrEmpty(error))
        {
            return;
        }

        foreach (var it in holdings)
        {
            balances[it.Token] = (Balance)it;
        }
    }

    protected override void Process()
    {
        using var cts = new CancellationTokenSource(TimeSpan.FromSeconds(30));

        var holdings = client.GetHoldings(cts.Token, out string error);

        // The error is reported, but the loop below still runs over whatever holdings were
        // returned.
        if (!string.IsNullOrEmpty(error))
        {
            OnError?.Invoke(error);
        }

        foreach (var holding in holdings)
        {
            if (!balances.TryGetValue(holding.Token, out var holding2)
                || !TradingHelper.AreEqual(holding2, (Balance)holding))
            {
                balances[holding.Token] = (Balance)holding;

                OnBalanceAdded?.Invoke((Balance)holding);
            }
        }
    }

    public override void Dispose()
    {
        balances?.Clear();
        base.Dispose();
    }
}
}
