using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

namespace WatchlistPanel
{
    /// <summary>
    /// Loads history and runs indicators in the background, with a limited number of worker
    /// threads.
    /// </summary>
    internal class IndicatorItemsBufferProcessor : BufferedProcessor<IndicatorCalculationCacheItem>
    {
        private const int MAX_ATTEMPT_COUNT = 10;

        private readonly TimeSpan maxHistoryLoadingDuration;

        private readonly PendingProcessesCollection pendingProcesses = new PendingProcessesCollection();

        public IndicatorItemsBufferProcessor()
        {
            if (Application.Instance.BrandingInformation?.ApplicationName == "LorleBex" || Application.Instance.BrandingInformation?.ApplicationName == "Mitano.in")
                this.ProcessTreadsCount = 5;
            else
                this.ProcessTreadsCount = Math.Max(1, Environment.ProcessorCount / 2); // System must have some free processor resources for other syste/user actions

            this.maxHistoryLoadingDuration = TimeSpan.FromDays(36500); // ca 100 years
        }

        public bool IsLoading => this.pendingProcesses.IsLoading;

        public PendingCacheItemProcess[] AllProcesses => this.pendingProcesses.Items;

        public override void Push(IndicatorCalculationCacheItem subject)
        {
            if (subject == null)
                return;

            // Cancels any earlier pending load for the same item, so only the most recent request
            // applies its result.
            this.AbortPreviousProcess(subject);
            subject.Clear();

            var process = new PendingCacheItemProcess { IsCanceled = false, Process = subject };
            this.pendingProcesses.Add(process);

            base.Push(subject);
        }

        protected override void Process(IndicatorCalculationCacheItem subject)
        {
            var indicator = subject?.Indicator as IWatchlistIndicator;

            if (indicator == null)
                return;

            // If there is no pending record, the item was aborted or cleared after being queued,
            // so it is skipped.
            PendingCacheItemProcess process = GetProcess(subject);
            if (process == null)
                return;

            try
            {
                subject.ProcessStatus = IndicatorCalculationCacheItemStatus.StartLoading;

                if (subject.Symbol.Connection == null)
                {
                    subject.ProcessStatus = IndicatorCalculationCacheItemStatus.Canceled;
                    process.IsCanceled = true;
                    return;
                }

                if (!IsIndicatorAllowedByLicense(subject.Symbol))
                {
                    subject.ProcessStatus = IndicatorCalculationCacheItemStatus.NotAllowedByLicense;
                    process.IsCanceled = true;
                    return;
                }

                // The request size defaults to twice the minimum bar depth. For range indicators
                // on time periods it becomes the range divided by the period, so 1 day at 1 minute
                // gives 1440 bars.
                int triesCount = indicator.MinHistoryDepths * 2;

                if (indicator is IRangeWatchlistIndicator rangeIndicator && subject.TimeAggregation.BasePeriod != BasePeriod.Tick)
                    triesCount = (int)(rangeIndicator.MinHistoryRange.Ticks / subject.TimeAggregation.Ticks);

                var loader = subject.Symbol.GetHistory(subject.TimeAggregation, subject.Symbol.HistoryType, triesCount);

                // The item may have been re-pushed or aborted while GetHistory was blocking, and
                // in that case the loaded data is dropped.
                if (!process.IsCanceled)
                {
                    // Receiving no more bars than requested is treated as still waiting for bars.
                    subject.ProcessStatus = loader.Count <= triesCount ? IndicatorCalculationCacheItemStatus.WaitingForBars : IndicatorCalculationCacheItemStatus.Complited;
                    subject.SetHistoricalData(loader);

#if AREA_VOLUME_ANALYSIS
                    if (subject.Indicator is IVolumeAnalysisIndicator volIndicator)
                    {
                        var volAnalysis = subject.Indicator.HistoricalData.CalculateVolumeProfile(new VolumeAnalysisCalculationParameters
                        {
                            DeltaCalculationType = subject.Indicator.Symbol.GetDeltaCalculationTypeForVolumeAnalysis(),
                            CalculatePriceLevels = volIndicator.IsRequirePriceLevelsCalculation
                        });

                        // Blocks this worker thread until the volume profile is ready, so the
                        // indicator only sees complete data.
                        while (volAnalysis.State != VolumeAnalysisCalculationState.Completed)
                            System.Threading.Thread.Sleep(1000);

                        volIndicator.VolumeAnalysisData_Loaded();
                    }
#endif
                }
            }
            catch (Exception ex)
            {
                // Failures leave the item waiting for bars rather than canceled, and the pending
                // record is always removed in finally.
                subject.ProcessStatus = IndicatorCalculationCacheItemStatus.WaitingForBars;
                Core.Instance.Loggers.Log(ex);
            }
            finally { this.pendingProcesses.Remove(process); }
        }

        private PendingCacheItemProcess GetProcess(IndicatorCalculationCacheItem subject) => this.pendingProcesses.Items.FirstOrDefault(p => p != null && p.Process.Equals(subject));

        internal void AbortPreviousProcess(IndicatorCalculationCacheItem indicatorCalculationCacheItem)
        {
            foreach (var p in this.pendingProcesses.Items.Where(p => p != null && p.Process.Equals(indicatorCalculationCacheItem)))
            {
                p.IsCanceled = true;
                this.pendingProcesses.Remove(p);
            }
        }

        internal void ClearAll() => this.pendingProcesses.Clear();

        internal static bool IsIndicatorAllowedByLicense(Symbol symbol)
        {
            // A symbol-level rule for either package is enough; otherwise any one of the listed
            // user licences allows it.
            if (Core.Instance.RulesManager.IsAllowedBySymbol(symbol, "ALLINONE_PACKAGE") ||
                Core.Instance.RulesManager.IsAllowedBySymbol(symbol, "PREMIUM_PACKAGE"))
                return true;

            var userLicences = Core.Instance.Licences.GetLicenceRuleItem("PREMIUM_PACKAGE") ??
                Core.Instance.Licences.GetLicenceRuleItem("CRYPTO_PACKAGE") ??
                Core.Instance.Licences.GetLicenceRuleItem("MULTI_ASSET_PACKAGE") ??
                Core.Instance.Licences.GetLicenceRuleItem("BASIC_PACKAGE") ??
                Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE");

            return userLicences != null;
        }
    }
}
