/*
 * Base for the timestamped queries: each instance stamps itself once at construction and carries a
 * fixed recvWindow.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceQueryParams
    {
        [AliasAs("timestamp")]
        public long Timestamp { get; }

        [AliasAs("recvWindow")]
        public long RequestTimeout { get; }

        /// <summary>
        /// Shared by every instance; it must be assigned before any subclass is constructed.
        /// </summary>
        public static Func<long> GetTimestampFunc { get; set; }

        public BinanceQueryParams()
        {
            // Invoking an unassigned delegate throws NullReferenceException. The stamp is taken
            // now, so a reused instance keeps its old time.
            Timestamp = GetTimestampFunc();
            // Fixed at 60000 for every request, with no setter to override it.
            RequestTimeout = 60000;
        }
    }
}
