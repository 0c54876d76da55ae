/*
 * Turns a current-balances object into a fixed, ordered set of labelled display items, maps the
 * time-in-force text "Gtc" to "GoodTillCancel", and reports which history requests the vendor
 * accepts. The balance mapper is a pure static function: it reads every field of the balances
 * object once, when called, and returns a finished array, so the items are a snapshot and do not
 * track later changes to that object. The time-in-force helper and the history metadata method
 * also keep no state, so none of the three members depends on another being called first.
 */
using System;
using System.Collections.Generic;
using System.Net.Http.Json;
using System.Security.Cryptography;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TDAmeritradeVendor.RestApi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using OrderSide = TradingPlatform.BusinessLayer.Side;
using OrderStatus = TradingPlatform.BusinessLayer.OrderStatus;
using OrderTimeInForce = TradingPlatform.BusinessLayer.TimeInForce;
using OrderType = TradingPlatform.BusinessLayer.OrderType;

namespace TDAmeritradeVendor
{
    public sealed partial class TDAmeritradeVendor : Vendor
    {
        /// <summary>
        /// Builds one AdditionalInfoItem per balance field, 32 in all, each with a localized label
        /// key, a data type, the field's value and the caller's group. The group string is both a
        /// prefix of every Id and the GroupInfo value. Two calls with different groups therefore
        /// give items that keep distinct Ids and show under separate headings. A null balances
        /// argument throws a NullReferenceException on the first field read, before any item is
        /// returned. A null group concatenates as empty text, so each Id falls back to the bare
        /// field name.
        /// </summary>
        private static IEnumerable<AdditionalInfoItem> CreateBalanceInfoItems(RestApi.CurrentBalances balances, string group)
        {
            // Post-increment hands out 0 to the first item, 1 to the second and so on, ending at
            // 31 for optionBuyingPower. Display order therefore always equals array order.
            // Inserting, removing or moving an item renumbers the later ones automatically, and no
            // index has to be edited by hand.
            int sortIndex = 0;

            // C# evaluates array element initializers left to right, which keeps each item's
            // sortIndex equal to its position. Only cashBalance and liquidationValue set
            // FormatingType to Money; every other numeric item leaves it at its default. isInCall
            // is the only item stored as text: it is converted with ToString and typed
            // ComparingType.String, so it compares as a string rather than a number.
            return new []
            {
                new AdditionalInfoItem
                {
                    // Ids are the group text glued directly to the field name with no separator.
                    // For example, group "A" gives "AaccruedInterest" and group "B" gives
                    // "BaccruedInterest". Two groups where one is a prefix of the other could in
                    // principle collide with a field name that starts with the remainder, so keep
                    // this in mind when choosing group values.
                    Id = group + "accruedInterest",
                    NameKey = loc.key("Accrued Interest"),
                    DataType = ComparingType.Number,
                    Value = balances.accruedInterest,
                    GroupInfo = group,
                    SortIndex = sortIndex++,
                },
                new AdditionalInfoItem
                {
                    Id = group + "cashBalance",
                    NameKey = loc.key("Cash Balance"),
                    DataType = ComparingType.Number,
                    Value = balances.cashBalance,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "cashReceipts",
                    NameKey = loc.key("Cash receipts"),
                    DataType = ComparingType.Number,
                    Value = balances.cashReceipts,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "longOptionMarketValue",
                    NameKey = loc.key("Long Option Market Value"),
                    DataType = ComparingType.Number,
                    Value = balances.longOptionMarketValue,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "liquidationValue",
                    NameKey = loc.key("Liquidation Value"),
                    DataType = ComparingType.Number,
                    Value = balances.liquidationValue,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "longMarketValue",
                    NameKey = loc.key("Long Market Value"),
                    DataType = ComparingType.Number,
                    Value = balances.longMarketValue,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "moneyMarketFund",
                    NameKey = loc.key("Money Market Fund"),
                    DataType = ComparingType.Number,
                    Value = balances.moneyMarketFund,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "savings",
                    NameKey = loc.key("Savings"),
                    DataType = ComparingType.Number,
                    Value = balances.savings,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "shortMarketValue",
                    NameKey = loc.key("Short Market Value"),
                    DataType = ComparingType.Number,
                    Value = balances.shortMarketValue,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "pendingDeposits",
                    NameKey = loc.key("Pending Deposits"),
                    DataType = ComparingType.Number,
                    Value = balances.pendingDeposits,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "availableFunds",
                    NameKey = loc.key("Available Funds"),
                    DataType = ComparingType.Number,
                    Value = balances.availableFunds,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "availableFundsNonMarginableTrade",
                    NameKey = loc.key("Available Funds Non Marginable Trade"),
                    DataType = ComparingType.Number,
                    Value = balances.availableFundsNonMarginableTrade,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "buyingPower",
                    NameKey = loc.key("Buying Power"),
                    DataType = ComparingType.Number,
                    Value = balances.buyingPower,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "buyingPowerNonMarginableTrade",
                    NameKey = loc.key("Buying Power Non Marginable Trade"),
                    DataType = ComparingType.Number,
                    Value = balances.buyingPowerNonMarginableTrade,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "dayTradingBuyingPower",
                    NameKey = loc.key("Day Trading Buying Power"),
                    DataType = ComparingType.Number,
                    Value = balances.dayTradingBuyingPower,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "dayTradingBuyingPowerCall",
                    NameKey = loc.key("Day Trading Buying Power Call"),
                    DataType = ComparingType.Number,
                    Value = balances.dayTradingBuyingPowerCall,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "equity",
                    NameKey = loc.key("Equity"),
                    DataType = ComparingType.Number,
                    Value = balances.equity,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "equityPercentage",
                    NameKey = loc.key("Equity Percentage"),
                    DataType = ComparingType.Number,
                    Value = balances.equityPercentage,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "longMarginValue",
                    NameKey = loc.key("Long Margin Value"),
                    DataType = ComparingType.Number,
                    Value = balances.longMarginValue,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "maintenanceCall",
                    NameKey = loc.key("Maintenance Call"),
                    DataType = ComparingType.Number,
                    Value = balances.maintenanceCall,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "maintenanceRequirement",
                    NameKey = loc.key("Maintenance Requirement"),
                    DataType = ComparingType.Number,
                    Value = balances.maintenanceRequirement,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "marginBalance",
                    NameKey = loc.key("Margin Balance"),
                    DataType = ComparingType.Number,
                    Value = balances.marginBalance,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "regTCall",
                    NameKey = loc.key("Reg T Call"),
                    DataType = ComparingType.Number,
                    Value = balances.regTCall,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "shortBalance",
                    NameKey = loc.key("Short Balance"),
                    DataType = ComparingType.Number,
                    Value = balances.shortBalance,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "shortMarginValue",
                    NameKey = loc.key("Short Margin Value"),
                    DataType = ComparingType.Number,
                    Value = balances.shortMarginValue,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "shortOptionMarketValue",
                    NameKey = loc.key("Short Option Market Value"),
                    DataType = ComparingType.Number,
                    Value = balances.shortOptionMarketValue,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "sma",
                    NameKey = loc.key("Sma"),
                    DataType = ComparingType.Number,
                    Value = balances.sma,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "mutualFundValue",
                    NameKey = loc.key("Mutual Fund Value"),
                    DataType = ComparingType.Number,
                    Value = balances.mutualFundValue,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "bondValue",
                    NameKey = loc.key("Bond Value"),
                    DataType = ComparingType.Number,
                    Value = balances.bondValue,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "isInCall",
                    NameKey = loc.key("Is In Call"),
                    DataType = ComparingType.String,
                    Value = balances.isInCall.ToString(),
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "stockBuyingPower",
                    NameKey = loc.key("Stock Buying Power"),
                    DataType = ComparingType.Number,
                    Value = balances.stockBuyingPower,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
                new AdditionalInfoItem
                {
                    Id = group + "optionBuyingPower",
                    NameKey = loc.key("Option Buying Power"),
                    DataType = ComparingType.Number,
                    Value = balances.optionBuyingPower,
                    GroupInfo = group,
                    SortIndex = sortIndex++
                },
            };
        }
        /// <summary>
        /// Only the exact, case-sensitive text "Gtc" is rewritten to "GoodTillCancel". Every other
        /// input comes back unchanged, including "GTC", "gtc", other time-in-force values, an empty
        /// string and null. For example, "Gtc" returns "GoodTillCancel", while "Day" returns "Day".
        /// </summary>
        private static string NormalizeTimeInForce(string timeInForce) => timeInForce == "Gtc" ? "GoodTillCancel" : timeInForce;

        /// <summary>
        /// Declares the history the vendor can serve: time-based aggregation only, the Last history
        /// type only, and eight periods. These are 1, 5, 10, 15 and 30 minutes, plus one day, one
        /// week and one month, with no hourly periods. The cancellation token is never read,
        /// because the result is built from constants and cannot block.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            // Each call allocates a new metadata object and new arrays, so a caller that changes
            // the returned arrays cannot alter what later calls report. The aggregation name
            // "HistoryAggregationTime" is also the suffix of the two property names filled beside
            // it. If it is renamed, keep the three consistent so the allowed periods and history
            // types stay paired with the right aggregation.
            return new HistoryMetadata
            {
                AllowedAggregations = new[] { "HistoryAggregationTime" },
                AllowedPeriodsHistoryAggregationTime = new[] { Period.MIN1, Period.MIN5, Period.MIN10, Period.MIN15, Period.MIN30, Period.DAY1, Period.WEEK1, Period.MONTH1 },
                AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last }
            };
        }
    }
}
