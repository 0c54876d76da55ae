/*
 * Reads an integer weight from a response header. It returns false with 0 when the header is
 * absent or its first value does not parse, for example "abc".
 */
using System.Linq;
using System.Net.Http.Headers;

namespace BinanceAPI.Clients.Extensions
{
    public static class HttpResponseHeadersExtensions
    {
        public static bool TryGetUsedWeight(this HttpResponseHeaders headers, string headerName, out int usedWeight)
        {
            usedWeight = 0;
            
            if (!headers.TryGetValues(headerName, out var values))
                return false;

            return int.TryParse(values.FirstOrDefault(), out usedWeight);
        }
    }
}
