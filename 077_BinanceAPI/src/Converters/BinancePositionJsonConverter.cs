/*
 * Turns a JSON object into a BinancePosition, accepting either a layout with short abbreviated
 * keys or one with full property names. The reader's current value is loaded whole as a JObject,
 * and the presence of the key "s" alone picks the mapping. Serializing writes nothing, so only
 * reading has an effect.
 */
using System;
using BinanceAPI.Models.Trading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BinanceAPI.Converters
{
    /// <summary>
    /// Converter for Binance Futures response parameters.
    /// </summary>
    public class BinancePositionJsonConverter : JsonConverter<BinancePosition>
    {
        /// <summary>
        /// Writing is not supported; nothing is written.
        /// </summary>
        /// <param name="writer"></param>
        /// <param name="value"></param>
        /// <param name="serializer"></param>
        public override void WriteJson(JsonWriter writer, BinancePosition? value, JsonSerializer serializer)
        {
        }

        /// <summary>
        /// Converts the data structure to Position data.
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="objectType"></param>
        /// <param name="existingValue"></param>
        /// <param name="hasExistingValue"></param>
        /// <param name="serializer"></param>
        /// <returns></returns>
        public override BinancePosition? ReadJson(JsonReader reader, Type objectType, BinancePosition? existingValue, bool hasExistingValue, JsonSerializer serializer)
        {
            // Any exception while loading or converting, such as a value that cannot become the
            // requested numeric type, lands in the empty catch, and the method then returns null.
            try
            {
                var data = serializer.Deserialize<JObject>(reader);

                if (data == null)
                {
                    return null;
                }

                // When "s" is present the short layout wins, even if long-named keys also appear.
                if (data.ContainsKey("s"))
                {
                    // An absent key gives null through the null-conditional access, so its
                    // property stays null rather than zero; Leverage, LiquidationPrice,
                    // MaxNotional and UpdateTime are never set here.
                    return new BinancePosition
                    {
                        Symbol = data["s"]?.Value<string>(),
                        UnrealizedProfit = data["up"]?.Value<double>(),
                        MarginType = data["mt"]?.Value<string>(),
                        EntryPrice = data["ep"]?.Value<double>(),
                        PositionSide = data["ps"]?.Value<string>(),
                        Amount = data["pa"]?.Value<double>()
                    };
                }
                else
                {
                    // Without "s" every property is read, including leverage, liquidation price,
                    // maximum notional and update time, with missing keys again left null.
                    return new BinancePosition
                    {
                        Symbol = data["symbol"]?.Value<string>(),
                        UnrealizedProfit = data["unRealizedProfit"]?.Value<double>(),
                        Leverage = data["leverage"]?.Value<int>(),
                        MarginType = data["marginType"]?.Value<string>(),
                        EntryPrice = data["entryPrice"]?.Value<double>(),
                        LiquidationPrice = data["liquidationPrice"]?.Value<double>(),
                        MaxNotional = data["maxNotionalValue"]?.Value<double>(),
                        PositionSide = data["positionSide"]?.Value<string>(),
                        Amount = data["positionAmt"]?.Value<double>(),
                        UpdateTime = data["updateTime"]?.Value<long>()
                    };
                }
            }
            catch
            {
            }

            return null;
        }
    }
}
