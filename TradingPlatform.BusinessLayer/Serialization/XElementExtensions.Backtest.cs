using System.Xml.Linq;

namespace TradingPlatform.BusinessLayer.Serialization;

public static partial class XElementExtensions
{
    /// <summary>A date saved as an element's value (XML date format; its kind kept).</summary>
    public static DateTime ToDateTime(this XElement element) => (DateTime)element;

    /// <summary>A number saved as an element's value (XML number format).</summary>
    public static double ToDouble(this XElement element) => (double)element;
}
