/*
 * Common envelope for responses: success flag, status, code, message and error text.
 * FormattedError turns a failed response into one line of text.
 */
namespace Unbroken.WooXVendor
{
    using Newtonsoft.Json;
    using System;
    using System.Text;

    internal class ClientResultData
    {
        [JsonProperty("success")]
        public bool IsSuccess { get; set; }

        [JsonProperty("status")]
        public String Status { get; set; }

        [JsonProperty("code")]
        public String Code { get; set; }

        [JsonProperty("message")]
        public String Message { get; set; }

        [JsonProperty("error")]
        public String Error { get; set; }

        public String FormattedError
        {
            get
            {
                // A successful response always yields empty text, whatever the other fields hold.
                if (this.IsSuccess)
                    return String.Empty;
                StringBuilder format = new StringBuilder();

                // Code wins over Status; code "50" with error "X" and message "Y" gives "[50]
                // X.Y.", and with all fields null a failure still yields empty text.
                String code = this.Code ?? this.Status;

                if (code != null)
                {
                    format.Append('[').Append(code).Append(']').Append(' ');
                }

                if (this.Error != null)
                {
                    format.Append(Error).Append('.');
                }

                if (this.Message != null)
                {
                    format.Append(this.Message).Append('.');
                }

                return format.ToString();
            }
        }
    }
}
