using System.Globalization;
using System.Xml.Linq;

namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageAsset
{
    /// <summary>The asset as XML (the element names are the member names).</summary>
    public XElement ToXElement() => new(nameof(MessageAsset),
        new XElement(nameof(this.Id), this.Id ?? string.Empty),
        new XElement(nameof(this.Name), this.Name ?? string.Empty),
        new XElement(nameof(this.Description), this.Description ?? string.Empty),
        new XElement(nameof(this.MinimumChange), this.MinimumChange.ToString(CultureInfo.InvariantCulture)));
}
