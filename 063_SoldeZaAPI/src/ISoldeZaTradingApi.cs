using Refit;
using SoldeZa.API.Models.Trading;

namespace SoldeZa.API
{
    /// <summary>
    /// Orders and positions of the account; every call carries the JWT.
    /// Signatures from the committed Refit output; routes are this build's own.
    /// </summary>
    [Headers("Authorization: Bearer")]
    public interface ISoldeZaTradingApi
    {
        [Get("/trading/orders/open")]
        Task<SoldeZaOrder[]> GetOpenOrdersAsync(CancellationToken cancellation);

        [Post("/trading/orders")]
        Task<SoldeZaOrder> SendOrderAsync([Body] SoldeZaSendOrderRequest request, CancellationToken cancellation);

        [Put("/trading/orders/{orderId}")]
        Task<SoldeZaOrder> ModifyOrderAsync(string orderId, [Body] SoldeZaModifyOrderRequest request, CancellationToken cancellation);

        [Delete("/trading/orders/{orderId}")]
        Task<SoldeZaOrder> CancelOrderAsync(string orderId, CancellationToken cancellation);

        /// <summary>Closes the fraction (0..1) of the position opened by the order positionId.</summary>
        [Post("/trading/positions/{positionId}/close")]
        Task<SoldeZaOrder> ClosePositionAsync(string positionId, [Body] SoldeZaClosePositionRequest request, CancellationToken cancellation);

        /// <summary>Orders since the given Unix milliseconds.</summary>
        [Get("/trading/orders/history")]
        Task<SoldeZaOrder[]> GetOrderHistoryAsync([Query] long since, CancellationToken cancellation);
    }
}
