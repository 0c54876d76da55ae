// Stands in for: the Intrinio .NET SDK's OptionsApi: options of a symbol, their expirations and the chain of one
// expiration. Each call is a GET of the service (see ApiClient).
using Intrinio.SDK.Client;
using Intrinio.SDK.Model;

namespace Intrinio.SDK.Api
{
    public class OptionsApi : ApiBase
    {
        public OptionsApi(Configuration configuration)
            : base(configuration)
        { }

        public ApiResponseOptions GetOptions(string symbol, string type = null, decimal? strike = null, decimal? strikeGreaterThan = null,
            decimal? strikeLessThan = null, string expiration = null, string expirationAfter = null, string expirationBefore = null,
            int? pageSize = null, string nextPage = null)
            => Client.Get<ApiResponseOptions>(nameof(GetOptions), $"/options/{S(symbol)}", ("type", type), ("strike", strike),
                ("strike_greater_than", strikeGreaterThan), ("strike_less_than", strikeLessThan), ("expiration", expiration),
                ("expiration_after", expirationAfter), ("expiration_before", expirationBefore), ("page_size", pageSize), ("next_page", nextPage));

        public ApiResponseOptionsExpirations GetOptionsExpirations(string symbol, string after = null, string before = null)
            => Client.Get<ApiResponseOptionsExpirations>(nameof(GetOptionsExpirations), $"/options/expirations/{S(symbol)}", ("after", after), ("before", before));

        public ApiResponseOptionsChain GetOptionsChain(string symbol, string expiration, string date = null, string type = null,
            decimal? strike = null, decimal? strikeGreaterThan = null, decimal? strikeLessThan = null, string moneyness = null, int? pageSize = null)
            => Client.Get<ApiResponseOptionsChain>(nameof(GetOptionsChain), $"/options/chain/{S(symbol)}/{S(expiration)}", ("date", date),
                ("type", type), ("strike", strike), ("strike_greater_than", strikeGreaterThan), ("strike_less_than", strikeLessThan),
                ("moneyness", moneyness), ("page_size", pageSize));
    }
}
