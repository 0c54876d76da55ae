/*
 * Maps a reply whose outcome comes from an explicit "success" flag plus an "error" text.
 */
using System.Text.Json.Serialization;

namespace QuaroTro.API.Infrastructure;

internal class ApiResponse
{
    [JsonPropertyName("success")]
    public bool IsSuccess { get; set; }

    [JsonPropertyName("error")]
    public string Error { get; set; }
}
