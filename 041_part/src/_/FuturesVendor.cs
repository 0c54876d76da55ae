/*
 * Publishes futures contracts to the platform as Futures-type symbols, using the generic contract
 * vendor base with a FuturesRestClient. Each symbol message starts with the root and UTC delivery
 * time, then takes the fields that 낒 adds, then gets an extra contract-type info entry. Product
 * and quoting assets come from the contract's base and quote currencies.
 */
using 낣;
using 낰;

namespace 낰;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

internal class FuturesVendor : 낣냄<낣냃, 낰넂, 낰냙, 낰넀, 낰넉>
{
    private const String UsdCurrency = "USD";
    private readonly FuturesRestClient restClient;

    public FuturesVendor(FuturesRestClient client)
        : base(client)
    {
        restClient = client;
    }

    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
    {
        var result = new MessageSymbolTypes();
        result.SymbolTypes = new[] { SymbolType.Futures };

        return result;
    }

    protected override ConnectionResult 낿(CancellationToken token, Boolean reconnect)
    {
        // The reconnect argument is ignored; the base is always called with false.
        return base.낿(token, false);
    }

    protected override 낣냃 낒()
    {
        return new 낣넇();
    }

    protected override MessageSymbol 낿(낣냃 contract)
    {
        // Root comes from the contract's Symbol, and ExpirationDate from its UTC delivery time.
        var message = new MessageSymbol(contract.UniqueSymbolId)
        {
            SymbolType = SymbolType.Futures,
            Root = contract.Symbol,
            ExpirationDate = contract.DelivetyTimeUTC
        };

        {
            낒(contract, message);
            // Add relies on SymbolAdditionalInfo being non-null once 낒 has filled the message.
            // This entry carries the contract type's description as text.
            message.SymbolAdditionalInfo.Add(new AdditionalInfoItem
            {
                GroupInfo = a.az.낧(),
                Id = a.az.낞(),
                NameKey = loc.@_(a.az.낮(), null, new Object[]
                    {
                        a.az.낒낿()
                    }),
                ToolTipKey = loc.@_(a.az.낮(), null, new Object[]
                    {
                        a.az.낒낿()
                    }),
                DataType = ComparingType.text,
                Value = contract.ContractType.GetDescription(),
                SortIndex = 100
            });
        }

        return message;
    }

    protected override MessageAsset 낒(낣냃 contract)
        => 낿(contract.BaseCurrency);

    protected override MessageAsset 낭(낣냃 contract)
        => 낿(contract.QuoteCurrency);
}
