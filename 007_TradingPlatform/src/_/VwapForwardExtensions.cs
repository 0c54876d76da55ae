/*
 * Keeps VwapArea objects for the latest VWAP ranges and closes their forward-extension lines once
 * a price bar crosses them. Recalculate rebuilds the areas on a background task from the cache's
 * last VWAP index per range. It can also scan the whole history to close crossed lines, then swaps
 * in the result unless it was superseded. Recalculated fires when the task ends. After that, items
 * the cache delivers to ProcessVwapItem or OnNewVwapItem either update an existing area or add a
 * new one while dropping the oldest tracked one. The two newest bars are then checked against the
 * open lines.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder;

namespace 너 {
    class VwapForwardExtensions : IDisposable {
        private readonly 난.VwapDataCache vwap;
        private readonly VwapRendererSettings settings;
        /// <summary>
        /// Range indexes of the areas in insertion order. Index 0 is the oldest, and
        /// ProcessVwapItem removes it when a new range arrives.
        /// </summary>
        private IList<int> rangeIndexes;
        private CancellationTokenSource cancellationTokenSource;
        private HistoricalData historicalData;
        private ISessionsContainer sessionsContainer;
        /// <summary>
        /// Invoked from the background task whenever Recalculate ends, whether it succeeded, was
        /// cancelled or failed.
        /// </summary>
        public Action Recalculated;
        public IDictionary<int, 난.VwapArea> Areas {
            get {
                return this.areas;
            }
            private set {
                this.areas = value;
            }
        }
        private IDictionary<int, 난.VwapArea> areas;

        public bool IsRecalculated {
            get {
                return this.isRecalculated;
            }

            private set {
                this.isRecalculated = value;
            }
        }
        private bool isRecalculated;

        /// <summary>
        /// Returns -1 when no range is tracked.
        /// </summary>
        public int FromRangeIndex {
            get {
                if (this.rangeIndexes == null || this.rangeIndexes.Count == 0) {
                    return -1;
                }

                return this.rangeIndexes[0];
            }
        }

        public int ToRangeIndex {
            get {
                if (this.rangeIndexes == null || this.rangeIndexes.Count == 0) {
                    return -1;
                }

                var l = this.rangeIndexes;
                return l[l.Count - 1];
            }
        }

        public VwapForwardExtensions(난.VwapDataCache vwap, VwapRendererSettings settings) {
            this.vwap = vwap;
            // OnNewVwapItem and ProcessVwapItem are handed to the cache here. Dispose hands the
            // same two delegates to two other cache methods.
            this.vwap.낭(this.OnNewVwapItem);
            this.vwap.낿(this.ProcessVwapItem);

            this.settings = settings;

            this.cancellationTokenSource = new CancellationTokenSource();
            this.Areas = new ConcurrentDictionary<int, 난.VwapArea>();
            this.rangeIndexes = new List<int>();

            this.IsRecalculated = false;
        }

        internal void Recalculate(HistoricalData historicalData, ISessionsContainer sessions) {
            // The old token is cancelled before the new one is read, so only the latest run can
            // swap its areas in. An older run sees its token cancelled and disposes what it built.
            this.CancelRecalculation();
            var tok = this.cancellationTokenSource.Token;
            Task.Factory.StartNew(() => {
                try {
                    this.IsRecalculated = false;
                    var lck = new ConcurrentDictionary<int, 난.VwapArea>();
                    var newIndexes = new List<int>();
                    var lastVwapIndexes = this.vwap.LastVwapByRangeIndex;

                    // Starts ForwardExtensions + 1 ranges before the end, clamped at 0. With 10
                    // ranges and ForwardExtensions 2, the loop starts at Max(0, 10 - 2 - 1) = 7
                    // and builds ranges 7, 8 and 9.
                    for (int rangeIndex = Math.Max(0, lastVwapIndexes.Count - this.settings.ForwardExtensions - 1); rangeIndex < lastVwapIndexes.Count; rangeIndex++) {
                        var historyIndex = lastVwapIndexes[rangeIndex];
                        난.VwapArea data;

                        if (!lck.TryGetValue(rangeIndex, out data)) {
                            // A range whose history entry is not a VWAP item is skipped and gets
                            // no area.
                            if (!(this.vwap.HistoricalData[historyIndex, SeekOriginHistory.Begin] is IVwapHistoryItem vwapItem)) {
                                continue;
                            }

                            lck[rangeIndex] = data = new 난.VwapArea();
                            data.SetVwap(vwapItem);
                            newIndexes.Add(rangeIndex);
                        }

                        // Deviation and MPD lines follow the settings as they are now. MPD always
                        // gets exactly one pair.
                        if (this.settings.ShowStandardDeviation) {
                            data.CreateDeviations(this.settings.EnabledDeviations);
                        }

                        if (this.settings.ShowPermissibleDeviation) {
                            data.CreateMpd(1, this.settings.MPDDeviationsValue);
                        }
                    }

                    // These are kept so ProcessVwapItem can test later bars against the lines.
                    this.historicalData = historicalData;
                    this.sessionsContainer = sessions;

                    if (this.settings.ExtendUntilIntersections) {
                        // This is a lazy query: each bar enumerates it again, so lines closed by
                        // earlier bars are left out.
                        var lines = lck.Values.SelectMany(i => i.Lines).Where(p => !p.IsClosed);

                        for (int i = 0; i < historicalData.Count; i++) {
                            var currentBar = historicalData[i, SeekOriginHistory.Begin];
                            // The entry at i + 1 from the beginning serves as previousBar, and it
                            // is null for the final entry.
                            var previousBar = i < historicalData.Count - 1 ? historicalData[i + 1, SeekOriginHistory.Begin] : null;

                            this.CloseIntersectedLines(currentBar, previousBar, lines);
                        }
                    }

                    // A superseded run disposes only its own areas and leaves the current ones in
                    // place.
                    if (tok.IsCancellationRequested) {
                        foreach (var i in lck.Values) {
                            i.Dispose();
                        }

                        return;
                    }

                    // Areas and rangeIndexes are replaced by the complete new set first. Only then
                    // are the old areas disposed and the old dictionary and index list cleared.
                    var trash = this.Areas;
                    var newAreas = this.rangeIndexes;

                    this.Areas = lck;
                    this.rangeIndexes = newIndexes;

                    foreach (var i in trash.Values) {
                        i.Dispose();
                    }

                    trash.Clear();
                    newAreas.Clear();
                } catch (Exception ex) {
                    Core.Instance.Loggers.Log(ex, 정적.Anomaly);
                } finally {
                    // Set in finally, so live updates in ProcessVwapItem resume and Recalculated
                    // fires after an error or a cancellation too.
                    this.IsRecalculated = true;
                    this.Recalculated?.Invoke();
                }
            }, tok);
        }

        internal void CancelRecalculation() {
            this.cancellationTokenSource?.Cancel();
            // The new source supplies the token for the next Recalculate.
            this.cancellationTokenSource = new CancellationTokenSource();
        }

        internal void ClearAreas() {
            // Tries keys 0 through Count - 1 and disposes any area found under them, then clears
            // the whole dictionary.
            for (int i = 0; i < this.Areas.Count; i++) {
                if (this.Areas.TryGetValue(i, out var area)) {
                    area.Dispose();
                }
            }

            this.Areas.Clear();
        }

        private void ProcessVwapItem(IVwapHistoryItem item) {
            // Live items are ignored until a recalculation has finished. They are also ignored
            // unless both VWAP and deviation forward extensions are shown.
            if (!this.IsRecalculated || !(this.settings.ShowVwapForwardExtension && this.settings.ShowDeviationsForwardExtensions)) {
                return;
            }

            // An unseen range index gets a new area built the same way as in Recalculate.
            if (!this.Areas.TryGetValue(item.RangeIndex, out var cache)) {
                this.Areas[item.RangeIndex] = cache = new 난.VwapArea();

                cache.SetVwap(item);

                if (this.settings.ShowStandardDeviation) {
                    cache.CreateDeviations(this.settings.EnabledDeviations);
                }

                if (this.settings.ShowPermissibleDeviation) {
                    cache.CreateMpd(1, this.settings.MPDDeviationsValue);
                }

                // Removes the oldest tracked range before adding the new one, so the number of
                // tracked ranges stays the same once it is above zero.
                if (this.rangeIndexes.Count > 0) {
                    var first = this.rangeIndexes[0];
                    this.Areas.Remove(first);
                    this.rangeIndexes.Remove(first);
                }

                this.rangeIndexes.Add(item.RangeIndex);
            } else {
                // A known range only moves its lines to the new item's prices and start ticks.
                cache.Update(item, this.settings.EnabledDeviations, this.settings.MPDDeviationsValue);
            }

            // Needs the history and sessions stored by Recalculate. Only the last bar and the one
            // before it are tested.
            if (this.historicalData != null && this.sessionsContainer != null && this.historicalData.Count > 0) {
                var lines = this.Areas.Values.SelectMany(i => i.Lines).Where(p => !p.IsClosed);

                this.CloseIntersectedLines(this.historicalData[0, SeekOriginHistory.End], this.historicalData[1, SeekOriginHistory.End], lines);
            }
        }

        private void OnNewVwapItem(IVwapHistoryItem item) {
            this.ProcessVwapItem(item);
        }

        internal void CloseIntersectedLines(IHistoryItem currentBar, IHistoryItem previousBar, IEnumerable<TimeInterval> lines) {
            // A bar outside the sessions closes nothing.
            if (this.sessionsContainer != null && !this.sessionsContainer.ContainsDate(currentBar.TicksLeft)) {
                return;
            }

            foreach (var line in lines) {
                // Only open lines that started before this bar are tested, so a line cannot be
                // closed by the bar it starts on.
                if (!line.IsClosed &&
                    line.StartTimeTicks < currentBar.TicksLeft) {

                    var high = currentBar[PriceType.High];
                    var low = currentBar[PriceType.Low];

                    // Uses the same close-to-close fallback as VwapAlerts.CheckAlerts when the bar
                    // has no usable high and low.
                    if (high.IsNanOrDefault() || low.IsNanOrDefault() || high == low) {
                        if (previousBar != null) {
                            var close = currentBar[PriceType.Close];
                            var previousClose = previousBar[PriceType.Close];

                            if (close >= previousClose) {
                                high = close;
                                low = previousClose;
                            } else {
                                high = previousClose;
                                low = close;
                            }
                        }
                    }

                    // EndTimeTicks moves to every bar tested, so an open line reaches the latest
                    // bar. A closed line ends at the first bar whose range contains its price.
                    line.IsClosed = high >= line.Price && low <= line.Price;
                    line.EndTimeTicks = currentBar.TicksLeft;
                }
            }
        }

        public void Dispose() {
            // Cancels any running recalculation before the delegates go back to the cache and the
            // areas are disposed.
            this.CancelRecalculation();

            if (this.vwap != null) {
                this.vwap.넌(this.OnNewVwapItem);
                this.vwap.낒(this.ProcessVwapItem);
            }

            this.ClearAreas();
        }
    }
}
