/*
 * Wraps a sequence of strategy metrics so they can be written to metrics.xml and read back.
 * ToXElement writes each metric's own element under a Metrics child, and FromXElement rebuilds one
 * StrategyMetric for each child element found there.
 */
using System.Collections.Generic;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;

namespace BacktestOptimizePanel
{
    public sealed class MetricsHolder : IXElementSerialization
    {
        /// <summary>
        /// Stays null after the parameterless constructor until FromXElement finds a Metrics
        /// element; ToXElement enumerates it, so it must be set before saving.
        /// </summary>
        public IEnumerable<StrategyMetric> Metrics { get; private set; }

        public MetricsHolder() { }

        public MetricsHolder(IEnumerable<StrategyMetric> metrics)
        {
            Metrics = metrics;
        }

        public XElement ToXElement()
        {
            // FromXElement reads only the Metrics child, so the root name and the Type element do
            // not affect loading.
            XElement element = new XElement("BacktestResultMetadata");
            element.Add(new XElement("Type", GetType().Name));
            XElement metrics = new XElement("Metrics");
            element.Add(metrics);
            foreach (var metric in Metrics)
            {
                metrics.Add(metric.ToXElement());
            }
            return element;
        }

        public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
        {
            var metricsElement = element.Element("Metrics");
            // Without a Metrics element the current Metrics value is left unchanged.
            if (metricsElement != null)
            {
                List<StrategyMetric> metrics = new List<StrategyMetric>();
                foreach (var item in metricsElement.Elements())
                {
                    var metric = new StrategyMetric();
                    metric.FromXElement(item, deserializationInfo);
                    metrics.Add(metric);
                }
                Metrics = metrics;
            }
        }

    }
}
