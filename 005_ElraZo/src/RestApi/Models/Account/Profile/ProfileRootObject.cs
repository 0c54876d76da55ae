using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Account.Profile
{
    /// <summary>
    ///     Root object to return a Profile RestApi request
    /// </summary>
    public sealed class ProfileRootObject
    {
        /// <summary>
        /// C# Model Constructor
        /// </summary>
        public ProfileRootObject()
        {
        }

        /// <summary>
        /// Profile
        /// </summary>
        [JsonPropertyName("profile")]
        public Profile Profile { get; set; }
    }
}
