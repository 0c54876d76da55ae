using System.Diagnostics;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// Measures a vendor's ping: the time one HTTP request to the vendor's address takes. A failed request (no answer, an
/// address that is not a URL) measures zero and is logged under the vendor's name.
/// </summary>
public partial class PingMeter
{
    private static readonly HttpClient httpClient = new() { Timeout = TimeSpan.FromSeconds(10) };

    private readonly string vendorName;
    private readonly string url;

    public PingMeter(string vendorName, string url)
    {
        this.vendorName = vendorName;
        this.url = url;
    }

    public TimeSpan MeasurePing()
    {
        try
        {
            if (!Uri.TryCreate(this.url, UriKind.Absolute, out var uri) || (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps))
                throw new ArgumentException($"'{this.url}' is not an HTTP address");

            var stopwatch = Stopwatch.StartNew();
            using var request = new HttpRequestMessage(HttpMethod.Head, uri);
            using var response = httpClient.Send(request, HttpCompletionOption.ResponseHeadersRead);
            return stopwatch.Elapsed;
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, $"Ping of {this.url} failed", LoggingLevel.Error, this.vendorName);
            return TimeSpan.Zero;
        }
    }
}
