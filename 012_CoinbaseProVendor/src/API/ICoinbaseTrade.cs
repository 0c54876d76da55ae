using System;

namespace CoinbaseProVendor.API
{
    
    /// <summary>
    /// Read-only trade view. Only the setter for ProductId sits on the class.
    /// </summary>
    public interface ICoinbaseTrade
    {        
        /// <summary>
        /// The Time of the trade
        /// </summary>
        DateTime Time { get; }

        /// <summary>
        /// The unique ID of the trade.
        /// </summary>
        long TradeId { get; }

        /// <summary>
        /// The price of the trade
        /// </summary>
        double Price { get; }

        /// <summary>
        /// The size of the trade
        /// </summary>
        double Size { get; }

        /// <summary>
        /// The aggressing side of the trade
        /// </summary>
        string Side { get; }

        /// <summary>
        /// Filled in by the caller after reading, not from the JSON.
        /// </summary>
        string ProductId { get; }
    }
}
