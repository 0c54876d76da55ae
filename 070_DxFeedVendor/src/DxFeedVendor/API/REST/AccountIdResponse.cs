/*
 * Maps the account-id JSON reply: id and email on success, reason and message on failure.
 */
using System.Text;
using DxFeedVendor.API.Models;
using Newtonsoft.Json;

namespace DxFeedVendor.API.REST
{
    internal class AccountIdResponse
    {
        [JsonProperty("id")]
        public string Id { get; set; }
        [JsonProperty("email")]
        public string Email { get; set; }

        [JsonProperty("reason")]
        public string Reason { get; internal set; }

        [JsonProperty("message")]
        public string Message { get; internal set; }

        /// <summary>
        /// Example: reason R and message M give "[R] M"; a reason alone gives "[R] " with a
        /// trailing space; neither gives an empty string.
        /// </summary>
        public string FormattedError
        {
            get
            {
                var error = new StringBuilder();

                if (!string.IsNullOrEmpty(this.Reason))
                    error.Append('[').Append(this.Reason).Append(']').Append(' ');

                if (!string.IsNullOrEmpty(this.Message))
                    error.Append(this.Message);

                return error.ToString();
            }
        }

        /// <summary>
        /// Only a non-empty message marks an error; a reason without a message does not.
        /// </summary>
        public bool HasError => !string.IsNullOrEmpty(this.Message);

        public AccountIdResponse()
        {
        }
    }
}
