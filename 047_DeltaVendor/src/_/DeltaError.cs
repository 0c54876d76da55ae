/*
 * Maps a JSON error carrying a code and a context of schema errors, and builds a readable message
 * from them. FormattedError brackets the code, then appends the formatted text of the first schema
 * error only.
 */
using System.Text;
using System.Text.Json.Serialization;
namespace 냶;

internal class DeltaError
{
    [JsonPropertyName("code")]
    public string Code { get; set; }
    [JsonPropertyName("context")]
    public DeltaErrorContext Context { get; set; }
    public string FormattedError
    {
        get
        {
            var sb = new StringBuilder();

            if (!string.IsNullOrEmpty(Code))
                sb.Append('[').Append(Code).Append(']').Append(' ');

            // A null context, a null array or an empty array leaves only the code part, so Code
            // "e1" gives "[e1] " with its trailing space.
            if (Context?.SchemaErrors?.FirstOrDefault() is { } error)
                sb.Append(error.FormattedErrorSb);

            return sb.ToString();
        }
    }
}

internal class DeltaErrorContext
{
    [JsonPropertyName("schema_errors")]
    public DeltaSchemaError[] SchemaErrors { get; set; }
}

internal class DeltaSchemaError
{
    [JsonPropertyName("code")]
    public string Code { get; set; }
    [JsonPropertyName("message")]
    public string Message { get; set; }
    [JsonPropertyName("param")]
    public string Parameter { get; set; }
    /// <summary>
    /// Returns the builder rather than a string so DeltaError can append it directly; without a
    /// parameter the text ends in a space.
    /// </summary>
    public StringBuilder FormattedErrorSb
    {
        get
        {
            var sb = new StringBuilder();

            if (!string.IsNullOrEmpty(Code))
                sb.Append('[').Append(Code).Append(']').Append(' ');

            if (!string.IsNullOrEmpty(Message))
                sb.Append(Message).Append(' ');

            if (!string.IsNullOrEmpty(Parameter))
                sb.Append(a.x.냓()).Append(Parameter).Append(a.x.냷());
            return sb;
        }
    }
}
