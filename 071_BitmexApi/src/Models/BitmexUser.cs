/*
 * Holds a user's id, names, username and email as read from JSON, each set only through
 * deserialization.
 */
using Newtonsoft.Json;
using System;

namespace Bitmex.Api.Models
{
    public class BitmexUser
    {
        /// <summary>
        /// Id is non-nullable, so a payload without it gives 0.
        /// </summary>
        [JsonProperty(PropertyName = "id")]
        public Int64 Id { get; private set; }

        [JsonProperty(PropertyName = "firstname")]
        public String FirstName { get; private set; }

        [JsonProperty(PropertyName = "lastname")]
        public String LastName { get; private set; }

        [JsonProperty(PropertyName = "username")]
        public String UserName { get; private set; }

        [JsonProperty(PropertyName = "email")]
        public String Email { get; private set; }
    }
}
