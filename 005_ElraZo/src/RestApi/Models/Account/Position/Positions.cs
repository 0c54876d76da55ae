using System.Text.Json.Serialization;
using ElraZo.JsonConverters;

namespace ElraZo.RestApi.Models.Account.Position
{
    /// <summary>
    ///     Respond to Positions Request
    /// </summary>
    public sealed class Positions
    {
        /// <summary>
        /// C# Model Constructor
        /// </summary>
        public Positions()
        {
        }

        /// <summary>
        /// Gets or Sets the array of Position Model
        /// </summary>
        [JsonPropertyName("position")]
        [JsonConverter(typeof(NewtonJsonArrayToJsonArray<Position>))]
        public Position[] Position { get; set; }
    }
}
