/*
 * Holds the status envelope of a Bybit WebSocket operation reply and builds an error text prefixed
 * with the operation name.
 */
using System.Text;
using System.Text.Json.Serialization;

namespace BybitV5API.API.Responses
{
    public class BybitWebSocketResponse
    {
        private const char LEFT_BRACKET = '[';
        private const char RIGHT_BRACKET = ']';
        private const char WHITESPACE = ' ';
        private const char DOT_CHAR = '.';

        [JsonPropertyName("success")]
        public bool IsSuccess { get; set; }

        [JsonPropertyName("ret_msg")]
        public string Message { get; set; }

        /// <summary>
        /// Both retMsg and ret_msg write the same field, so whichever the reply lists later wins.
        /// </summary>
        [JsonPropertyName("retMsg")]
        public string ReturnMessage { get => Message; set => Message = value; }

        [JsonPropertyName("op")]
        public string Op { get; set; }

        [JsonPropertyName("reqId")]
        public string RequestId { get; set; }

        [JsonPropertyName("retCode")]
        public int? Code
        {
            get => code; 
            // A retCode of zero forces IsSuccess true and any other code leaves it untouched, so
            // the result can depend on whether success comes before or after retCode.
            set
            {
                code = value;
                if (code == 0)
                    IsSuccess = true;
            }
        }

        public string FormattedError
        {
            get
            {
                if (IsSuccess)
                    return string.Empty;

                var sb = new StringBuilder();

                // The prefix is the op value, for example "[auth] ", not the code.
                if (Op != null)
                    sb.Append(LEFT_BRACKET).Append(Op).Append(RIGHT_BRACKET).Append(WHITESPACE);

                if (Message != null)
                    sb.Append(Message).Append(DOT_CHAR);

                return sb.ToString();
            }
        }

        private int? code;
    }
}
