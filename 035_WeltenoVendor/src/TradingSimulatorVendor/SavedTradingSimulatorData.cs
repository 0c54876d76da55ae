/*
 * Holds account messages and crypto asset balances and converts them to and from XML. ToXElement
 * writes a SnapshotData root with a Type child, followed by AccountMessages and AssetBalances
 * containers holding one child per item. FromXElement reads those two containers back, creating
 * each item and letting it parse its own element. The parameterless constructor starts both
 * collections empty, so an instance filled by FromXElement has non-null collections even when a
 * container element is missing.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingSimulatorVendor;
public sealed class SavedTradingSimulatorData : IXElementSerialization
{
    public IEnumerable<MessageAccount> AccountMessages { get; private set; }

    public IEnumerable<MessageCryptoAssetBalances> AssetBalances { get; private set; }

    /// <summary>
    /// Empty lists let ToXElement's loops run on an instance that was never filled.
    /// </summary>
    public SavedTradingSimulatorData()
    {
        AccountMessages = new List<MessageAccount>();
        AssetBalances = new List<MessageCryptoAssetBalances>();
    }

    /// <summary>
    /// Stores the given sequences directly without copying them, so later changes to them show
    /// through these properties.
    /// </summary>
    public SavedTradingSimulatorData(IEnumerable<MessageAccount> accountMessages,
        IEnumerable<MessageCryptoAssetBalances> assetBalances)
    {
        AccountMessages = accountMessages;
        AssetBalances = assetBalances;
    }

    public void FromXElement(System.Xml.Linq.XElement element, DeserializationInfo deserializationInfo)
    {
        var accountSnapshotsElement = element.Element("AccountMessages");
        // A missing container leaves the current collection as it was instead of clearing it.
        if (accountSnapshotsElement != null)
        {
            var accounts = new List<MessageAccount>();
            // Every child element is parsed as an item, whatever its name.
            foreach (var accountSnapshotElement in accountSnapshotsElement.Elements())
            {
                var account = new MessageAccount();
                account.FromXElement(accountSnapshotElement, deserializationInfo);
                accounts.Add(account);
            }

            AccountMessages = accounts;
        }

        var balancesElement = element.Element("AssetBalances");
        if (balancesElement != null)
        {
            var balances = new List<MessageCryptoAssetBalances>();
            foreach (var balanceElement in balancesElement.Elements())
            {
                var balance = new MessageCryptoAssetBalances();
                balance.FromXElement(balanceElement, deserializationInfo);
                balances.Add(balance);
            }

            AssetBalances = balances;
        }
    }

    public System.Xml.Linq.XElement ToXElement()
    {
        // The root and its Type child both name SnapshotData rather than this class.
        var xel = new System.Xml.Linq.XElement("SnapshotData");
        xel.Add(new System.Xml.Linq.XElement("Type", typeof(SnapshotData).Name));

        var accountsNode = new System.Xml.Linq.XElement("AccountMessages");

        // Both containers are always written, even when empty, so FromXElement finds them on read.
        foreach (var account in AccountMessages)
        {
            accountsNode.Add(account.ToXElement());
        }

        xel.Add(accountsNode);

        var balancesNode = new System.Xml.Linq.XElement("AssetBalances");

        foreach (var balance in AssetBalances)
        {
            balancesNode.Add(balance.ToXElement());
        }

        xel.Add(balancesNode);

        return xel;
    }
}
