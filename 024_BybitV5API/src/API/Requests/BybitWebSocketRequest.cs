/*
 * WebSocket request envelope holding an operation, an optional header and arguments. The
 * constructor gives each instance a fresh GUID string as reqId, which callers can overwrite.
 */
using System;
using System.Text.Json.Serialization;
using BybitV5API.API.Models;

namespace BybitV5API.API.Requests;

public sealed class BybitWebSocketRequest {
    [JsonPropertyName("reqId")] public string? Id { get; set; }

    [JsonPropertyName("op")] public string? Op { get; set; }

    [JsonPropertyName("header")]
    public BybitWebSocketHeader? Header { get; set; }

    [JsonPropertyName("args")] public object[]? Args { get; set; }
    public BybitWebSocketRequest() { Id = Guid.NewGuid().ToString(); }
}
