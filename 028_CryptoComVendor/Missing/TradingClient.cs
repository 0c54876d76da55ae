using Clients;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace CryptoComVendor.Protocol.V2
{
    /// <summary>
    /// The spot market's trading client (written from Connect's and TradingCompositeVendor's calls): market data plus
    /// signed order placement and cancellation. The derivatives one is the part's trading vendor 냶냖 (TradingVendor.cs).
    /// </summary>
    internal class TradingClient : MarketDataClient
    {
        private readonly PrivateApi privateApi;

        public TradingClient(PrivateApi api, SymbolType symbolType, Func<ClientSettings, ApiClient> createStream) : base(api, symbolType, createStream) => privateApi = api;

        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters p)
        {
            var r = privateApi.Post("private/create-order", new JObject
            {
                ["instrument_name"] = p.SymbolId,
                ["side"] = p.Side == Side.Buy ? "BUY" : "SELL",
                ["type"] = p.OrderTypeId,
                ["price"] = p.Price,
                ["quantity"] = p.Quantity,
            }, p.CancellationToken);
            return Result(p.RequestId, r, (string)r["result"]?["order_id"]);
        }

        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters p)
        {
            var r = privateApi.Post("private/cancel-order", new JObject
            {
                ["instrument_name"] = p.Order.Symbol.Id,
                ["order_id"] = p.Order.Id,
            }, p.CancellationToken);
            return Result(p.RequestId, r, p.Order.Id);
        }

        private static TradingOperationResult Result(long requestId, JObject r, string orderId) =>
            (int?)r["code"] == 0
                ? TradingOperationResult.CreateSuccess(requestId, orderId)
                : TradingOperationResult.CreateError(requestId, (string)r["message"] ?? r.ToString());
    }

    internal class SpotTradingClient : TradingClient
    {
        public SpotTradingClient(SpotPrivateApi api, bool isLive) : base(api, SymbolType.Crypto, s => new SpotApiClient(s)) { }

        protected override VendorSymbol StreamSymbol(string id) => new SpotSymbol(id);
    }
}
