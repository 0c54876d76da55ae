/*
 * Builds the instrument, order type and price fields of an order request, which Newtonsoft.Json
 * serializes under the exchange's field names. The private constructor means instances come only
 * from Limit or Market. Limit converts the price to a string through CryptoComConverter, while
 * Market leaves Price null.
 */
using CryptoComVendor.API.Enums;
using CryptoComVendor.Entity;
using Newtonsoft.Json;
using CryptoComVendor.API.Interfaces;

namespace CryptoComVendor.API.Requests
{
    /// <summary>
    /// Symbol, order type and price of an order request
    /// </summary>
    internal class CryptoComOrderTypeParameters
    {
        private readonly ICryptoComSymbol _symbol;

        /// <summary>
        /// The id is read through the stored symbol each time it is serialized, so the symbol given
        /// to a factory must not be null.
        /// </summary>
        [JsonProperty("instrument_name")]
        internal string SymbolId => _symbol.Id;

        [JsonProperty("type")]
        public CryptoComOrderType Type { get; private set; }

        [JsonProperty("price")]
        public string Price { get; private set; }

        private CryptoComOrderTypeParameters(ICryptoComSymbol symbol)
        {
            _symbol = symbol;
        }

        /// <summary>
        /// Limit order at the given price
        /// </summary>
        internal static CryptoComOrderTypeParameters Limit(ICryptoComSymbol symbol, double price)
        {
            return new CryptoComOrderTypeParameters(symbol)
            {
                Price = CryptoComConverter.Convert(price),
                Type = CryptoComOrderType.Limit
            };
        }

        /// <summary>
        /// Market order
        /// </summary>
        internal static CryptoComOrderTypeParameters Market(ICryptoComSymbol symbol)
        {
            return new CryptoComOrderTypeParameters(symbol)
            {
                Type = CryptoComOrderType.Market
            };
        }
    }
}
