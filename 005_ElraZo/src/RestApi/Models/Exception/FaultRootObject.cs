using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Exception
{
    /// <summary>
    /// Fault
    /// </summary>
    public sealed class FaultRootObject
    {
        /// <summary>
        /// C# Model Constructor
        /// </summary>
        public FaultRootObject()
        {
        }

        /// <summary>
        /// Gets or Sets Fault
        /// </summary>
        [JsonPropertyName("fault")]
        public Fault Fault { get; set; }
    }
}
