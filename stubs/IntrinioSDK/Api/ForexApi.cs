// Stands in for: the Intrinio .NET SDK's ForexApi: currencies, pairs and pair prices. Each call is a GET of the
// service (see ApiClient).
using Intrinio.SDK.Client;
using Intrinio.SDK.Model;

namespace Intrinio.SDK.Api
{
    public class ForexApi : ApiBase
    {
        public ForexApi(Configuration configuration)
            : base(configuration)
        { }

        public ApiResponseForexCurrencies GetForexCurrencies()
            => Client.Get<ApiResponseForexCurrencies>(nameof(GetForexCurrencies), "/forex/currencies");

        public ApiResponseForexPairs GetForexPairs()
            => Client.Get<ApiResponseForexPairs>(nameof(GetForexPairs), "/forex/pairs");

        public ApiResponseForexPrices GetForexPrices(string pair, string timeframe, string sortOrder = null, DateTime? startDate = null,
            string startTime = null, DateTime? endDate = null, string endTime = null, int? pageSize = null, string nextPage = null)
            => Client.Get<ApiResponseForexPrices>(nameof(GetForexPrices), $"/forex/prices/{S(pair)}/{S(timeframe)}",
                ("sort_order", sortOrder), ("start_date", startDate), ("start_time", startTime), ("end_date", endDate), ("end_time", endTime),
                ("page_size", pageSize), ("next_page", nextPage));
    }
}
