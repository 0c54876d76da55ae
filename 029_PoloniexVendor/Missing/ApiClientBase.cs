using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PoloniexVendor.PoloniexAPI.Utilities;

namespace PoloniexVendor.PoloniexAPI.Clients.Core
{
    /// <summary>
    /// Base of the REST clients (TradingClient, and the public client that calls it ApiClientBase): a command with its parameters goes out through
    /// the subclass's ProcessRequest; the reply text is read into the body or the exchange's error.
    /// </summary>
    internal abstract class ApiClientBase
    {
        protected const string CommandKey = "command";
        protected const string StartKey = "start";
        protected const string EndKey = "end";
        protected const string CurrencyPairKey = "currencyPair";
        protected const string AllCurrencyPairs = "all";
        protected const string OrderNumberKey = "orderNumber";
        protected const string KeyHeader = "Key";
        protected const string SignHeader = "Sign";
        protected const string FormContentType = "application/x-www-form-urlencoded";
        protected const string RequestLogFormat = "{0:O} {1} {2}";
        protected const string HexSeparator = "-";
        protected const string NoSeparator = "";

        private static readonly JsonSerializer Serializer = JsonSerializer.Create(new JsonSerializerSettings
        {
            DateTimeZoneHandling = DateTimeZoneHandling.Utc,
            Culture = System.Globalization.CultureInfo.InvariantCulture,
        });

        protected readonly HttpClient httpClient;

        protected ApiClientBase(HttpClient client) => httpClient = client;

        public bool IsAuthorized { get; protected set; }

        /// <summary>
        /// Sends the request and stores the reply text; a client overrides this or 낿(ApiRequest).
        /// </summary>
        protected virtual Task ProcessRequest(ApiRequest apiRequest) => 낿(apiRequest);

        protected virtual Task 낿(ApiRequest apiRequest) => throw new NotSupportedException();

        protected HttpClient 냫냞 => httpClient;

        protected Task<ApiResponse<T>> 낿<T>(string command, params RequestParameter[] parameters) => RequestAsync<T>(command, parameters);

        protected T 낿<T>(ApiResponse<T> response) => GetBody(response);

        protected async Task<ApiResponse<T>> RequestAsync<T>(string command, params RequestParameter[] parameters)
        {
            var request = new ApiRequest { Endpoint = command, Parameters = new List<RequestParameter>(parameters) };
            await ProcessRequest(request);
            var response = new ApiResponse<T>();
            try
            {
                var json = JToken.Parse(request.Response);
                if (json is JObject obj && obj["error"] != null)
                    response.Error = obj.Value<string>("error");
                else
                    // An empty object or list (no orders, no trades) is an empty body.
                    response.Body = json is JContainer { Count: 0 } ? Activator.CreateInstance<T>() : json.ToObject<T>(Serializer);
            }
            catch (JsonException)
            {
                response.Error = request.Response;
            }

            return response;
        }

        /// <summary>
        /// The body of a reply; an exchange error becomes a PoloniexApiException.
        /// </summary>
        protected T GetBody<T>(ApiResponse<T> response) =>
            string.IsNullOrEmpty(response.Error) ? response.Body : throw new PoloniexApiException(response.Error);
    }

    internal sealed class ApiRequest
    {
        public string Endpoint;
        public List<RequestParameter> Parameters;
        public string Response;

        public string 냫냟 => Endpoint;
        public List<RequestParameter> 냫넑 => Parameters;
        public string 냫낵 { get => Response; set => Response = value; }
    }

    internal sealed class ApiResponse<T>
    {
        public T Body;
        public string Error;
    }
}

namespace 낷
{
    /// <summary>
    /// The public client names a parameter's name 냫낲.
    /// </summary>
    internal static class RequestParameterNames
    {
        extension(PoloniexVendor.PoloniexAPI.Utilities.Item parameter)
        {
            public string 냫낲 => parameter.Name;
        }
    }
}
