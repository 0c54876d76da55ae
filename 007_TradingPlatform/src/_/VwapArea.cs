/*
 * Holds the forward-extension lines of one VWAP range: a line at the VWAP value, an upper and
 * lower line per deviation, and upper and lower MPD lines. SetVwap or Update must run before
 * CreateDeviations and CreateMpd, because both read the stored VWAP item for their prices and
 * start ticks. Update moves the existing lines to a new VWAP item without recreating them. Lines
 * yields the lines in a fixed order so a caller can test them against bars.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions;

namespace 난 {
    class VwapArea : System.IDisposable {
        /// <summary>
        /// The last item passed to SetVwap or Update. CreateDeviations and CreateMpd take their
        /// prices and start ticks from it, so they fail if neither has run.
        /// </summary>
        private IVwapHistoryItem vwapItem;
        public TimeInterval VwapLine {
            get {
                return this.vwapLine;
            }
            private set {
                this.vwapLine = value;
            }
        }
        private TimeInterval vwapLine;
        /// <summary>
        /// Holds one upper interval per deviation. Each keeps its lower counterpart in
        /// LinkedInterval, and the lower intervals are not stored in this list.
        /// </summary>
        public IList<IndicatorInterval> Deviations;

        public IList<TimeInterval> UpMpd {
            get {
                return this.upMpd;
            }
            set {
                this.upMpd = value;
            }
        }
        private IList<TimeInterval> upMpd;

        public IList<TimeInterval> DownMpd {
            get {
                return this.downMpd;
            }
            set {
                this.downMpd = value;
            }
        }
        private IList<TimeInterval> downMpd;

        /// <summary>
        /// Yields the VWAP line, then each upper deviation interval, then the up MPD lines, then
        /// the down MPD lines. Lower deviation lines, which are reachable only through
        /// LinkedInterval, are not yielded.
        /// </summary>
        public System.Collections.Generic.IEnumerable<TimeInterval> Lines {
            get {
                if (this.VwapLine != null) {
                    yield return this.VwapLine;
                }

                if (this.Deviations != null) {
                    foreach (var l in this.Deviations) {
                        yield return l;
                    }
                }

                if (this.UpMpd != null && this.UpMpd.Count > 0) {
                    foreach (var l in this.UpMpd) {
                        yield return l;
                    }
                }

                if (this.DownMpd != null && this.DownMpd.Count > 0) {
                    foreach (var l in this.DownMpd) {
                        yield return l;
                    }
                }
            }
        }

        public void SetVwap(IVwapHistoryItem item) {
            this.UpdateVwapLine(item);
        }

        public void CreateDeviations(List<냣.Deviation> deviations) {
            var list = new List<IndicatorInterval>();
            // These carry the previous deviation's upper and lower intervals into the next pass of
            // the loop.
            IndicatorInterval line = null;
            TimeInterval down = null;

            foreach (var i in deviations) {
                // The first upper interval gets null links and IsLimited false. Each later one
                // points FirstInterval at the previous upper and LastInterval at the previous
                // lower, with IsLimited true. With deviations A then B, B's upper interval refers
                // to A's upper and A's lower.
                var lineUp = new IndicatorInterval(i.Id) {
                    Price = 난낣.낿(this.vwapItem, i.낿(this.vwapItem)),
                    StartTimeTicks = this.vwapItem.TicksLeft,
                    Type = 난낭.DeviationForwardExtension,
                    FirstInterval = line,
                    LastInterval = down,
                    IsLimited = line != null
                };

                var nlineDown = new TimeInterval() {
                    Price = 난낣.낿(this.vwapItem, -i.낿(this.vwapItem)),
                    StartTimeTicks = this.vwapItem.TicksLeft,
                    Type = 난낭.DeviationForwardExtension
                };

                lineUp.LinkedInterval = nlineDown;
                list.Add(lineUp);

                line = lineUp;
                down = nlineDown;
            }

            // Replaces any earlier list, so a second call rebuilds every deviation line from the
            // stored item.
            this.Deviations = list;
        }

        /// <summary>
        /// Builds count pairs of lines. Pair i passes i + 1 to 난낣.낿, with the positive
        /// deviationValue for up and the negated value for down; with count 1 the only pair passes
        /// 1.
        /// </summary>
        public void CreateMpd(int count, double deviationValue) {
            var upList = new List<TimeInterval>();
            var downList = new List<TimeInterval>();

            for (int i = 0; i < count; i++) {
                upList.Add(new TimeInterval() {
                    Price = 난낣.낿(this.vwapItem, deviationValue, i + 1),
                    StartTimeTicks = this.vwapItem.TicksLeft,
                    Type = 난낭.MpdForwardExtension
                });

                downList.Add(new TimeInterval() {
                    Price = 난낣.낿(this.vwapItem, -deviationValue, i + 1),
                    StartTimeTicks = this.vwapItem.TicksLeft,
                    Type = 난낭.MpdForwardExtension
                });
            }

            this.UpMpd = upList;
            this.DownMpd = downList;
        }

        /// <summary>
        /// The deviations must match those given to CreateDeviations. First throws if an Id has no
        /// interval with that RangeIndex. Lines are only repriced and restarted here, and their
        /// count never changes.
        /// </summary>
        internal void Update(IVwapHistoryItem item, List<냣.Deviation> deviations, double mpdValue) {
            this.UpdateVwapLine(item);

            if (this.Deviations != null) {
                foreach (var i in deviations) {
                    var entity = this.Deviations.First(p => p.RangeIndex == i.Id);
                    entity.Price = 난낣.낿(item, i.낿(item));
                    entity.StartTimeTicks = item.TicksLeft;

                    var downEntity = entity.LinkedInterval;
                    if (downEntity != null) {
                        downEntity.Price = 난낣.낿(item, -i.낿(item));
                        downEntity.StartTimeTicks = item.TicksLeft;
                    }
                }
            }

            if (this.UpMpd != null &&
                this.DownMpd != null) {
                // Indexes DownMpd with UpMpd's count, which relies on CreateMpd filling both lists
                // to the same length.
                for (int i = 0, count = this.UpMpd.Count; i < count; i++) {
                    var entity = this.UpMpd[i];
                    entity.Price = 난낣.낿(item, mpdValue, i + 1);
                    entity.StartTimeTicks = item.TicksLeft;

                    var downEntity = this.DownMpd[i];
                    downEntity.Price = 난낣.낿(item, -mpdValue, i + 1);
                    downEntity.StartTimeTicks = item.TicksLeft;
                }
            }
        }

        private void UpdateVwapLine(IVwapHistoryItem item) {
            this.vwapItem = item;

            // The VWAP line is created once and then reused, so the same object is moved on every
            // later item.
            if (this.VwapLine == null) {
                this.VwapLine = new TimeInterval() {
                    Type = 난낭.VwapForwardExtension
                };
            }

            this.VwapLine.Price = item.Value;
            this.VwapLine.StartTimeTicks = item.TicksLeft;
        }

        /// <summary>
        /// The VWAP line is dropped and the other lists are emptied in place, so Lines yields
        /// nothing afterwards.
        /// </summary>
        public void Dispose() {
            this.vwapItem = null;

            this.VwapLine = null;
            this.Deviations?.Clear();
            this.UpMpd?.Clear();
            this.DownMpd?.Clear();
        }
    }
}
