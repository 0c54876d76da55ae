/*
 * Request body with email, MAC address, and first and last name under camel-case JSON keys; the
 * constructor sets only the email.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.API.REST
{
    internal class DxFeedUserInfo
    {
        [JsonProperty("email")]
        public string Email { get; set; }

        [JsonProperty("macAddress")]
        public string MacAddress { get; set; }

        [JsonProperty("firstName")]
        public string FirstName { get; set; }

        [JsonProperty("lastName")]
        public string LastName { get; set; }

        public DxFeedUserInfo(string email)
        {
            this.Email = email;
        }
    }
}
