/*
 * Holds one news article's text and type code for the request that fetched it. All three values
 * are passed through unchanged from the callback.
 */
namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageNewsArticle : IBMessage
    {
        public readonly int RequestId;
        public readonly int ArticleType;
        public readonly string ArticleText;

        public IBMessageNewsArticle(int requestId, int articleType, string articleText)
        {
            RequestId = requestId;
            ArticleType = articleType;
            ArticleText = articleText;
        }
    }
}
