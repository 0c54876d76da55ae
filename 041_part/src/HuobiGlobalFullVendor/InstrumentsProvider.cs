/*
 * Converts instruments into platform messages. Each instrument becomes a MessageSymbol keyed by
 * UniqueSymbolId, typed as Futures when its SymbolType is 낰넍.냐넊 and as Crypto otherwise. Base and
 * quote currencies become assets through the inherited 낿.
 */
namespace HuobiGlobalFullVendor;

using API;
using TradingPlatform.BusinessLayer.Integration;
using 낣;

class InstrumentsProvider : 낣냄<낣냒, 낣냪, 낣냟, 낣냖, 낣냴>
{
    protected const string UsdtCurrency = "USDT";

    private readonly SpotPublicRestClient restClient;

    public InstrumentsProvider(SpotPublicRestClient restClient)
        : base(restClient) =>
        this.restClient = restClient;

    protected override MessageSymbol 낿(낣냒 instrument)
    {
        MessageSymbol s = new(instrument.UniqueSymbolId)
        {
            SymbolType = instrument.SymbolType == 낰넍.냐넊
                    ? TradingPlatform.BusinessLayer.SymbolType.Futures
                    : TradingPlatform.BusinessLayer.SymbolType.Crypto,
        };
        // The inherited 낒 fills the remaining symbol fields after the type is set here.
        낒(instrument, s);
        return s;
    }

    protected override 낣냒 낒() => new 낣냾();

    protected override MessageAsset 낒(낣냒 instrument) => 낿(instrument.BaseCurrency);

    protected override MessageAsset 낭(낣냒 instrument) => 낿(instrument.QuoteCurrency);
}
