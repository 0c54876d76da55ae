using System.Runtime.Serialization;
using BinanceAPI.Models.Trading;
using Refit;

namespace BinanceAPI.Models
{
    /// <summary>
    /// Shares Code and Message with BinanceResult.
    /// </summary>
    [DataContract]
    public class BinanceError : BinanceResult
    {
        /// <summary>
        /// Write-only: an incoming "error" field is copied into Message, so both payload shapes
        /// fill one property.
        /// </summary>
        [DataMember(Name = "error")]
        internal string Error { set => Message = value; }

        /// <summary>
        /// Formats as "code: message", e.g. "-1021: Timestamp outside recvWindow".
        /// </summary>
        public static string Format(BinanceError error)
        {
            return $"{error.Code}: {error.Message}";
        }

        /// <summary>
        /// A result carrying the exchange's refusal (one order of a batch) in the same form.
        /// </summary>
        public static string Format(BinanceResult result)
        {
            return $"{result.Code}: {result.Message}";
        }

        public override string ToString()
        {
            return Format(this);
        }
    }
}
