/*
 * Turns one balance JSON object into a BinanceAccountBalance, reading it in one pass from a
 * JObject. The object's shape picks the field names: single-letter keys when "a" is present,
 * otherwise long names that also fill the margin and portfolio fields. Any exception while reading
 * is swallowed and gives null, just as a null token does.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BinanceAPI.Models.Trading;
using System;

namespace BinanceAPI.Converters
{
	public class BinanceAccountBalanceJsonConverter : JsonConverter<BinanceAccountBalance>
	{
        public override void WriteJson(JsonWriter writer, BinanceAccountBalance? value, JsonSerializer serializer)
        {
        }

        public override BinanceAccountBalance? ReadJson(JsonReader reader, Type objectType, BinanceAccountBalance existingValue, bool hasExistingValue, JsonSerializer serializer)
		{
            try
            {
                // Loading the whole object first lets the converter check which keys exist before
                // it maps any of them.
                var jobject = serializer.Deserialize<JObject>(reader);

                if (jobject == null)
					return null;

				// Only the short-key form has "a", so this key alone decides the form; for example
				// {"a":"USDT","f":"1.5"} takes this branch.
				if (jobject.ContainsKey("a"))
				{
					// Asset, Free and Locked stay null when their key is missing, while the two
					// wallet figures fall back to 0.
					return new BinanceAccountBalance()
					{
						Asset = jobject["a"]?.Value<string>(),
						Free = jobject["f"]?.Value<decimal>(),
						Locked = jobject["l"]?.Value<decimal>(),
						WalletBalance = jobject["wb"]?.Value<double>() ?? 0,
						CrossWalletBalance = jobject["cw"]?.Value<double>() ?? 0
					};
				}

				// Each long-name field has the same rule: decimal and long fields stay null when
				// absent, except NetAsset; double and bool fields fall back to 0 or false.
				return new BinanceAccountBalance()
				{
					Asset = jobject["asset"]?.Value<string>(),
					Free = jobject["free"]?.Value<decimal>(),
					Locked = jobject["locked"]?.Value<decimal>(),
					Borrowed = jobject["borrowed"]?.Value<decimal>(),
					Interest = jobject["interest"]?.Value<decimal>(),
					NetAsset = jobject["netAsset"]?.Value<decimal>() ?? 0m,
					WalletBalance = jobject["walletBalance"]?.Value<double>() ?? 0,
					UnrealizedProfit = jobject["unrealizedProfit"]?.Value<double>() ?? 0,
					MarginBalance = jobject["marginBalance"]?.Value<double>() ?? 0,
					MaintMargin = jobject["maintMargin"]?.Value<double>() ?? 0,
					InitialMargin = jobject["initialMargin"]?.Value<double>() ?? 0,
					PositionInitialMargin = jobject["positionInitialMargin"]?.Value<double>() ?? 0,
					OpenOrderInitialMargin = jobject["openOrderInitialMargin"]?.Value<double>() ?? 0,
					CrossWalletBalance = jobject["crossWalletBalance"]?.Value<double>() ?? 0,
					CrossPnl = jobject["crossUnPnl"]?.Value<double>() ?? 0,
					AvailableBalance = jobject["availableBalance"]?.Value<double>() ?? 0,
					MaxWithdrawAmount = jobject["maxWithdrawAmount"]?.Value<double>() ?? 0,
					MarginAvailable = jobject["marginAvailable"]?.Value<bool>() ?? false,
					TotalWalletBalance = jobject["totalWalletBalance"]?.Value<decimal>(),
					CrossMarginAsset = jobject["crossMarginAsset"]?.Value<decimal>(),
					CrossMarginBorrowed = jobject["crossMarginBorrowed"]?.Value<decimal>(),
					CrossMarginFree = jobject["crossMarginFree"]?.Value<decimal>(),
					CrossMarginInterest = jobject["crossMarginInterest"]?.Value<decimal>(),
					CrossMarginLocked = jobject["crossMarginLocked"]?.Value<decimal>(),
					UmWalletBalance = jobject["umWalletBalance"]?.Value<decimal>(),
					UmUnrealizedPnl = jobject["umUnrealizedPNL"]?.Value<decimal>(),
					CmWalletBalance = jobject["cmWalletBalance"]?.Value<decimal>(),
					CmUnrealizedPnl = jobject["cmUnrealizedPNL"]?.Value<decimal>(),
					NegativeBalance = jobject["negativeBalance"]?.Value<decimal>(),
					UpdateTime = jobject["updateTime"]?.Value<long>()
				};
			}
			catch { }

			// Reached only when a value could not be converted, because the catch above ignores
			// the error.
			return null;
		}
	}
}
