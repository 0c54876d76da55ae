/*
 * Holds one parameter's key and its numeric range (minimum, maximum and step), and moves those
 * four values to and from a list of setting items named "Key", "Min", "Max" and "Increment".
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
namespace BacktestOptimizePanel
{
    public sealed class OptimizationValueItem : ICustomizable
    {
        public string Key { get; set; }
        public double Min { get; set; }
        public double Max { get; set; }
        public double Increment { get; set; }
        public IList<TradingPlatform.BusinessLayer.SettingItem> Settings
        {
            // Builds a new list on every read, so changing the returned items doesn't change this
            // object until the list is assigned back through the setter.
            get
            {
                return new List<TradingPlatform.BusinessLayer.SettingItem>()
                {
                new SettingItemString("Key", Key),
                new SettingItemDouble("Min", Min),
                new SettingItemDouble("Max", Max),
                new SettingItemDouble("Increment", Increment),
            };
            }
            // Each field is updated only when an item with that name and the expected setting type
            // is present; any other field keeps its current value.
            set
            {
                if (value.GetItemByName("Key") is SettingItemString keyItem)
                {
                    Key = (string)keyItem.Value;
                }
                if (value.GetItemByName("Min") is SettingItemDouble minItem)
                {
                    Min = (double)minItem.Value;
                }
                if (value.GetItemByName("Max") is SettingItemDouble maxItem)
                {
                    Max = (double)maxItem.Value;
                }
                if (value.GetItemByName("Increment") is SettingItemDouble incrementItem)
                {
                    Increment = (double)incrementItem.Value;
                }
            }
        }
    }
}
