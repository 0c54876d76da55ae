/*
 * Pairs an asset id with a symbol name; both are strings set once by the constructor, which takes
 * the asset id first.
 */
namespace HyperliquidVendor;

internal class HyperliquidSymbol
{
    #region Properties

    public string AssetId { get; private set; }

    public string Name { get; private set; }

    #endregion

    #region Constructors

    public HyperliquidSymbol(string assetIdName, string symbolName)
    {
        Name = symbolName;
        AssetId = assetIdName;
    }

    #endregion
}
