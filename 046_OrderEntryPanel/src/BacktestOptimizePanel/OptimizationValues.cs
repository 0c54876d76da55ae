/*
 * Keeps the list of parameter ranges to optimize, checks that the list can be processed, and
 * stores it as one settings group per item, named by the item's key and holding that item's own
 * settings.
 */
using SimulationEnvironmentControls.Models;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
namespace BacktestOptimizePanel
{
    internal sealed class OptimizationValues : IValidtaeParametrs, ICustomizable
    {
        public readonly List<OptimizationValueItem> Values;
        public OptimizationValues()
        {
            Values = new List<OptimizationValueItem>();
        }
        /// <summary>
        /// Checks run in order, and only the first failure is reported.
        /// </summary>
        public bool IsValidParameters(out string error)
        {
            if (!Values.Any())
            {
                error = "Optimization values: no any items";
                return false;
            }
            else if (Values.GroupBy(x => x.Key).Any(x => x.Count() > 1))
            {
                error = "Optimization values: items duplications";
                return false;
            }
            else if (Values.FirstOrDefault(x => (x.Max - x.Min) < x.Increment || x.Increment == 0) is OptimizationValueItem wrongValueItem)
            {
                error = "Optimization values: " + wrongValueItem.Key + " wrong range to process";
                return false;
            }
            else
            {
                error = null;
                return true;
            }
        }
        public IList<SettingItem> Settings
        {
            get
            {
                return Values.Select(item => new SettingItemGroup(item.Key, item.Settings)).ToList<SettingItem>();
            }
            // New items are appended without clearing the list, so assigning twice adds the items
            // twice; only groups whose value is a List of SettingItem are read.
            set
            {
                foreach (var item in value)
                {
                    if (item is SettingItemGroup settingGroup && settingGroup.Value is List<SettingItem> settings)
                    {
                        Values.Add(new OptimizationValueItem()
                        {
                            Settings = settings,
                        });
                    }
                }
            }
        }
    }
}
