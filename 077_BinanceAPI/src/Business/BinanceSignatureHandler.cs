/*
 * Serves as an HttpClient message handler that adds the API key header to each outgoing request
 * and signs query strings with HMAC-SHA256. SendAsync first turns percent-escaped brackets and
 * commas back into literal characters for the listed method and path pairs. Then, unless the path
 * is excluded, it signs the query and appends the result as the signature parameter, so the
 * signature covers the query text in its final form. The static CalculateSignature is also used by
 * the account stream adapter to sign WebSocket parameters. When a logger is present, non-GET
 * requests are logged together with their response and body.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using StreamConnectionManager.Abstractions;

namespace BinanceAPI.Business;

public class BinanceSignatureHandler : HttpClientHandler
{
    private record NonEncodedEndpoint(HttpMethod Method, string Endpoint);

    readonly IDebugLogger logger;
    readonly string apiKey;
    readonly string secretKey;

    /// <summary>
    /// Paths matched exactly; a request to one of these is sent without a signature even when it
    /// has a query.
    /// </summary>
    static readonly HashSet<string> excludedEndpoints = new HashSet<string>
    {  
        "/api/v3/userDataStream"
    };
    /// <summary>
    /// Method and path-substring pairs whose array-style query values are sent with literal
    /// brackets and commas.
    /// </summary>
    static readonly HashSet<NonEncodedEndpoint> nonEncodedEndpoints = new()
    {
        new NonEncodedEndpoint(HttpMethod.Delete, "/fapi/v1/batchOrders")
    };

    public BinanceSignatureHandler(IDebugLogger logger, string apiKey, string secretKey)
    {
        this.logger = logger;
        this.apiKey = apiKey;
        this.secretKey = secretKey;
    }

    public static string CalculateSignature(string secretKey, string data)
    {
        var keyBytes = Encoding.UTF8.GetBytes(secretKey);
        var dataBytes = Encoding.UTF8.GetBytes(data);
        using var hmacsha256 = new HMACSHA256(keyBytes);
        var hashBytes = hmacsha256.ComputeHash(dataBytes);
        // Convert.ToHexString produces upper-case hex, so the 32-byte HMAC becomes 64 characters.
        return Convert.ToHexString(hashBytes); // .NET 5 +
    }

    protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
    {
        // add headers
        request.Headers.Add("X-MBX-APIKEY", apiKey);

        // This runs before signing, so the signature is computed over the unescaped form; for
        // example, %5B1%2C2%5D becomes [1,2].
        if (request.RequestUri is not null && nonEncodedEndpoints.Any(i => i.Method == request.Method && request.RequestUri.AbsolutePath.Contains(i.Endpoint)))
        {
            string exportStringAsNonEncodedJson = request.RequestUri.ToString()
                .Replace("%5B", "[")
                .Replace("%5D", "]")
                .Replace("%2C", ",");

            // set back non-encoded json content
            request.RequestUri = new Uri(exportStringAsNonEncodedJson);
        }

        if (!string.IsNullOrEmpty(request.RequestUri.Query) && !excludedEndpoints.Contains(request.RequestUri.AbsolutePath))
        {
            // append signature
            var query = request.RequestUri.Query.Substring(1);
            var signature = this.EncryptData(query);
            request.RequestUri = new Uri(request.RequestUri.AbsoluteUri + "&signature=" + signature);
        }

        if (logger is not null && request.Method != HttpMethod.Get)
        {
            this.logger.Log($"http request: {request.Method} {request.RequestUri}");

            var response = await base.SendAsync(request, cancellationToken);

            this.logger.Log($"http response: {response}");

            // The body is read here only so that it can be logged; the same response object is
            // then returned to the caller.
            var content = await response.Content.ReadAsStringAsync(cancellationToken);

            this.logger.Log("http response content: " + content);
            return response;
        }
        else
            return await base.SendAsync(request, cancellationToken);
    }

    private string EncryptData(string data)
    {
        return CalculateSignature(this.secretKey, data);
    }
}
