// Stands in for: the Intrinio .NET SDK's IndexApi: stock-market, economic and SIC index search, look-up and
// historical data. Each call is a GET of the service (see ApiClient).
using Intrinio.SDK.Client;
using Intrinio.SDK.Model;

namespace Intrinio.SDK.Api
{
    public class IndexApi : ApiBase
    {
        public IndexApi(Configuration configuration)
            : base(configuration)
        { }

        public ApiResponseIndicesSearch SearchStockMarketsIndices(string query, int? pageSize = null)
            => Client.Get<ApiResponseIndicesSearch>(nameof(SearchStockMarketsIndices), "/indices/stock_market/search", ("query", query), ("page_size", pageSize));

        public ApiResponseIndicesSearch SearchEconomicIndices(string query, int? pageSize = null)
            => Client.Get<ApiResponseIndicesSearch>(nameof(SearchEconomicIndices), "/indices/economic/search", ("query", query), ("page_size", pageSize));

        public ApiResponseIndicesSearch SearchSicIndices(string query, int? pageSize = null)
            => Client.Get<ApiResponseIndicesSearch>(nameof(SearchSicIndices), "/indices/sic/search", ("query", query), ("page_size", pageSize));

        public IndexDetails GetStockMarketIndexById(string identifier)
            => Client.Get<IndexDetails>(nameof(GetStockMarketIndexById), $"/indices/stock_market/{S(identifier)}");

        public IndexDetails GetEconomicIndexById(string identifier)
            => Client.Get<IndexDetails>(nameof(GetEconomicIndexById), $"/indices/economic/{S(identifier)}");

        public IndexDetails GetSicIndexById(string identifier)
            => Client.Get<IndexDetails>(nameof(GetSicIndexById), $"/indices/sic/{S(identifier)}");

        public ApiResponseIndexHistoricalData GetStockMarketIndexHistoricalData(string identifier, string tag, string type = null,
            DateTime? startDate = null, DateTime? endDate = null, string sortOrder = null, int? pageSize = null, string nextPage = null)
            => Client.Get<ApiResponseIndexHistoricalData>(nameof(GetStockMarketIndexHistoricalData),
                $"/indices/stock_market/{S(identifier)}/historical_data/{S(tag)}", ("type", type), ("start_date", startDate),
                ("end_date", endDate), ("sort_order", sortOrder), ("page_size", pageSize), ("next_page", nextPage));
    }
}
