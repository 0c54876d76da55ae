using System;

namespace BellaVio.API
{
    /// <summary>Unix-millisecond times of the back-end's records (absent helper, written from its callers).</summary>
    internal static class TimeConverter
    {
        /// <summary>Null gives default(DateTime); otherwise the UTC time of the Unix milliseconds.</summary>
        internal static DateTime FromUnixTime(long? milliseconds)
            => milliseconds.HasValue ? DateTimeOffset.FromUnixTimeMilliseconds(milliseconds.Value).UtcDateTime : default;
    }

    /// <summary>Parts of a symbol id "EXCHANGE:SYMBOL" (absent helper, written from its callers).</summary>
    internal enum SymbolFormat
    {
        Separator
    }

    internal static class SymbolFormatExtensions
    {
        /// <summary>The separator is ':' as the part's own SplitSymbolId and ExchangeSymbol.SymbolId use it.</summary>
        internal static string Get(this SymbolFormat part) => part switch
        {
            SymbolFormat.Separator => ":",
            _ => throw new ArgumentOutOfRangeException(nameof(part))
        };
    }
}

namespace BellaVio.Lib
{
    internal static class TimeExtensions
    {
        /// <summary>The part's ResponseExtensions.ToDateTime (Unix milliseconds, UTC), as ValratecModels calls it.</summary>
        internal static DateTime ToDateTime(this long? milliseconds) => global::BellaVio.Internal.ResponseExtensions.ToDateTime(milliseconds);
    }
}
