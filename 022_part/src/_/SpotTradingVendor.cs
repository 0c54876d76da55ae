/*
 * Runs the spot trading session: balances, rules, report metadata and order cancellation on top of
 * the shared trading base. Connect hooks the user activity observer so recently traded symbols get
 * comparer priority 0, and the first balance load ranks held assets paired with quote assets at
 * priority 1. After connecting, a 10-second repeater reloads balances and pushes only those that
 * differ from lastBalances, while requested loads and account updates return or push the full set.
 * Disconnect clears per-session state, unhooks the observer and saves it.
 */
using BinanceAPI.Models.Trading;
using StreamConnectionManager.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using 낙;

namespace 낗;

internal class SpotTradingVendor(StreamConnectionManagerConfig config) : BinanceTradingVendorBase(config)
{
    /// <summary>
    /// Fixed at three entries; BuildBalanceSymbols appends each to held asset ids to form pair
    /// symbols.
    /// </summary>
    private static readonly HashSet<string> quoteAssets;

    /// <summary>
    /// Set on the first LoadBalances that has a comparer and not cleared by Disconnect, so balance
    /// ranking happens once per instance.
    /// </summary>
    private bool balanceSymbolsRanked;

    private readonly HashSet<string> cancelledGroupIds = new HashSet<string>();

    /// <summary>
    /// Last balance pushed or returned per asset id; RefreshBalances compares against it to skip
    /// unchanged assets.
    /// </summary>
    private readonly Dictionary<string, MessageCryptoAssetBalances> lastBalances = new Dictionary<string, MessageCryptoAssetBalances>();

    public SymbolPriorityComparer? SymbolComparer { get; init; }

    static SpotTradingVendor()
    {
        quoteAssets = new HashSet<string>
            {
                a.co.낭남(),
                a.co.낒넍(),
                a.co.낒나()
            };
        // Runs once per process, before the first instance is created.
        if (!Directory.Exists(a.co.냶널()))
        {
            Directory.CreateDirectory(a.co.냶널());
        }
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        if (Context.UserActivityObserver != null)
        {
            Context.UserActivityObserver.Load();
            Context.UserActivityObserver.Changed += OnLastTradesSymbolsChanged;
            SymbolComparer?.SetPriority(0, Context.UserActivityObserver.LastTradesSymbols);
        }

        return base.Connect(parameters);
    }

    public override void Disconnect()
    {
        cancelledGroupIds.Clear();
        lastBalances.Clear();

        if (Context.UserActivityObserver != null)
        {
            Context.UserActivityObserver.Changed -= OnLastTradesSymbolsChanged;
            Context.UserActivityObserver.Save();
        }

        base.Disconnect();
    }

    public override void OnConnected(CancellationToken token)
    {
        base.OnConnected(token);
        // The repeat is started only after base.OnConnected has run.
        ActionRepeater.BeginRepeat(RefreshBalances, TimeSpan.FromSeconds(10));
    }

    public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
    {
        var res = LoadBalances(token);

        foreach (var r in res)
        {
            lastBalances[r.AssetId] = r;
        }

        return res;
    }

    private IList<MessageCryptoAssetBalances> LoadBalances(CancellationToken token)
    {
        var res = new List<MessageCryptoAssetBalances>();

        // Rates are refreshed before the balances are converted in the loop below.
        UpdateCrossRates(token);

        foreach (var balance in Context.Cache.AccountInfo.Balances)
        {
            var r = Factory.낿(balance);

            res.Add(r);
        }

        if (SymbolComparer != null && !balanceSymbolsRanked)
        {
            balanceSymbolsRanked = true;
            var balanceSymbols = BuildBalanceSymbols(res);
            SymbolComparer.SetPriority(1, balanceSymbols);
        }

        return res;
    }

    public override IList<MessageRule> GetRules(CancellationToken token)
    {
        var list = base.GetRules(token);

        list.Add(new MessageRule
        {
            Name = "Futures",
            Value = false,
        });
        list.Add(new MessageRule
        {
            Name = "Inverse",
            Value = false,
        });
        list.Add(new MessageRule
        {
            Name = "Margin",
            Value = false,
        });
        list.Add(new MessageRule
        {
            Name = "Spot",
            Value = true,
        });

        return list;
    }

    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters request)
    {
        // Cancels sharing a group id alternate: the first is forwarded and remembers the id, the
        // second returns success without calling the base and forgets it, so a third would be
        // forwarded again. A null or empty group id always goes to the base.
        if (!string.IsNullOrEmpty(request.Order.GroupId))
        {
            if (cancelledGroupIds.Contains(request.Order.GroupId))
            {
                cancelledGroupIds.Remove(request.Order.GroupId);

                return TradingOperationResult.CreateSuccess(request.RequestId);
            }

            cancelledGroupIds.Add(request.Order.GroupId);
        }

        return base.CancelOrder(request);
    }

    public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
    {
        // Ids 1 to 4 identify the reports; only trade and transaction history take a symbol, and
        // all four take From and To dates.
        return new List<MessageReportType>
        {
            new()
            {
                Id = 1,
                Name = "Trade History",
                Parameters = [
                    new SettingItemSymbol("Symbol"),
                    new SettingItemDateTime("From"),
                    new SettingItemDateTime("To"),
                ],
            },
            new()
            {
                Id = 2,
                Name = "Transaction History",
                Parameters = [
                    new SettingItemSymbol("Symbol"),
                    new SettingItemDateTime("From"),
                    new SettingItemDateTime("To"),
                ],
            },
            new()
            {
                Id = 3,
                Name = "Deposit History",
                Parameters = [
                    new SettingItemDateTime("From"),
                    new SettingItemDateTime("To"),
                ],
            },
            new()
            {
                Id = 4,
                Name = "Withdrawal History",
                Parameters = [
                    new SettingItemDateTime("From"),
                    new SettingItemDateTime("To"),
                ],
            }
        };
    }

    private protected override void OnAccountUpdate(BinanceAccountUpdate accountUpdate)
    {
        base.OnAccountUpdate(accountUpdate);

        // Goes through GetCryptoAssetBalances, so every balance is pushed and lastBalances is
        // refreshed, not only the changed ones.
        foreach (var cryptoAssetBalances in GetCryptoAssetBalances(Context.ConnectionCancellation))
        {
            PushMessage(cryptoAssetBalances);
        }
    }

    private void OnLastTradesSymbolsChanged()
    {
        SymbolComparer?.SetPriority(0, Context.UserActivityObserver.LastTradesSymbols);
    }

    private protected virtual void RefreshBalances(CancellationToken token)
    {
        foreach (var cryptoAssetBalances in LoadBalances(token))
        {
            // An asset is pushed when it is new or Equals reports a difference; an unchanged asset
            // is skipped on every tick.
            if (!lastBalances.TryGetValue(cryptoAssetBalances.AssetId, out var existingBalance) || !existingBalance.Equals(cryptoAssetBalances))
            {
                PushMessage(cryptoAssetBalances);
                lastBalances[cryptoAssetBalances.AssetId] = cryptoAssetBalances;
            }
        }
    }

    private static IEnumerable<string> BuildBalanceSymbols(List<MessageCryptoAssetBalances> balances)
    {
        // Example: holdings X worth 500 USD, Y worth 200 and Z worth 0 sort to X, Y and drop Z;
        // each quote asset Q then yields XQ, YQ, skipping an asset equal to Q, with the quote
        // groups in the set's enumeration order.
        var sorted = balances
            .Where(b => b.TotalInUSD > 0)
            .OrderByDescending(b => b.TotalInUSD)
            .ToList();

        foreach (var quote in quoteAssets)
        {
            foreach (var balance in sorted)
            {
                if (balance.AssetId == quote) { continue; }

                yield return balance.AssetId + quote;
            }
        }
    }
}
