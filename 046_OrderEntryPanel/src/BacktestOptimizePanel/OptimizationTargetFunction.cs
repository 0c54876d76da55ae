/*
 * Builds the optimization target from metrics a strategy publishes. UpdateAvailableTargets creates
 * a temporary strategy and collects its counter instruments as named calculators. CalculateTarget
 * sums each target item's weight times its calculator's value: weight 2 with value 5 plus weight
 * -1 with value 3 gives 7. Settings stores only the target items, not the discovered calculators.
 */
namespace BacktestOptimizePanel
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Metrics;
    using System.Linq;
    using SimulationEnvironmentControls.Models;
    using TradingPlatform.BusinessLayer;

    internal sealed class OptimizationTargetFunction : IValidtaeParametrs, ICustomizable
    {
        /// <summary>
        /// Weighted terms of the target; validation rejects duplicate keys and a list whose weights
        /// are all zero.
        /// </summary>
        public readonly List<OptimizationTargetItem> TargetItems;

        /// <summary>
        /// Null until UpdateAvailableTargets runs, and keyed by instrument name.
        /// </summary>
        public IDictionary<string, OptimizationTargetValueCalculatorBase> AvailableTargets { get; private set; }

        public event Action AvailableTargetsUpdated;

        public OptimizationTargetFunction()
        {
            this.TargetItems = new List<OptimizationTargetItem>();
        }

        public void UpdateAvailableTargets(StrategyInfo strategyInfo)
        {
            var measures = new List<Instrument>();

            // MeterListener.Start reports already published instruments and keeps reporting new
            // ones until disposal, so every instrument created while it listens lands in measures.
            var meterListener = new MeterListener()
            {
                InstrumentPublished = (instrument, meterListener) =>
                {
                    measures.Add(instrument);
                }
            };

            using (meterListener)
            {
                meterListener.Start();

                // fill measures
                var strategy = Core.Instance.Strategies.CreateStrategy(strategyInfo);
                Core.Instance.Strategies.DeleteStrategy(strategy);


                // all supported types
                var supportedTypes = new Type[]
                {
                    typeof(Counter<byte>),
                    typeof(Counter<short>),
                    typeof(Counter<ushort>),
                    typeof(Counter<int>),
                    typeof(Counter<uint>),
                    typeof(Counter<long>),
                    typeof(Counter<ulong>),
                    typeof(Counter<double>),
                    typeof(Counter<decimal>),

                    typeof(ObservableCounter<byte>),
                    typeof(ObservableCounter<short>),
                    typeof(ObservableCounter<ushort>),
                    typeof(ObservableCounter<int>),
                    typeof(ObservableCounter<uint>),
                    typeof(ObservableCounter<long>),
                    typeof(ObservableCounter<ulong>),
                    typeof(ObservableCounter<double>),
                    typeof(ObservableCounter<decimal>),

                    typeof(UpDownCounter<byte>),
                    typeof(UpDownCounter<short>),
                    typeof(UpDownCounter<ushort>),
                    typeof(UpDownCounter<int>),
                    typeof(UpDownCounter<uint>),
                    typeof(UpDownCounter<long>),
                    typeof(UpDownCounter<ulong>),
                    typeof(UpDownCounter<double>),
                    typeof(UpDownCounter<decimal>),

                    typeof(ObservableUpDownCounter<byte>),
                    typeof(ObservableUpDownCounter<short>),
                    typeof(ObservableUpDownCounter<ushort>),
                    typeof(ObservableUpDownCounter<int>),
                    typeof(ObservableUpDownCounter<uint>),
                    typeof(ObservableUpDownCounter<long>),
                    typeof(ObservableUpDownCounter<ulong>),
                    typeof(ObservableUpDownCounter<double>),
                    typeof(ObservableUpDownCounter<decimal>),
                };

                var availableTargets = new Dictionary<string, OptimizationTargetValueCalculatorBase>();

                foreach (var instrument in measures)
                {
                    // Keeps only instruments on this temporary strategy's own meter whose exact
                    // runtime type is listed, so histograms, gauges and other counter element
                    // types are dropped.
                    if (instrument.Meter.Name != $"Strategy.{strategy.Key}.{strategy.Id}" || !supportedTypes.Contains(instrument.GetType()))
                    {
                        continue;
                    }

                    // A repeated instrument name overwrites the earlier entry; the label falls
                    // back to the name when there is no description.
                    availableTargets[instrument.Name] = new OptimizationTargetValueMetric(instrument.Description ?? instrument.Name);
                }

                this.AvailableTargets = availableTargets;
                this.AvailableTargetsUpdated?.Invoke();
            }
        }

        public double CalculateTarget(BacktestResult backtestResult)
        {
            // Every item's Key must exist in AvailableTargets, otherwise the dictionary indexer
            // throws.
            return this.TargetItems.Sum(x => x.Weight * this.AvailableTargets[x.Key].CalculateValue(backtestResult));
        }

        public bool IsValidParameters(out string error)
        {
            // Items with weight zero count as absent, so a list whose weights are all zero is
            // rejected.
            if (!this.TargetItems.Any(x => x.Weight != 0))
            {
                error = "Target function: no any items";
                return false;
            }

            // Duplicate keys are rejected even when one of them has weight zero.
            if (this.TargetItems.GroupBy(x => x.Key).Any(x => x.Count() > 1))
            {
                error = "Target function: items duplications";
                return false;
            }

            error = null;
            return true;
        }

        public IList<SettingItem> Settings
        {
            get
            {
                // One group per item, named by its key and holding its Key and Weight entries.
                return this.TargetItems.Select(item => new SettingItemGroup(item.Key, item.Settings)).ToList<SettingItem>();
            }

            set
            {
                // Loaded items are appended to TargetItems, and only groups whose value is a
                // List<SettingItem> are taken.
                foreach (var settingItem in value)
                {
                    if (settingItem is SettingItemGroup group)
                    {
                        if (group.Value is List<SettingItem> list)
                        {
                            this.TargetItems.Add(new OptimizationTargetItem()
                            {
                                Settings = list
                            });
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// One weighted term of the target function, keyed by an AvailableTargets name.
    /// </summary>
    internal sealed class OptimizationTargetItem : ICustomizable
    {
        public string Key { get; set; }
        public double Weight { get; set; }

        public OptimizationTargetItem()
        {
            // Weight defaults to 1, so a new item counts fully.
            this.Weight = 1;
        }

        public IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>
                {
                    new SettingItemString(nameof(Key), this.Key),
                    new SettingItemDouble(nameof(Weight), this.Weight),
                };
            }

            set
            {
                // Missing or differently typed entries leave the current Key or Weight unchanged.
                if (value.GetItemByName(nameof(Key)) is SettingItemString keySetting)
                {
                    this.Key = (string)keySetting.Value;
                }

                if (value.GetItemByName(nameof(Weight)) is SettingItemDouble weightSetting)
                {
                    this.Weight = (double)weightSetting.Value;
                }
            }
        }
    }
}
