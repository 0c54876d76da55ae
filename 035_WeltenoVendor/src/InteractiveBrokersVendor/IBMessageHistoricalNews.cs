/*
 * Holds one historical news headline with its time, provider code and article id. The request id
 * is kept as its own field rather than through the request-end base type.
 */
namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageHistoricalNews : IBMessage
    {
        public readonly int RequestId;
        public readonly string Time;
        public readonly string ProviderCode;
        public readonly string ArticleId;
        public readonly string Headline;

        public IBMessageHistoricalNews(int requestId, string time, string providerCode, string articleId, string headline)
        {
            RequestId = requestId;
            Time = time;
            ProviderCode = providerCode;
            ArticleId = articleId;
            Headline = headline;
        }
    }
}
