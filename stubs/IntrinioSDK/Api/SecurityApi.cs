// Stands in for: the Intrinio .NET SDK's SecurityApi: security search and look-up, realtime price, stock, interval
// and trade prices, data-point numbers. Each call is a GET of the service (see ApiClient).
using System.Globalization;
using Intrinio.SDK.Client;
using Intrinio.SDK.Model;

namespace Intrinio.SDK.Api
{
    public class SecurityApi : ApiBase
    {
        public SecurityApi(Configuration configuration)
            : base(configuration)
        { }

        public ApiResponseSecuritiesSearch SearchSecurities(string query, int? pageSize = null)
            => Client.Get<ApiResponseSecuritiesSearch>(nameof(SearchSecurities), "/securities/search", ("query", query), ("page_size", pageSize));

        public Security GetSecurityById(string identifier)
            => Client.Get<Security>(nameof(GetSecurityById), $"/securities/{S(identifier)}");

        public RealtimeStockPrice GetSecurityRealtimePrice(string identifier, string source = null)
            => Client.Get<RealtimeStockPrice>(nameof(GetSecurityRealtimePrice), $"/securities/{S(identifier)}/prices/realtime", ("source", source));

        public ApiResponseSecurityStockPrices GetSecurityStockPrices(string identifier, DateTime? startDate = null, DateTime? endDate = null,
            string frequency = null, int? pageSize = null, string nextPage = null)
            => Client.Get<ApiResponseSecurityStockPrices>(nameof(GetSecurityStockPrices), $"/securities/{S(identifier)}/prices",
                ("start_date", startDate), ("end_date", endDate), ("frequency", frequency), ("page_size", pageSize), ("next_page", nextPage));

        public ApiResponseSecurityIntervalPrices GetSecurityIntervalPrices(string identifier, string intervalSize, string source = null,
            DateTime? startDate = null, string startTime = null, DateTime? endDate = null, string endTime = null, string timezone = null,
            int? pageSize = null, bool? splitAdjusted = null, bool? includeQuoteOnlyBars = null, string nextPage = null)
            => Client.Get<ApiResponseSecurityIntervalPrices>(nameof(GetSecurityIntervalPrices), $"/securities/{S(identifier)}/prices/intervals",
                ("interval_size", intervalSize), ("source", source), ("start_date", startDate), ("start_time", startTime), ("end_date", endDate),
                ("end_time", endTime), ("timezone", timezone), ("page_size", pageSize), ("split_adjusted", splitAdjusted),
                ("include_quote_only_bars", includeQuoteOnlyBars), ("next_page", nextPage));

        public ApiResponseSecurityTrades GetSecurityTradesBySymbol(string identifier, string source = null, DateTime? startDate = null,
            string startTime = null, DateTime? endDate = null, string endTime = null, string timezone = null, bool? darkpoolOnly = null,
            int? pageSize = null, int? minSize = null, string nextPage = null)
            => Client.Get<ApiResponseSecurityTrades>(nameof(GetSecurityTradesBySymbol), $"/securities/{S(identifier)}/trades",
                ("source", source), ("start_date", startDate), ("start_time", startTime), ("end_date", endDate), ("end_time", endTime),
                ("timezone", timezone), ("darkpool_only", darkpoolOnly), ("page_size", pageSize), ("min_size", minSize), ("next_page", nextPage));

        /// <summary>A number the service holds for the security under the tag (e.g. "ask_price@1"); null where it holds none.</summary>
        public decimal? GetSecurityDataPointNumber(string identifier, string tag)
        {
            var text = Client.GetText(nameof(GetSecurityDataPointNumber), $"/securities/{S(identifier)}/data_point/{S(tag)}/number").Trim();
            return decimal.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out var value) ? value : null;
        }
    }
}
