using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Exception
{
    /// <summary>
    /// Error list
    /// </summary>
    public sealed class Errors
    {
        /// <summary>
        /// C# Model Constructor
        /// </summary>
        public Errors()
        {
        }

        /// <summary>
        /// Gets or Sets Error
        /// </summary>
        [JsonPropertyName("error")]
        public string[] Error { get; set; }
    }
}
