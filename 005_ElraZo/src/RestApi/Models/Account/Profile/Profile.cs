using System.Text.Json.Serialization;
using ElraZo.JsonConverters;


namespace ElraZo.RestApi.Models.Account.Profile
{
    /// <summary>
    ///     Profile Model
    /// </summary>
    public sealed class Profile
    {
        /// <summary>
        /// C# Model Constructor
        /// </summary>
        public Profile()
        {
        }

        /// <summary>
        /// Identifier of the profile.
        /// </summary>
        [JsonPropertyName("id")]
        public string Id { get; set; }

        /// <summary>
        /// Name of the person that created the account.
        /// </summary>
        [JsonPropertyName("name")]
        public string Name { get; set; }

        /// <summary>
        /// List of brokerage accounts associated with the profile.
        /// </summary>
        [JsonPropertyName("account")]
        [JsonConverter(typeof(NewtonJsonArrayToJsonArray<Account>))]
        public Account[] Account { get; set; }
    }
}
