/*
 * Carries one order book message from JSON, with ask and bid levels as nested double arrays and a
 * numeric timestamp that becomes a DateTime each time Time is read.
 */
using System.Diagnostics.CodeAnalysis;
using System.Text.Json.Serialization;

namespace DeltaVendor
{
    [SuppressMessage("Style", "IDE0032:편의 속성을 자동 구현으로 변환", Justification = "<보류 중>")]
    internal class DeltaOrderBookMessage
    {
        private const string Snapshot = "snapshot";

        [JsonPropertyName("action")]
        public string Action;

        [JsonPropertyName("asks")]
        public double[][] Asks { get; set; }

        [JsonPropertyName("bids")]
        public double[][] Bids { get; set; }

        [JsonPropertyName("timestamp")]
        public long Timestamp;

        public DateTime Time => DeltaConverter.FromTimestamp(Timestamp);

        /// <summary>
        /// Ordinal, case-sensitive match against "snapshot", so any other action, including null,
        /// counts as not a snapshot.
        /// </summary>
        internal bool IsSnapshot => Action == Snapshot;
    }
}
