// Stands in for: the Intrinio .NET SDK's Intrinio.SDK.Client.Configuration (the SDK is not served by any registry).
// Holds the API keys and the base path of the service. The base path is taken from the environment variable
// INTRINIO_BASE_PATH where it is set (the tests point it at the replacement server on 127.0.0.1), else the
// service's public address.
namespace Intrinio.SDK.Client
{
    public class Configuration
    {
        public const string BasePathVariable = "INTRINIO_BASE_PATH";
        public const string PublicBasePath = "https://api-v2.intrinio.com";

        public Configuration()
        {
            var fromEnvironment = Environment.GetEnvironmentVariable(BasePathVariable);
            BasePath = string.IsNullOrWhiteSpace(fromEnvironment) ? PublicBasePath : fromEnvironment.TrimEnd('/');
        }

        public string BasePath { get; set; }

        public IDictionary<string, string> ApiKey { get; } = new Dictionary<string, string>();

        public void AddApiKey(string key, string value) => ApiKey[key] = value;
    }
}
