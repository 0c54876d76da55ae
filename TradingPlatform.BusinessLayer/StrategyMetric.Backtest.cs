using System.Xml.Linq;

namespace TradingPlatform.BusinessLayer;

public partial class StrategyMetric
{
    /// <summary>The metric as an XML element (name and formatted value), as 046's backtest results save their metrics.</summary>
    public XElement ToXElement() => new XElement(nameof(StrategyMetric), new XElement(nameof(this.Name), this.Name), new XElement(nameof(this.FormattedValue), this.FormattedValue));

    public void FromXElement(XElement element, Serialization.DeserializationInfo deserializationInfo)
    {
        this.Name = element.Element(nameof(this.Name))?.Value;
        this.FormattedValue = element.Element(nameof(this.FormattedValue))?.Value;
    }
}
