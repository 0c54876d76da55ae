// Stands in for: the Intrinio .NET SDK's StockExchangeApi. The 018 vendor only creates it; no call is made.
using Intrinio.SDK.Client;

namespace Intrinio.SDK.Api
{
    public class StockExchangeApi : ApiBase
    {
        public StockExchangeApi(Configuration configuration)
            : base(configuration)
        { }
    }
}
