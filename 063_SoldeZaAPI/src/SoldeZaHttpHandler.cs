/*
 * Intercepts every request sent through SoldeZaClient's HttpClient. It swaps the current JwtToken
 * into an existing Authorization header, adds the device id header, and logs the request line. It
 * then sends the request and reads the response body as text only to log it, returning the
 * response unchanged.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;

namespace SoldeZa.API
{
    internal class SoldeZaHttpHandler : HttpClientHandler
    {
        public string JwtToken { get; set; }
        
        public string DeviceId { get; set; }

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            var jwtTokenHeader = request.Headers.Authorization;

            // The token replaces only the parameter of a header the request already has, keeping
            // its scheme; a request with no Authorization header gets none.
            if (jwtTokenHeader != null && !string.IsNullOrEmpty(JwtToken))
            {
                request.Headers.Authorization = new AuthenticationHeaderValue(jwtTokenHeader.Scheme, JwtToken);
            }

            if (!string.IsNullOrEmpty(DeviceId))
            {
                request.Headers.Add("X-Device-ID", DeviceId);
            }
            
            SoldeZaClient.LogOutput($"Method: {request.Method}, RequestUri: '{request.RequestUri}'");
            
            var response = await base.SendAsync(request, cancellationToken).ConfigureAwait(false);

            string content = null;
            try
            {
                if (response?.Content != null)
                {
                    content = await response.Content.ReadAsStringAsync();
                }
            }
            catch {}
            
            SoldeZaClient.LogInput($"{response}. Content = {content}");

            return response;
        }
    }
}
