using System;
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Account.Position
{
    /// <summary>
    ///     Respond to Position Request
    /// </summary>
    public sealed class Position
    {
        /// <summary>
        /// C# Model Constructor
        /// </summary>
        public Position()
        {
        }

        /// <summary>
        /// The adjusted cost basis amount of the position.
        /// </summary>
        [JsonPropertyName("cost_basis")]
        public float CostBasis { get; set; }

        /// <summary>
        /// Position aquisition date.
        /// </summary>
        [JsonPropertyName("date_acquired")]
        public DateTime DateAcquired { get; set; }

        /// <summary>
        /// Position identifier.
        /// </summary>
        [JsonPropertyName("id")]
        public int Id { get; set; }

        /// <summary>
        /// The number of shares for given security
        /// </summary>
        [JsonPropertyName("quantity")]
        public float Quantity { get; set; }

        /// <summary>
        /// Security symbol code.
        /// </summary>
        [JsonPropertyName("symbol")]
        public string Symbol { get; set; }
    }
}
