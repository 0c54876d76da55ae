/*
 * Error carried by CoinbaseWebsocketResult, holding a message and an integer status code that
 * stays 0 when never set. It has no JsonProperty attributes, so Newtonsoft binds JSON keys that
 * match the property names, ignoring case.
 */
using Newtonsoft.Json;

namespace CoinbaseProVendor.Models
{
    class CoinbaseServiceError
    {
        /// <summary>
        /// The error message
        /// </summary>
        public string ErrorMessage 
        {
            get
            {
                return errorMessage;
            }
            set
            {
                errorMessage = value;
            }
        }
        private string errorMessage;

        public int StatusCode
        {
            get
            {
                return statusCode;
            }
            set
            {
                statusCode = value;
            }
        }
        private int statusCode;
    }
}
