/*
 * Holds the chosen optimization algorithm and how many backtests may run at once, and round-trips
 * both through a flat setting list. A new instance defaults to parallelism 3 and the first entry
 * of AllAvailableAlgorithms.
 */
namespace BacktestOptimizePanel
{
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;

    /// <summary>
    /// Settings for performing optimization
    /// </summary>
    internal sealed class OptimizationSettings : ICustomizable
    {
        /// <summary>
        /// Names of the setting entries used by the Settings property; parallelism uses the
        /// property's own name.
        /// </summary>
        private const string SETTINGS_NAME_ALGORITHM_NAME = "AlgorithmName";
        private const string SETTINGS_NAME_ALGORITHM_SETTINGS = "AlgorithmSettings";

        public OptimizationAlgorithmMetadata CurrentOptimizationAlgorithm { get; set; }

        /// <summary>
        /// OptimizationManager uses this as its semaphore's initial count, so it caps concurrently
        /// running backtests.
        /// </summary>
        public int DegreeOfParallelism { get; set; }

        /// <summary>
        /// Saved as the algorithm name, the parallelism and the algorithm's own settings group. On
        /// load the name must come before the group: the group is written into whichever algorithm
        /// the name selected, and an unknown name keeps the current algorithm.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>
                {
                    new SettingItemString(SETTINGS_NAME_ALGORITHM_NAME, this.CurrentOptimizationAlgorithm.Name),
                    new SettingItemInteger(
                        name: nameof(this.DegreeOfParallelism),
                        this.DegreeOfParallelism),
                    new SettingItemGroup(name: SETTINGS_NAME_ALGORITHM_SETTINGS, this.CurrentOptimizationAlgorithm.Settings),
                };
            }

            set
            {
                foreach (var setting in value)
                {
                    switch (setting.Name)
                    {
                        case nameof(this.DegreeOfParallelism):
                            // Unboxing cast: the stored value must be an int.
                            this.DegreeOfParallelism = (int)setting.Value;
                            break;
                        case SETTINGS_NAME_ALGORITHM_NAME:
                            var name = (string)setting.Value;
                            this.CurrentOptimizationAlgorithm = AllAvailableAlgorithms.FirstOrDefault(x => x.Name == name) ?? this.CurrentOptimizationAlgorithm;
                            break;
                        case SETTINGS_NAME_ALGORITHM_SETTINGS:
                            // The stored group value must be a setting list and is handed to the
                            // currently selected algorithm.
                            this.CurrentOptimizationAlgorithm.Settings = (IList<SettingItem>)setting.Value;
                            break;
                    }
                }
            }
        }

        public OptimizationSettings()
        {
            this.DegreeOfParallelism = 3;
            this.CurrentOptimizationAlgorithm = AllAvailableAlgorithms.FirstOrDefault();
        }

        /// <summary>
        /// Each access builds new metadata instances, so a selection made in the setter is never
        /// shared with another settings object. The order decides the default algorithm.
        /// </summary>
        public static IEnumerable<OptimizationAlgorithmMetadata> AllAvailableAlgorithms
        {
            get
            {
                return new OptimizationAlgorithmMetadata[]
                {
                    new BruteforceOptimizationAlgorithmMetadata(),
                    new MonteCarloOptimizationAlgorithmMetadata(),
                    new LasVegasOptimizationAlgorithmMetadata(),
                    new ParticleSwarmOptimizationAlgorithmMetadata(),
                };
            }
        }
    }
}
