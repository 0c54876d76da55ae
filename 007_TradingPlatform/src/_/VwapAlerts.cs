/*
 * Plays an alert sound when the newest bar's price range reaches the VWAP value or an upper or
 * lower deviation band. CheckAlerts reads the last bar of the price history and the last item of
 * the VWAP cache. If the bar has no usable high and low, it falls back to a close-to-close range.
 * It then passes each enabled level to TryPlayAlert. TryPlayAlert keeps the keys that have fired
 * in a set under a lock, so each key sounds at most once until Reset empties the set.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder;

namespace 너 {
    class VwapAlerts {
        private readonly 난.VwapDataCache vwap;
        private readonly VwapRendererSettings settings;
        /// <summary>
        /// Keys of alerts that have already sounded. A key stays here until Reset, which stops the
        /// same level from sounding again on every later bar that touches it.
        /// </summary>
        private HashSet<string> triggeredAlerts;
        private readonly object syncRoot;

        public VwapAlerts(난.VwapDataCache vwap, VwapRendererSettings settings) {
            this.vwap = vwap;
            this.settings = settings;

            this.triggeredAlerts = new HashSet<string>();
            this.syncRoot = new object();
        }

        internal void CheckAlerts(HistoricalData historicalData, ISessionsContainer sessions) {
            // Nothing is checked unless the VWAP alert or at least one deviation alert is switched
            // on.
            if (this.settings.EnabledAlert || this.settings.EnabledDeviations.Any(x => x.EnabledAlert)) {
                var currentBar = historicalData[0, SeekOriginHistory.End];
                var previousBar = historicalData.Count >= 1 ? historicalData[1, SeekOriginHistory.End] : null;
                // Bars whose time falls outside the given sessions raise no alerts. A null
                // sessions container lets every bar through.
                if (sessions != null && !sessions.ContainsDate(currentBar.TicksLeft)) {
                    return;
                }

                var high = currentBar[PriceType.High];
                var low = currentBar[PriceType.Low];

                // When high or low is NaN or default, or both are equal (a one-price bar at 100),
                // the range is rebuilt from the two closes. For example, a previous close of 99.5
                // and a close of 100 give low 99.5 and high 100, so a level crossed between the
                // two bars still counts.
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

                var vwapItem = this.vwap.HistoricalData[0, SeekOriginHistory.End] as IVwapHistoryItem;

                if (vwapItem != null) {
                    if (this.settings.EnabledAlert) {
                        this.TryPlayAlert(정적.Vwap, vwapItem.Value, high, low, this.settings.AlertSoundPath);
                    }

                    foreach (var deviation in this.settings.EnabledDeviations) {
                        if (deviation.EnabledAlert) {
                            var value = deviation.낿(vwapItem);
                            // The upper and lower band prices both come from 난낣.낿 with the same
                            // VWAP item, called with the deviation value and with its negation.
                            var upper = 난.난낣.낿(vwapItem, value);
                            var lower = 난.난낣.낿(vwapItem, -value);

                            // Each deviation uses two keys: its Id for the upper band and the Id
                            // with a prefix for the lower band. This lets each band fire once on
                            // its own.
                            var deviationId = deviation.Id.ToString();

                            this.TryPlayAlert(deviationId, upper, high, low, deviation.AlertSoundPath);
                            this.TryPlayAlert(정적.VwapDeviation + deviationId, lower, high, low, deviation.AlertSoundPath);
                        }
                    }
                }
            }
        }

        internal void TryPlayAlert(string alertKey, double price, double high, double low, string soundPath) {
            lock (this.syncRoot) {
                // The range test runs first, so a key is only recorded once the price lies inside
                // [low, high]. Add then returns false for a key already present, so the sound
                // plays only the first time.
                if (high >= price && low <= price && this.triggeredAlerts.Add(alertKey)) {
                    // A relative sound path is resolved against the sounds folder. A rooted path
                    // is used as it is.
                    Application.Instance.SendCommand(new ApplicationCommandPlaySound() { SoundPath = !System.IO.Path.IsPathRooted(soundPath) ? System.IO.Path.Combine(FilesHelper.SoundsFolder, soundPath) : soundPath });
                }
            }
        }

        /// <summary>
        /// Empties the fired keys so every alert can sound again.
        /// </summary>
        internal void Reset() {
            lock (this.syncRoot) {
                this.triggeredAlerts.Clear();
            }
        }
    }
}
