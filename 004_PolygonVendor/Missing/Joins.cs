// The part names several of its own types under more than one name: the REST client (src/RestApi/Internal), the
// older models (src/Data) and the readable models (src/*.cs) each use their own. These aliases point every
// name at the one type that holds what the callers use; no type is written twice.
global using PolygonVendor.RestApi.Internal;
global using ErrorEventArgs = SuperSocket.ClientEngine.ErrorEventArgs;

// The REST client's reply names.
global using TickersResponse = PolygonVendor.SymbolsResponse;
global using TickerDetailsResponse = PolygonVendor.SymbolsResponseObj;
global using AggregatesResponse = PolygonVendor.PolygonAggregatesResponse;
global using StockTradesResponse = PolygonVendor.Data.PolygonTradesResponse;
global using StockQuotesResponse = PolygonVendor.Data.PolygonQuotesResponse;
global using CryptoTradesResponse = PolygonVendor.Data.PolygonCryptoTicks;
global using LastTradeResponse = PolygonVendor.Data.TradeLast;
global using RestClient = PolygonVendor.RestApi.Internal.PolygonRestClient;

// The readable models' names (src/PolygonMessagesAndResponses.cs) for the tick batches and their bases.
global using PolygonStockTradesResponse = PolygonVendor.Data.PolygonTradesResponse;
global using PolygonStockQuotesResponse = PolygonVendor.Data.PolygonQuotesResponse;
global using PolygonTick = PolygonVendor.Data.PolygonTickMessage;
global using PolygonHistoricalResponse = PolygonVendor.Data.PolygonDataResponse;

// The bases every reply shares (its "status").
global using PolygonRestResponse = PolygonVendor.RestApi.Internal.PolygonResponse;
global using ResponseBase = PolygonVendor.RestApi.Internal.PolygonResponse;
global using PolygonCryptoResponse = PolygonVendor.RestApi.Internal.PolygonResponse;
