using System.Globalization;
using System.Xml.Linq;

namespace TradingPlatform.BusinessLayer.Serialization;

/// <summary>Reads saved values from XML elements (invariant culture).</summary>
public static partial class XElementExtensions
{
    public static int ToInt(this XElement element) => int.Parse(element.Value, NumberStyles.Integer, CultureInfo.InvariantCulture);

    public static bool ToBool(this XElement element) => bool.Parse(element.Value);
}
