/*
 * Defines the two bar styles a quote board can draw, each a shared instance that pairs a name with
 * a BarStyle. GetAllowedChartItems lists them, and GetItemByName looks one up by its stored name.
 */
using QuoteBoardPanel.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using static TradingPlatform.BusinessLayer.loc;

namespace QuoteBoardPanel.Models
{
    internal class BarItem : IDropDownItem<BarStyle>, IComparable
    {
        public string Name { get; private set; }
        public BarStyle ValueType { get; private set; }

        public static readonly BarItem Candle = new BarItem(key("Candle"), BarStyle.Candle);
        public static readonly BarItem Bar = new BarItem(key("Bar"), BarStyle.Bar);

        private BarItem(string name, BarStyle itemStyle)
        {
            Name = name;
            ValueType = itemStyle;
        }

        internal static IList<BarItem> GetAllowedChartItems()
        {
            return new List<BarItem>
            {
                Bar,
                Candle,
            };
        }

        /// <summary>
        /// Returns 0 only when the other item has the same name and style. A null argument, a
        /// non-BarItem argument or a different name always gives 1.
        /// </summary>
        public int CompareTo(object obj)
        {
            var rb = obj as BarItem;

            if (rb == null)
                return 1;

            if (rb.Name != this.Name)
                return 1;

            return rb.ValueType.CompareTo(this.ValueType);
        }

        /// <summary>
        /// Throws InvalidOperationException when no item's Name equals value exactly.
        /// </summary>
        internal static BarItem GetItemByName(string value)
        {
            return GetAllowedChartItems().First(r => r.Name == value);
        }
    }
}
