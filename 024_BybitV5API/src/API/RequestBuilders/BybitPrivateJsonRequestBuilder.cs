/*
 * Private request builder whose payload is an arbitrary Body object sent as JSON. It overrides
 * signing and content so that both use the serialized Body instead of the parameter dictionary.
 */
using System.Net.Http;
using System.Text;
using System.Text.Json;

namespace BybitV5API.API.RequestBuilders {
  public class BybitPrivateJsonRequestBuilder : BybitPrivateRequestBuilder {
    public object? Body { get; init; }

    /// <summary>
    /// Signs timestamp, API key, recvWindow and the Body's JSON whatever the HTTP method. The Body
    /// here is serialized with default options, not with the jsonSerializeOptions that
    /// BuildHttpContent receives.
    /// </summary>
    internal override string GenerateSign(long timestamp, HttpMethod httpMethod) {
      StringBuilder dataToSign = new StringBuilder()
          .Append(timestamp)
          .Append(ApiKey)
          .Append(RecvWindow)
          .Append(JsonSerializer.Serialize(Body));

      return BybitSignGenerator.CreateHexSignature(
          SecretKey, dataToSign.ToString());
    }

    internal override HttpContent BuildHttpContent(
        JsonSerializerOptions? jsonSerializeOptions = null) {
      return new StringContent(
          JsonSerializer.Serialize(Body, jsonSerializeOptions), Encoding.UTF8,
          "application/json");
    }

    public BybitPrivateJsonRequestBuilder(
        string url, string apiKey, string secretKey,
        ushort recvWindow = 60000)
        : base(url, apiKey, secretKey, recvWindow) {}
  }
}
