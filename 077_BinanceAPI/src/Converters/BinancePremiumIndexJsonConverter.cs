/*
 * Builds a BinancePremiumIndex from a JSON object in a short-key or a long-key layout, chosen by
 * whether the key "s" exists. Unlike the position converter, missing numeric fields fall back to
 * zero rather than null, and any exception yields null. Serializing writes nothing.
 */
using System;
using System.Globalization;
using BinanceAPI.Models.MarketData;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BinanceAPI.Converters
{
    /// <summary>
    /// Handles conversion of incoming json strings to <see cref="BinancePremiumIndex"/>.
    /// </summary>
    public class BinancePremiumIndexJsonConverter : JsonConverter<BinancePremiumIndex>
    {
        /// <inheritdoc/>
        public override void WriteJson(JsonWriter writer, BinancePremiumIndex? value, JsonSerializer serializer)
        {
        }
        /// <inheritdoc/>
        public override BinancePremiumIndex? ReadJson(JsonReader reader, Type objectType, BinancePremiumIndex? existingValue, bool hasExistingValue, JsonSerializer serializer)
        {
            try
            {
                var data = serializer.Deserialize<JObject>(reader);

                if (data == null)
                {
                    return null;
                }

                // A present "s" selects the short layout even if long-named keys are also there.
                if (data.ContainsKey("s"))
                {
                    // The short layout's funding rate is read as text and parsed with the
                    // invariant culture, so "0.0001" parses with a dot on any locale; a missing or
                    // empty value becomes 0.
                    var fundingRate = data["r"]?.Value<string>();

                    return new BinancePremiumIndex
                    {
                        Time = data["E"]?.Value<long>() ?? 0,
                        Symbol = data["s"]?.Value<string>(),
                        MarkPrice = data["p"]?.Value<decimal>() ?? 0.0M,
                        EstimatedSettlePrice = data["P"]?.Value<decimal>() ?? 0.0M,
                        FundingRate = string.IsNullOrEmpty(fundingRate) ? 0.0M : decimal.Parse(fundingRate, CultureInfo.InvariantCulture),
                        NextFundingTime = data["T"]?.Value<long>() ?? 0
                    };
                }

                // Reached when "s" is absent; the funding rate comes from "lastFundingRate" read
                // directly as a decimal, and only Symbol can be null.
                return new BinancePremiumIndex
                {
                    Time = data["time"]?.Value<long>() ?? 0,
                    Symbol = data["symbol"]?.Value<string>(),
                    MarkPrice = data["markPrice"]?.Value<decimal>() ?? 0.0M,
                    EstimatedSettlePrice = data["estimatedSettlePrice"]?.Value<decimal>() ?? 0.0M,
                    FundingRate = data["lastFundingRate"]?.Value<decimal>() ?? 0.0M,
                    NextFundingTime = data["nextFundingTime"]?.Value<long>() ?? 0
                };
            }
            catch
            {
            }

            // Reached only after an exception is caught, since both layouts return earlier.
            return null;
        }
    }
}
