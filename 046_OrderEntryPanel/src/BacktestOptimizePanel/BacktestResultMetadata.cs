/*
 * Describes one backtest result (id, optional optimization id, creation time, target function
 * value, state, comment and strategy version) and converts it to and from an XML element. A new
 * instance gets a fresh Guid id and the current UTC time. FromXElement overwrites only the fields
 * whose elements are present, so absent elements keep the constructor values or defaults.
 */
using System;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;

namespace BacktestOptimizePanel
{
    public sealed class BacktestResultMetadata : IXElementSerialization
    {
        public BacktestResultMetadata()
        {
            Id = Guid.NewGuid().ToString();
            Date = Core.Instance.TimeUtils.DateTimeUtcNow;
        }
        internal string Id { get; private set; }
        internal string OptimizationId { get; set; }
        internal DateTime Date { get; private set; }
        internal double TargetFunctionValue { get; set; } = 0;
        internal BacktestingState State { get; set; }
        internal string Comment { get; set; }
        internal Version Version { get; set; }

        public XElement ToXElement()
        {
            XElement el = new XElement("BacktestResultMetadata");
            // FromXElement never reads the Type element back.
            el.Add(new XElement("Type", GetType().Name));
            el.Add(new XElement("Id", Id));
            el.Add(new XElement("OptimizationId", OptimizationId));
            el.Add(new XElement("Date", Date));
            el.Add(new XElement("TargetFunctionValue", TargetFunctionValue));
            // State is stored as its integer value, so reordering the members of BacktestingState
            // would change how saved files load.
            el.Add(new XElement("State", (int)State));
            el.Add(new XElement("Comment", Comment));
            // A null Version writes an empty element, which FromXElement reads back as null.
            el.Add(new XElement("Version", Version));
            return el;
        }
        public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
        {
            {
                var el = element.Element("Id");
                if (el != null) Id = el.Value;
            }
            {
                var el = element.Element("OptimizationId");
                if (el != null) OptimizationId = el.Value;
            }
            {
                var el = element.Element("Date");
                if (el != null) Date = el.ToDateTime();
            }
            {
                var el = element.Element("TargetFunctionValue");
                if (el != null) TargetFunctionValue = el.ToDouble();
            }
            {
                var el = element.Element("State");
                if (el != null) State = (BacktestingState)el.ToInt();
            }
            {
                var el = element.Element("Comment");
                if (el != null) Comment = el.Value;
            }
            {
                var el = element.Element("Version");
                if (el != null)
                {
                    var value = el.Value;
                    // Empty text yields null; non-empty text that is not a valid version string
                    // makes the Version constructor throw.
                    Version = string.IsNullOrEmpty(value) ? null : new Version(value);
                }
            }
        }
    }
}
