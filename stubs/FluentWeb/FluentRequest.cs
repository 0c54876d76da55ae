// Stand-in for the FluentWeb library (fluent HTTP request builder): the members 034's SelmeRenClient calls.
// A request is built from a relative path, query parameters, headers and a JSON body, sent through the
// caller's HttpClient and its reply read as JSON (Newtonsoft.Json).
using System.Net.Http;
using System.Text;
using Newtonsoft.Json;

namespace FluentWeb
{
    public class FluentRequest
    {
        private readonly string path;
        private readonly HttpMethod method;
        private readonly List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>();
        private readonly List<KeyValuePair<string, string>> headers = new List<KeyValuePair<string, string>>();
        private object jsonBody;

        public FluentRequest(string path, HttpMethod method)
        {
            this.path = path;
            this.method = method;
        }

        /// <summary>Adds a query parameter; a null value is left out of the query.</summary>
        public FluentRequest WithParameter(string name, object value)
        {
            if (value != null)
                parameters.Add(new KeyValuePair<string, string>(name, Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)));
            return this;
        }

        public FluentRequest WithHeader(string name, string value)
        {
            headers.Add(new KeyValuePair<string, string>(name, value));
            return this;
        }

        /// <summary>The body is sent as JSON (application/json).</summary>
        public FluentRequest WithJsonBody(object body)
        {
            jsonBody = body;
            return this;
        }

        public HttpRequestMessage BuildRequest()
        {
            var uri = path;
            if (parameters.Count > 0)
                uri += (uri.Contains('?') ? "&" : "?") + string.Join("&", parameters.Select(p => Uri.EscapeDataString(p.Key) + "=" + Uri.EscapeDataString(p.Value)));

            var request = new HttpRequestMessage(method, new Uri(uri, UriKind.RelativeOrAbsolute));
            foreach (var header in headers)
                request.Headers.TryAddWithoutValidation(header.Key, header.Value);
            if (jsonBody != null)
                request.Content = new StringContent(JsonConvert.SerializeObject(jsonBody), Encoding.UTF8, "application/json");
            return request;
        }

        /// <summary>
        /// Sends the request and reads the reply as <typeparamref name="T"/>. Any failure (transport, non-success
        /// status, unreadable body) is raised as a <see cref="FluentWebException"/> wrapping the underlying error.
        /// </summary>
        public async Task<T> FetchAs<T>(HttpClient client, CancellationToken cancellation, JsonSerializerSettings settings = null)
        {
            try
            {
                using var request = BuildRequest();
                using var response = await client.SendAsync(request, cancellation).ConfigureAwait(false);
                var content = await response.Content.ReadAsStringAsync(cancellation).ConfigureAwait(false);
                response.EnsureSuccessStatusCode();
                return JsonConvert.DeserializeObject<T>(content, settings ?? new JsonSerializerSettings());
            }
            catch (Exception ex) when (ex is not OperationCanceledException)
            {
                throw new FluentWebException($"{method} {path} failed", ex);
            }
        }
    }

    public class FluentWebException : Exception
    {
        public FluentWebException(string message, Exception inner) : base(message, inner)
        {
        }
    }
}
