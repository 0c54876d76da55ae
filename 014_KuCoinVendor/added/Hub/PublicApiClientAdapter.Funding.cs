namespace KuCoinVendor.Hub
{
    using System;
    using System.Collections.Concurrent;
    using System.Threading;
    using global::KuCoinVendor.Api;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using 냬;

    /// <summary>
    /// Funding of the perpetual contracts with a quote subscription: the part's FundingInfoPoller reads all contracts
    /// every 10 s and hands on a contract whose next funding time moved; its FundingTimeWatcher reads a contract again
    /// (/api/v1/contracts/{symbol}) once its funding time has passed. Each contract's DerivativeFundingRate takes the
    /// change, and a change goes to the core as a day bar with the funding rate and the next funding time.
    /// </summary>
    internal partial class PublicApiClientAdapter
    {
        private readonly ConcurrentDictionary<string, FundingSubscription> funding = new();
        private FundingInfoPoller fundingPoller;
        private FundingTimeWatcher fundingWatcher;

        private void WatchFunding(SubscribeQuotesParameters p)
        {
            if (p.SubscribeType != SubscribeQuoteType.Level1 || !this.Contracts.TryGetValue(p.SymbolId, out var c)
                || c is not 납.FundingContract { SymbolType: KuCoinSymbolType.Perpetual, nextFundingRateDateTime: long next } contract)
                return;
            lock (this.funding)
            {
                this.fundingPoller ??= new FundingInfoPoller(t => this.DerivativeRest.Get<납.FundingContract[]>("/api/v1/contracts/active", t, out _), this.OnFunding);
                this.fundingWatcher ??= new FundingTimeWatcher((s, t) => this.DerivativeRest.Get<납.ContractFunding>("/api/v1/contracts/" + s, t, out _), this.OnFunding);
                var item = this.funding[p.SymbolId] = new FundingSubscription(contract);
                this.fundingPoller.Add(item);
                this.fundingWatcher.Add(next, item);
                this.PushFunding(item);
            }
        }

        private void UnwatchFunding(SubscribeQuotesParameters p)
        {
            if (p.SubscribeType != SubscribeQuoteType.Level1 || !this.funding.TryRemove(p.SymbolId, out var item))
                return;
            lock (this.funding)
            {
                this.fundingPoller?.Remove(p.SymbolId);
                if (item.FundingInfo.NextFundingTime is DateTime time)
                    this.fundingWatcher?.Remove(time.ToUnixMilliseconds(), p.SymbolId);
            }
        }

        private void OnFunding(FundingSubscription item, IFundingRecord info)
        {
            if (this.funding.TryGetValue(item.FundingSymbol.SymbolId, out var known) && known == item && item.FundingInfo.Update(info))
                this.PushFunding(item);
        }

        private void PushFunding(FundingSubscription item) => this.PushMessage(new DayBar(item.FundingSymbol.SymbolId, Core.Instance.TimeUtils.DateTimeUtcNow)
        {
            FundingRate = item.FundingInfo.FundingRate ?? double.NaN,
            FundingTime = item.FundingInfo.NextFundingTime ?? default
        });

        private void StopFunding()
        {
            lock (this.funding)
            {
                this.fundingPoller?.Dispose();
                this.fundingWatcher?.Dispose();
                this.fundingPoller = null;
                this.fundingWatcher = null;
                this.funding.Clear();
            }
        }
    }
}
