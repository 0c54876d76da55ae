using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Exception
{
    /// <summary>
    /// Error Detail
    /// </summary>
    public sealed class Detail
    {
        /// <summary>
        /// C# Model Constructor
        /// </summary>
        public Detail()
        {
        }

        /// <summary>
        /// Gets or Sets ErrorCode
        /// </summary>
        [JsonPropertyName("errorcode")]
        public string ErrorCode { get; set; }
    }
}
