// Stands in for: the common part of the Intrinio .NET SDK's API classes (a client made from a Configuration).
using Intrinio.SDK.Client;

namespace Intrinio.SDK.Api
{
    public abstract class ApiBase
    {
        protected ApiBase(Configuration configuration)
        {
            Client = new ApiClient(configuration);
        }

        public ApiClient Client { get; }

        protected static string S(string value) => ApiClient.Segment(value);
    }
}
