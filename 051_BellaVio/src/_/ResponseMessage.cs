/*
 * Reply message linked to a request through MIdRef. It counts as failed when Error or
 * InvalidMessage holds text, and in that case it builds a one-line error text.
 */
#nullable enable
using System.Text;
using Newtonsoft.Json;

namespace 낭;

internal class ResponseMessage : MessageBase
{
    [JsonProperty("MID_REF")]
    public long MIdRef { get; set; }
    [JsonProperty("ERROR")]
    public string? Error { get; set; }
    [JsonProperty("INVALID_MESSAGE")]
    public string? InvalidMessage { get; set; }

    public string FormattedError
    {
        get
        {
            if (IsSuccess)
            {
                return string.Empty;
            }

            // Starts with Message followed by the string from a.v.낒냫(). InvalidMessage takes
            // precedence over Error when both are set, and the text always ends with a period.
            StringBuilder sb = new StringBuilder().Append(Message).Append(a.v.낒냫());
            if (InvalidMessage != null)
            {
                sb.Append(a.v.낒넀());
                sb.Append(InvalidMessage);
            }
            else if (Error != null)
            {
                sb.Append(Error);
            }

            sb.Append('.');
            return sb.ToString();
        }
    }

    /// <summary>
    /// Null and empty values both count as absent for Error and InvalidMessage.
    /// </summary>
    public bool IsSuccess
    {
        get
        {
            if (string.IsNullOrEmpty(Error))
            {
                return string.IsNullOrEmpty(InvalidMessage);
            }

            return false;
        }
    }
}
