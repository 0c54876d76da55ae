/*
 * Code-and-message part shared by responses; Result<T> extends it with the payload.
 */
using Newtonsoft.Json;

namespace KuCoinVendor.API.SpotExchange.Models
{
    class Error
    {
        int code;
        
        [JsonProperty("code")]
        public int Code
        {
            get { return code; }
            set { code = value; }
        }

        string message;

        [JsonProperty("msg")]
        public string Message
        {
            get { return message; }
            set { message = value; }
        }

        /// <summary>
        /// With code 5 and message "bad", this gives "[5] bad"; a null message gives null.
        /// </summary>
        public string FormattedMessage => Message == null ? null : $"[{Code}] {Message}";

        /// <summary>
        /// Success is the single code 200000; anything else, including 0 when "code" is absent, is
        /// failure.
        /// </summary>
        public bool IsSuccess => Code == 200000;
    }
}
