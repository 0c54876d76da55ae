/*
 * Shows one strategy metric as a two-column row of name and formatted value. The owner can swap in
 * a newer metric through UpdateMetric without rebuilding the row.
 */
namespace BacktestOptimizePanel.TableItems
{
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Renderers.Table;

    internal sealed class MetricsTableItem : TableItem
    {
        private StrategyMetric metric;

        public string MetricName => this.metric.Name;

        /// <summary>
        /// Unlike the other row types, this builds a new two-column list on every read.
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition
        {
            get
            {
                return new List<TableColumnDefinition>
                {
                    new(loc.key("Metric"), TableComparingType.Text, 70, true),
                    new(loc.key("Value"), TableComparingType.Text, 70, true),
                };
            }
        }

        public MetricsTableItem()
        {
        }

        public MetricsTableItem(StrategyMetric metric) : this()
        {
            this.metric = metric;
        }

        public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            object value = null;
            string fvalue = null;

            switch (columnIndex)
            {
                // Metric name
                case 0:
                    value = metric.Name;
                    break;
                case 1:
                    // Both columns carry strings, and the value column is the metric's already
                    // formatted text, so the fallback below only copies it into the text.
                    value = metric.FormattedValue;
                    break;
            }

            if (RequireFormattedValue && string.IsNullOrEmpty(fvalue) && value != null)
            {
                fvalue = value.ToString();
            }

            return (value, fvalue);
        }

        /// <summary>
        /// Only replaces the reference. Nothing here calls OnUpdate, so showing the new value
        /// depends on the caller redrawing the row.
        /// </summary>
        public void UpdateMetric(StrategyMetric metric)
        {
            this.metric = metric;
        }
    }
}
