/*
 * Translates between the lowercase strings found in vendor payloads and the vendor's enum types,
 * in both directions. The parsing methods take a string and fall back to a default member when it
 * matches none of the known spellings, so unknown or null input never throws. Most ToDeltaString
 * overloads go the other way and throw NotSupportedException for any member they do not list,
 * including those fallback members. The class is static and holds no state beyond its private
 * constants, so calls can come in any order.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace 냶
{
    /// <summary>
    /// Converts Delta's string parameters to the vendor enums and back
    /// </summary>
    internal static class DeltaEnumConverter
    {
        /// <summary>
        /// These are the exact, case-sensitive spellings the parsers match; a value differing only
        /// in case, such as Buy, falls through to the fallback member.
        /// </summary>
        private const string LimitOrder = "limit_order";
        private const string MarketOrder = "market_order";
        private const string StopLossOrder = "stop_loss_order";
        private const string TakeProfitOrder = "take_profit_order";
        private const string Buy = "buy";
        private const string Sell = "sell";
        private const string GoodTillCancel = "gtc";
        private const string FillOrKill = "fok";
        private const string ImmediateOrCancel = "ioc";
        private const string Futures = "futures";
        private const string PerpetualFutures = "perpetual_futures";
        private const string OptionsCombos = "options_combos";
        private const string CallOptions = "call_options";
        private const string PutOptions = "put_options";
        private const string InterestRateSwaps = "interest_rate_swaps";
        private const string MoveOptions = "move_options";
        private const string Spreads = "spreads";
        private const string TurboCallOptions = "turbo_call_options";
        private const string TurboPutOptions = "turbo_put_options";
        private const string Spot = "spot";

        /// <summary>
        /// Four known strings get their own members, and anything else, null included, gives 넁냡;
        /// for example limit_order gives 넁낙. This class has no ToDeltaString overload for 냶냗.
        /// </summary>
        internal static 냶냗 ToOrderType(string value)
        {
            return value switch
            {
                LimitOrder => 냶냗.넁낙,
                MarketOrder => 냶냗.넁낗,
                StopLossOrder => 냶냗.넁냕,
                TakeProfitOrder => 냶냗.넁냀,
                _ => 냶냗.넁냡,
            };
        }

        /// <summary>
        /// Only gtc and fok have members of their own here; every other string, null included, maps
        /// to 넁냞.
        /// </summary>
        internal static 냶냿 ToTimeInForce(string value)
        {
            return value switch
            {
                GoodTillCancel => 냶냿.넁냼,
                FillOrKill => 냶냿.넁넄,
                _ => 냶냿.넁냞,
            };
        }

        /// <summary>
        /// Inverse of ToTimeInForce for its two named members only; passing the fallback 넁냞 throws,
        /// so a value parsed from an unrecognised string cannot be written back.
        /// </summary>
        internal static string ToDeltaString(냶냿 value)
        {
            switch (value)
            {
                case 냶냿.넁냼:
                    return GoodTillCancel;
                case 냶냿.넁넄:
                    return FillOrKill;
                default:
                    throw new NotSupportedException($"Unsupported {nameof(냶냿)} value: {value}");
            }
        }

        /// <summary>
        /// buy maps to 넁냤 and sell to 넁넎; anything else, null included, gives 넁냣.
        /// </summary>
        internal static 냶냩 ToStopSide(string value)
        {
            return value switch
            {
                Buy => 냶냩.넁냤,
                Sell => 냶냩.넁넎,
                _ => 냶냩.넁냣,
            };
        }

        /// <summary>
        /// Throws for 넁냣, so only sides that were parsed from buy or sell can be written back.
        /// </summary>
        internal static string ToDeltaString(냶냩 value)
        {
            switch (value)
            {
                case 냶냩.넁넎:
                    return Sell;
                case 냶냩.넁냤:
                    return Buy;
                default:
                    throw new NotSupportedException($"Unsupported {nameof(냶냩)} value: {value}");
            }
        }

        internal static 냶낫 ToProductType(string value)
        {
            if (value == "")
                return 냶낫.넁냴;
            if (value == "")
                return 냶낫.넁냖;
            return 냶낫.넁냮;
        }

        internal static string ToDeltaString(냶낫 value)
        {
            switch (value)
            {
                case 냶낫.넁냴:
                    return "";
                case 냶낫.넁냖:
                    return "";
                default:
                    throw new NotSupportedException($"Unsupported {nameof(냶낫)} value: {value}");
            }
        }

        internal static 냶넊 ToSubProductType(string value)
        {
            if (value == "")
                return 냶넊.넁냋;
            if (value == "")
                return 냶넊.넁낟;
            if (value == "")
                return 냶넊.넁냆;
            return 냶넊.넁냄;
        }

        internal static string ToDeltaString(냶넊 value)
        {
            switch (value)
            {
                case 냶넊.넁냋:
                    return "";
                case 냶넊.넁낟:
                    return "";
                case 냶넊.넁냆:
                    return "";
                default:
                    throw new NotSupportedException($"Unsupported {nameof(냶넊)} value: {value}");
            }
        }

        /// <summary>
        /// Uses the same buy and sell spellings as ToStopSide but returns 냶냐, with 냇냫 as the
        /// fallback, and this class has no reverse overload for it.
        /// </summary>
        internal static 냶냐 ToTradeSide(string value)
        {
            return value switch
            {
                Buy => 냶냐.냇넀,
                Sell => 냶냐.냇냹,
                _ => 냶냐.냇냫,
            };
        }

        /// <summary>
        /// Eleven contract strings each get their own member, and any unlisted string yields 냇넉;
        /// for example perpetual_futures gives 냇낼, while PERPETUAL_FUTURES gives 냇넉 because the
        /// match is case-sensitive.
        /// </summary>
        internal static 냶냝 ToContractType(string value)
        {
            return value switch
            {
                Futures => 냶냝.냇낥,
                PerpetualFutures => 냶냝.냇낼,
                OptionsCombos => 냶냝.냇냓,
                CallOptions => 냶냝.냇냥,
                PutOptions => 냶냝.냇냽,
                InterestRateSwaps => 냶냝.냇낝,
                MoveOptions => 냶냝.냇낹,
                Spreads => 냶냝.냇내,
                TurboCallOptions => 냶냝.냇낯,
                TurboPutOptions => 냶냝.냇낪,
                Spot => 냶냝.냇낱,
                _ => 냶냝.냇넉,
            };
        }

        /// <summary>
        /// Exact inverse of ToContractType for the eleven listed members, so parsing a known string
        /// and writing it back returns the same string, while 냇넉 throws.
        /// </summary>
        internal static string ToDeltaString(냶냝 value)
        {
            switch (value)
            {
                case 냶냝.냇낥:
                    return Futures;
                case 냶냝.냇낼:
                    return PerpetualFutures;
                case 냶냝.냇냓:
                    return OptionsCombos;
                case 냶냝.냇냥:
                    return CallOptions;
                case 냶냝.냇냽:
                    return PutOptions;
                case 냶냝.냇낝:
                    return InterestRateSwaps;
                case 냶냝.냇낹:
                    return MoveOptions;
                case 냶냝.냇내:
                    return Spreads;
                case 냶냝.냇낯:
                    return TurboCallOptions;
                case 냶냝.냇낪:
                    return TurboPutOptions;
                case 냶냝.냇낱:
                    return Spot;
                default:
                    throw new NotSupportedException($"Unsupported {nameof(냶냝)} value: {value}");
            }
        }

        internal static 냶냻 ToSettlementTime(string value)
        {
            if (value == "")
                return 냶냻.냇냏;
            if (value == "")
                return 냶냻.냇널;
            if (value == "")
                return 냶냻.냇냢;
            return 냶냻.냇넂;
        }

        internal static 냶냁 ToOrderStatus(string value)
        {
            if (value == "")
                return 냶냁.냇넅;
            if (value == "")
                return 냶냁.냇냑;
            if (value == "")
                return 냶냁.냇나;
            return 냶냁.냇냙;
        }

        /// <summary>
        /// Matches literal strings instead of class constants; anything other than the three
        /// trigger names, null included, gives 냇넍.
        /// </summary>
        internal static 냶냱 ToStopTriggerPrice(string value)
        {
            return value switch
            {
                "index_price" => 냶냱.냇냅,
                "mark_price" => 냶냱.냇낞,
                "last_traded_price" => 냶냱.냇낮,
                _ => 냶냱.냇넍,
            };
        }

        /// <summary>
        /// Unlike the other overloads, it has no switch of its own and takes the string from
        /// EnumExtensions.GetEnumMember.
        /// </summary>
        internal static string ToDeltaString(냶냃 value)
        {
            return EnumExtensions.GetEnumMember(value);
        }
    }
}
