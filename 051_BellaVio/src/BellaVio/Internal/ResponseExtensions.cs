/*
 * Helpers for reading responses: converting epoch milliseconds to UTC, formatting doubles
 * independent of culture, and flattening per-message collections from a response set.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using 낭;

namespace BellaVio.Internal {
    internal static class ResponseExtensions {

        /// <summary>
        /// A null timestamp yields default DateTime rather than throwing; other values count
        /// milliseconds from the Unix epoch.
        /// </summary>
        internal static DateTime ToDateTime(this long? milliseconds) {

            if (!milliseconds.HasValue) {

                return default;
            }
            return DateTimeOffset.FromUnixTimeMilliseconds(milliseconds.Value).UtcDateTime;
        }

        internal static string ToInvariantString(this double value) => value.ToString(CultureInfo.InvariantCulture);

        /// <summary>
        /// Null Messages gives an empty list, and a message whose selector returns null is skipped,
        /// so the result is never null.
        /// </summary>
        internal static IList<TResult> Collect<TMessage, TResult>(this ResponseSet<TMessage> response, Func<TMessage, IEnumerable<TResult>> selector) where TMessage : ResponseMessage, new() {

            List<TResult> results = new List<TResult>();
            if (response.Messages == null) {

                return results;
            }
            foreach (TMessage message in response.Messages) {

                IEnumerable<TResult> items = selector(message);
                if (items != null) {

                    results.AddRange(items);
                }
            }
            return results;
        }
    }
}
