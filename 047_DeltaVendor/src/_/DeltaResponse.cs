/*
 * Base of a JSON reply, with a success flag and an error. FormattedError returns an assigned
 * non-empty message first, else the error's formatted text, else an empty string.
 */
using System.Text.Json.Serialization;
namespace 냶;

internal class DeltaResponse
{
    [JsonPropertyName("success")]
    public bool IsSuccess { get; set; }
    [JsonPropertyName("error")]
    public DeltaError Error { get; set; }
    public string FormattedError
    {
        get
        {
            if (!string.IsNullOrEmpty(formattedError))
                return formattedError;

            if (Error != null)
                return Error.FormattedError;
            
            return string.Empty;
        }
        set => formattedError = value;
    }
    private string formattedError;
}
