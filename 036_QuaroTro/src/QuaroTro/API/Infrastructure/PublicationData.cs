/*
 * Wraps a "data" payload; IsSnapshot has no JSON name and only an internal setter.
 */
using System.Text.Json.Serialization;

namespace QuaroTro.API.Infrastructure;

internal class PublicationData<TData>
{
    [JsonPropertyName("data")]
    public TData Data { get; set; }

    public bool IsSnapshot { get; internal set; }
}
