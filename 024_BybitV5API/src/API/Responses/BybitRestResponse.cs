/*
 * Holds the retCode and retMsg envelope of a Bybit REST reply and builds a readable error text
 * from it.
 */
using System.Text;
using System.Text.Json.Serialization;

namespace BybitV5API.API.Responses
{
    public class BybitRestResponse
    {
        private const char LEFT_BRACKET = '[';
        private const char RIGHT_BRACKET = ']';
        private const char WHITESPACE = ' ';
        private const char DOT_CHAR = '.';

        private const short SUCCESS_CODE = 0;

        [JsonPropertyName("retCode")]
        public int? Code { get; set; }

        [JsonPropertyName("retMsg")]
        public string Message { get; set; }

        public string FormattedError
        {
            get
            {
                if (IsSuccess)
                    return string.Empty;

                var sb = new StringBuilder();

                // For example, code 10001 with message "params error" yields "[10001] params
                // error."; with both null the text is empty, as on success.
                if (Code.HasValue)
                    sb.Append(LEFT_BRACKET).Append(Code).Append(RIGHT_BRACKET).Append(WHITESPACE);

                if (Message != null)
                    sb.Append(Message).Append(DOT_CHAR);

                return sb.ToString();
            }
        }

        /// <summary>
        /// A missing retCode counts as failure, since a null Code never equals zero.
        /// </summary>
        public bool IsSuccess => Code == SUCCESS_CODE;
        public string OriginRequest { get; set; }
    }
}
