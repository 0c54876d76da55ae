using ElraZo.JsonConverters;
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Account.Position
{
    /// <summary>
    ///     Root Object for Positions Request
    /// </summary>
    public sealed class PositionsRootObject
    {
        /// <summary>
        /// C# Model Constructor
        /// </summary>
        public PositionsRootObject()
        {
        }

        /// <summary>
        /// Object representing the status of open positions for the account.
        /// </summary>
        [JsonPropertyName("positions")]
        [JsonConverter(typeof(StringNullToObjectConverter<Positions>))]
        public Positions Positions { get; set; }
    }
}
