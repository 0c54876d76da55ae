/*
 * Settable best prices plus read-only product and time for a quote.
 */
using System;

namespace CoinbaseProVendor.API
{
    public interface ICoinbaseQuote
    {
        double Ask { get; set; }

        double Bid { get; set; }

        string ProductId { get; }

        DateTime Time { get; }
    }
}
