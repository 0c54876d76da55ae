/*
 * Wraps the news provider array delivered by the providers callback, holding the same array
 * reference.
 */
using IBApi;

namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageNewsProviders : IBMessage
    {
        public readonly NewsProvider[] NewsProviders;

        public IBMessageNewsProviders(NewsProvider[] newsProviders)
        {
            NewsProviders = newsProviders;
        }
    }
}
