using Refit;
using SoldeZa.API.Models.MarketData;

namespace SoldeZa.API
{
    /// <summary>
    /// Listed currencies. The method signatures come from the committed Refit output; the routes are this
    /// build's own (the original ones are lost), served alike by stubs/SoldeZaServer.
    /// </summary>
    public interface ISoldeZaSymbolsApi
    {
        [Get("/assets")]
        Task<SoldeZaAsset[]> GetAssetsAsync(CancellationToken cancellation);
    }
}
