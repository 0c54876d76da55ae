using System.Globalization;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>An asset balance saved as XML (an emulator's saved balances): one attribute per value.</summary>
public partial class MessageCryptoAssetBalances
{
    public XElement ToXElement() => new(nameof(MessageCryptoAssetBalances),
        new XAttribute(nameof(this.AccountId), this.AccountId ?? string.Empty),
        new XAttribute(nameof(this.AssetId), this.AssetId ?? string.Empty),
        new XAttribute(nameof(this.TotalBalance), this.TotalBalance.ToString("R", CultureInfo.InvariantCulture)),
        new XAttribute(nameof(this.AvailableBalance), this.AvailableBalance.ToString("R", CultureInfo.InvariantCulture)),
        new XAttribute(nameof(this.ReservedBalance), this.ReservedBalance.ToString("R", CultureInfo.InvariantCulture)),
        new XAttribute(nameof(this.Equity), this.Equity.ToString("R", CultureInfo.InvariantCulture)),
        new XAttribute(nameof(this.TotalInUSD), this.TotalInUSD.ToString("R", CultureInfo.InvariantCulture)),
        new XAttribute(nameof(this.TotalInBTC), this.TotalInBTC.ToString("R", CultureInfo.InvariantCulture)));

    public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
    {
        double Read(string name, double current)
            => double.TryParse(element.Attribute(name)?.Value, NumberStyles.Float, CultureInfo.InvariantCulture, out var value) ? value : current;

        this.AccountId = element.Attribute(nameof(this.AccountId))?.Value ?? this.AccountId;
        this.AssetId = element.Attribute(nameof(this.AssetId))?.Value ?? this.AssetId;
        this.TotalBalance = Read(nameof(this.TotalBalance), this.TotalBalance);
        this.AvailableBalance = Read(nameof(this.AvailableBalance), this.AvailableBalance);
        this.ReservedBalance = Read(nameof(this.ReservedBalance), this.ReservedBalance);
        this.Equity = Read(nameof(this.Equity), this.Equity);
        this.TotalInUSD = Read(nameof(this.TotalInUSD), this.TotalInUSD);
        this.TotalInBTC = Read(nameof(this.TotalInBTC), this.TotalInBTC);
    }
}
