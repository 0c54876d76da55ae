/*
 * Holds two helpers. One parses JSON without throwing and reports success as a bool; the other
 * maps a Coinbase level-2 side to the platform's quote side.
 */
using System;
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer;
using CoinbaseProVendor.API;
using TradingPlatform.BusinessLayer.Integration;

namespace CoinbaseProVendor
{
    public static class Extension
    {
        /// <summary>
        /// Any exception, such as malformed JSON or a type mismatch, makes it return false with
        /// result set to default(T). The StringEnumConverter lets enum values be read by name.
        /// </summary>
        public static bool TryDeserializeObject<T>(this string json, out T result)
        {
            try
            {
                result = JsonConvert.DeserializeObject<T>(json, new Newtonsoft.Json.Converters.StringEnumConverter());
            }
            catch (Exception)
            {
                result = default;
                return false;
            }

            return true;

        }

        public static QuotePriceType ToTerminal(this CoinbaseLevel2Type type)
        {
            if (type == CoinbaseLevel2Type.Bid)
                return QuotePriceType.Bid;
            // Any value other than Bid maps to Ask.
            return QuotePriceType.Ask;           
        }

    }
}
