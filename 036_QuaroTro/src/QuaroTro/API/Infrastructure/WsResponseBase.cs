/*
 * Base for socket replies; success is derived, and is true whenever Error is null or empty.
 */
using System.Text.Json.Serialization;

namespace QuaroTro.API.Infrastructure;

internal abstract class WsResponseBase
{
    [JsonPropertyName("id")]
    public long Id { get; set; }

    public string Error { get; set; }

    public bool IsSuccess => string.IsNullOrEmpty(Error);
}
