/*
 * Request body for the login call, carrying user name, password, device id, application id and a
 * verify key under the JSON keys shown.
 */
using System.Reflection;
using Newtonsoft.Json;

namespace ProjectXVendor.API.REST.Requests
{
    [Obfuscation(Exclude = true)]
    class ProjectXLoginRequest
    {
        /// <summary>
        /// A string left null is written as JSON null unless the serializer settings drop null
        /// values.
        /// </summary>
        [JsonProperty("userName")]
        public string UserName
        {
            get;
            set;
        }

        [JsonProperty("password")]
        public string Password
        {
            get;
            set;
        }

        [JsonProperty("deviceId")]
        public string DeviceId
        {
            get;
            set;
        }

        [JsonProperty("appId")]
        public string AppId
        {
            get;
            set;
        }

        [JsonProperty("verifyKey")]
        public string VerifyKey
        {
            get;
            set;
        }
    }
}
