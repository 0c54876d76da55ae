/*
 * Publishes swap contracts as Swap or ECS symbols, using the generic contract vendor base with a
 * SwapRestClient. Each message fills its fields through 낒, and the product and quoting assets come
 * from the contract's base and quote currencies.
 */
using 낣;
using 낰;

namespace 낰;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

internal class SwapVendor : 낣냄<낣냗, 낣넏, 낰냙, 낰넀, 낰넉>
{
    private readonly SwapRestClient restClient;

    public SwapVendor(SwapRestClient client)
        : base(client)
    {
        restClient = client;
    }

    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
    {
        var result = new MessageSymbolTypes();
        // Both types are advertised, because each contract is mapped to one of them in 낿.
        result.SymbolTypes = new[] { SymbolType.Swap, SymbolType.ECS };

        return result;
    }

    protected override 낣냗 낒()
    {
        return new 낣넊();
    }

    protected override MessageSymbol 낿(낣냗 contract)
    {
        var message = new MessageSymbol(contract.UniqueSymbolId)
        {
            SymbolType = contract.SymbolType == 낰넍.냐넊 ? SymbolType.ECS : SymbolType.Swap
        };

        {
            낒(contract, message);
        }

        return message;
    }

    protected override MessageAsset 낒(낣냗 contract)
        => 낿(contract.BaseCurrency);

    protected override MessageAsset 낭(낣냗 contract)
        => 낿(contract.QuoteCurrency);
}
