using System.Globalization;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.BusinessLayer;

public partial struct Period : IXElementSerialization
{
    public XElement ToXElement() => new(nameof(Period),
        new XElement(nameof(this.BasePeriod), this.BasePeriod.ToString()),
        new XElement(nameof(this.PeriodMultiplier), this.PeriodMultiplier.ToString(CultureInfo.InvariantCulture)));

    public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        if (element == null)
            return;
        var basePeriod = Enum.TryParse<BasePeriod>(element.Element(nameof(this.BasePeriod))?.Value, out var parsed) ? parsed : this.BasePeriod;
        var multiplier = int.TryParse(element.Element(nameof(this.PeriodMultiplier))?.Value, NumberStyles.Integer, CultureInfo.InvariantCulture, out int m) ? m : this.PeriodMultiplier;
        this = new Period(basePeriod, multiplier);
    }
}
