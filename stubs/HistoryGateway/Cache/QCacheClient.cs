// Stands in for: the history cache-server client of the maker's historical-data client library (not in the
// repository, not on NuGet). Written from its callers (016's FilesLoader/FilesLoaderFactory): it does real HTTP
// against BaseEndpoint. A path (backslashes become '/') ending in '/' asks for that folder's listing, a JSON array of
// {"Name","DateTime"}; any other path downloads that file's bytes.
using System.Net.Http;
using System.Text.Json;
using HistoryGateway.Client.Models.Cache;

namespace HistoryGateway.Client.Business.Http;

public class QCacheClient : IDisposable
{
    private static readonly JsonSerializerOptions JsonOptions = new() { PropertyNameCaseInsensitive = true };

    private readonly HttpClient httpClient;

    /// <summary>The server's base URL, e.g. the vendor's "Gateway endpoint" setting.</summary>
    public string BaseEndpoint { get; }

    public QCacheClient(string baseEndpoint)
    {
        this.BaseEndpoint = baseEndpoint;
        this.httpClient = new HttpClient { Timeout = TimeSpan.FromSeconds(100) };
    }

    public QOperationResult<QCacheNodeInfo[]> GetNodes(string path, CancellationToken cancellation)
    {
        try
        {
            using var response = this.httpClient.GetAsync(this.BuildUri(path), cancellation).GetAwaiter().GetResult();
            var text = response.Content.ReadAsStringAsync(cancellation).GetAwaiter().GetResult();
            if (!response.IsSuccessStatusCode)
                return QOperationResult<QCacheNodeInfo[]>.Fail($"{(int)response.StatusCode} {response.ReasonPhrase}: {text}");

            return QOperationResult<QCacheNodeInfo[]>.Success(JsonSerializer.Deserialize<QCacheNodeInfo[]>(text, JsonOptions));
        }
        catch (Exception ex)
        {
            return QOperationResult<QCacheNodeInfo[]>.Fail(ex.Message);
        }
    }

    /// <summary>Returns the file in a seekable stream, or null with the error text.</summary>
    public Stream DownloadFile(string path, out string error, CancellationToken cancellation)
    {
        error = null;
        try
        {
            using var response = this.httpClient.GetAsync(this.BuildUri(path), cancellation).GetAwaiter().GetResult();
            var bytes = response.Content.ReadAsByteArrayAsync(cancellation).GetAwaiter().GetResult();
            if (!response.IsSuccessStatusCode)
            {
                error = $"{(int)response.StatusCode} {response.ReasonPhrase}";
                return null;
            }

            return new MemoryStream(bytes, writable: false);
        }
        catch (Exception ex)
        {
            error = ex.Message;
            return null;
        }
    }

    private Uri BuildUri(string path)
    {
        var relative = string.Join("/", path.Replace('\\', '/').Split('/').Select(Uri.EscapeDataString));
        return new Uri(this.BaseEndpoint.TrimEnd('/') + "/" + relative);
    }

    public void Dispose() => this.httpClient.Dispose();
}
