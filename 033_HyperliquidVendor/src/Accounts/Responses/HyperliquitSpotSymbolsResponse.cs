/*
 * Groups spot tokens, trading pairs and their market data. The properties carry no JSON names, so
 * HyperliquidSpotSymbolsResponseConverter, named by the attribute, fills these arrays.
 */
namespace HyperliquidVendor.Accounts.Responses;

using API.REST.Responses;
using Newtonsoft.Json;

[JsonConverter(typeof(HyperliquidSpotSymbolsResponseConverter))]
internal class HyperliquitSpotSymbolsResponse
{
    #region Properties

    public S_Token[] Tokens { get; set; }
    public S_Pair[] Pairs { get; set; }
    public HyperliquidSpotSymbolsMarketData[] MarketData { get; set; }

    #endregion
}
