// Stands in for: the Intrinio .NET SDK's HTTP client. GETs a path of the service with the query parameters and the
// api_key, and reads the JSON answer (snake_case names) into the SDK's models.
using System.Globalization;
using System.Net;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace Intrinio.SDK.Client
{
    public class ApiClient
    {
        private static readonly HttpClient http = new() { Timeout = TimeSpan.FromSeconds(30) };

        public static readonly JsonSerializerSettings JsonSettings = new()
        {
            ContractResolver = new DefaultContractResolver { NamingStrategy = new SnakeCaseNamingStrategy() },
            NullValueHandling = NullValueHandling.Ignore,
            DateParseHandling = DateParseHandling.DateTime,
            DateTimeZoneHandling = DateTimeZoneHandling.Utc
        };

        public ApiClient(Configuration configuration)
        {
            Configuration = configuration ?? new Configuration();
        }

        public Configuration Configuration { get; }

        /// <summary>GETs the path and reads the answer as T; an error answer throws ApiException naming the call.</summary>
        public T Get<T>(string callName, string path, params (string Name, object Value)[] query)
        {
            var body = GetText(callName, path, query);
            return JsonConvert.DeserializeObject<T>(body, JsonSettings);
        }

        public string GetText(string callName, string path, params (string Name, object Value)[] query)
        {
            var parameters = query
                .Where(p => p.Value != null && !(p.Value is string s && s.Length == 0))
                .Select(p => p.Name + "=" + WebUtility.UrlEncode(Format(p.Value)))
                .ToList();
            if (Configuration.ApiKey.TryGetValue("api_key", out var key))
                parameters.Add("api_key=" + WebUtility.UrlEncode(key));

            var url = Configuration.BasePath + path + (parameters.Count > 0 ? "?" + string.Join("&", parameters) : string.Empty);
            using var response = http.GetAsync(url).GetAwaiter().GetResult();
            var body = response.Content.ReadAsStringAsync().GetAwaiter().GetResult();
            if (!response.IsSuccessStatusCode)
                throw new ApiException((int)response.StatusCode, $"Error calling {callName}: {body}");
            return body;
        }

        public static string Segment(string value) => Uri.EscapeDataString(value ?? string.Empty);

        private static string Format(object value) => value switch
        {
            DateTime date => date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
            bool flag => flag ? "true" : "false",
            IFormattable formattable => formattable.ToString(null, CultureInfo.InvariantCulture),
            _ => value.ToString()
        };
    }
}
