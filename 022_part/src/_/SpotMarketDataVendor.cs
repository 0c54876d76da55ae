/*
 * Maps platform quote subscriptions onto named per-symbol streams, keeping the cache's
 * subscription registry, order books and last-trade storages in step. One extra per-symbol stream
 * is shared by all subscription types and lives while the symbol has any subscription. OnTicker
 * pushes a quote on each ticker only in _Refresh mode, which is the case where a Level1 subscribe
 * adds no stream.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using 낙;

namespace 낗;

internal class SpotMarketDataVendor(StreamConnectionManager.Models.StreamConnectionManagerConfig config) : MarketDataVendorBase(config)
{
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        List<string> streams = [];

        switch (parameters.SubscribeType)
        {
            // Level 1 gets its own stream only in _1S mode; otherwise its quotes come from
            // OnTicker.
            case SubscribeQuoteType.Level1:
                if (Context.Settings.Level1UpdateFrequency == Level1UpdateFrequency._1S) { streams.Add(a.co.냶냛()); }
                break;

            case SubscribeQuoteType.Level2:
                streams.Add(a.co.냶낧());
                StartOrderBook(parameters.SymbolId);
                break;

            case SubscribeQuoteType.AllLast:
                if (Context.Settings.RealtimeTradesSource == RealtimeTradesSource.낒냰낻)
                {
                    streams.Add(a.co.냶냲());
                }
                else
                {
                    streams.Add(a.co.냶넂());
                    Context.Cache.AddLastStorage(parameters.SymbolId);
                }
                break;

            default:
                return;
        }

        // Checked before AddSubscription, so the shared stream and the initial ticker snapshot
        // come only with the symbol's first subscription; a later Level2 after Level1 adds just
        // its own stream.
        if (!Context.Cache.Subscriptions.HasAnySubscription(parameters.SymbolId) && Context.Cache.TickerSource.TryGetData(out var tickers, parameters.CancellationToken))
        {
            streams.Add(a.co.냶냏());

            var ticker = tickers.FirstOrDefault(t => t.Symbol == parameters.SymbolId);

            if (ticker != null) { PushMessage(Factory.낿(ticker, true)); }
        }

        Context.Cache.Subscriptions.AddSubscription(parameters.SubscribeType, parameters.SymbolId);

        // Can be empty, e.g. Level1 in _Refresh mode on a symbol that is already subscribed.
        if (streams.Any())
        {
            SubscribeSymbolStreams(parameters.SymbolId, [.. streams]);
        }
    }

    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        List<string> streams = [];

        switch (parameters.SubscribeType)
        {
            case SubscribeQuoteType.Level1:
                if (Context.Settings.Level1UpdateFrequency == Level1UpdateFrequency._1S) { streams.Add(a.co.냶냛()); }
                break;

            case SubscribeQuoteType.Level2:
                streams.Add(a.co.냶낧());
                StopOrderBook(parameters.SymbolId);
                break;

            case SubscribeQuoteType.AllLast:
                if (Context.Settings.RealtimeTradesSource == RealtimeTradesSource.낒냰낻)
                {
                    streams.Add(a.co.냶냲());
                }
                else
                {
                    streams.Add(a.co.냶넂());
                    Context.Cache.LastStorages.TryRemove(parameters.SymbolId, out _);
                }
                break;

            default:
                return;
        }

        // Removal comes first so the check below sees whether this was the symbol's last
        // subscription, and only then drops the shared stream.
        Context.Cache.Subscriptions.RemoveSubscription(parameters.SubscribeType, parameters.SymbolId);

        if (!Context.Cache.Subscriptions.HasAnySubscription(parameters.SymbolId)) { streams.Add(a.co.냶냏()); }

        if (streams.Any())
        {
            UnsubscribeSymbolStreams(parameters.SymbolId, [.. streams]);
        }
    }

    private protected override void OnTicker(BinanceAPI.Models.MarketData.BinanceTicker ticker)
    {
        base.OnTicker(ticker);

        if (Context.Settings.Level1UpdateFrequency == Level1UpdateFrequency._Refresh)
        {
            var quote = Factory.낿(ticker);

            PushMessage(quote);
        }
    }
}
