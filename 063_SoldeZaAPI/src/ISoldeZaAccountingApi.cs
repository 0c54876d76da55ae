using Refit;
using SoldeZa.API.Models.Accounting;

namespace SoldeZa.API
{
    /// <summary>
    /// The account's balances, margin and collateral; every call carries the JWT.
    /// Signatures from the committed Refit output; routes are this build's own.
    /// </summary>
    [Headers("Authorization: Bearer")]
    public interface ISoldeZaAccountingApi
    {
        /// <summary>Balances keyed by currency.</summary>
        [Get("/accounting/balances")]
        Task<Dictionary<string, SoldeZaBalance>> GetBalancesAsync(CancellationToken cancellation);

        [Get("/accounting/margin")]
        Task<SoldeZaMargin> GetMarginAsync(CancellationToken cancellation);

        /// <summary>Collateral amounts keyed by currency.</summary>
        [Put("/accounting/collateral")]
        Task ChangeCollateralAsync([Body] IDictionary<string, double> collateral, CancellationToken cancellation);

        [Put("/accounting/collateral/primary/{currency}")]
        Task SetPrimaryCollateralAsync(string currency, CancellationToken cancellation);
    }
}
