/*
 * Wraps an API result with its error and merges paged responses. Both public Combine methods
 * concatenate the contents of two responses and keep the first non-null error, so partial data
 * survives alongside an error.
 */
using BinanceAPI.Models;
using BinanceAPI.Models.Trading;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BinanceAPI.Clients.Models
{
    public class BinanceResponse<TContent>
    {
        /// <summary>
        /// API result
        /// </summary>
        public TContent Content { get; internal set; }

        /// <summary>
        /// Error information
        /// </summary>
        public BinanceError Error { get; internal set; }

        public static BinanceResponse<T[]> Combine<T>(
            BinanceResponse<T[]> response1,
            BinanceResponse<T[]> response2)
        {
            // Content is never null here: two null contents give an empty array.
            return new BinanceResponse<T[]>
            {
                Content = Combine(response1?.Content, response2?.Content).ToArray(),
                Error = response1?.Error ?? response2?.Error,
            };
        }

        public static BinanceResponse<BinanceCancelAllOrdersResult> Combine(
            BinanceResponse<BinanceCancelAllOrdersResult> response1,
            BinanceResponse<BinanceCancelAllOrdersResult> response2)
        {
            // Only Orders are merged into a fresh result object.
            return new BinanceResponse<BinanceCancelAllOrdersResult>
            {
                Content = new BinanceCancelAllOrdersResult
                {
                    Orders = Combine(response1?.Content?.Orders, response2?.Content?.Orders).ToArray(),
                },

                Error = response1?.Error ?? response2?.Error,
            };
        }

        /// <summary>
        /// Null inputs act as empty: [a, b] with null gives [a, b], and null with null gives an
        /// empty array; ToArray in the callers copies the result.
        /// </summary>
        private static IEnumerable<T> Combine<T>(
            IEnumerable<T> enumerable1,
            IEnumerable<T> enumerable2)
        {
            if (enumerable1 == null)
                return enumerable2 ?? Array.Empty<T>();

            if (enumerable2 == null)
                return enumerable1;

            return enumerable1.Concat(enumerable2);
        }
    }
}
