/*
 * Base payload that writes a "name" field.
 */
using System.Text.Json.Serialization;

namespace QuaroTro.API.Infrastructure;

internal abstract class NamedPayload
{
    private string name_Field;

    [JsonPropertyName("name")]
    public string Name
    {
        get
        {
            return name_Field;
        }
        set
        {
            name_Field = value;
        }
    }

    /// <summary>
    /// Every new payload starts with the literal "&lt;name&gt;", which is sent unless a caller
    /// replaces Name.
    /// </summary>
    public NamedPayload()
    {
        Name = "<name>";
    }
}
