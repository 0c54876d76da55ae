using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Exception
{
    /// <summary>
    /// Error Fault
    /// </summary>
    public sealed class Fault
    {
        /// <summary>
        /// C# Model Constructor
        /// </summary>
        public Fault()
        {
        }

        /// <summary>
        /// Gets or Sets FaultString
        /// </summary>
        [JsonPropertyName("faultstring")]
        public string FaultString { get; set; }

        /// <summary>
        /// Gets or Sets Detail
        /// </summary>
        [JsonPropertyName("detail")]
        public Detail Detail { get; set; }
    }
}
