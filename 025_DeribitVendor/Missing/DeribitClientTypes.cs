// The 냎 types the signed client DeribitApiClient (src/_/DeribitApiClient.cs) and the facade DeribitVendor name and the repository lacks,
// written from those callers.
using System.Runtime.Serialization;
using DeribitVendor;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using TradingPlatform.BusinessLayer;
using TradingPlatform.VendorAPI.Deribit;

namespace 냎
{
    /// <summary>The inner vendor the facade builds over the signed client: the part's trading vendor (on its market-data vendor).</summary>
    internal class DeribitInternalVendor : DeribitTradingVendor
    {
        public DeribitInternalVendor(DeribitApiClient client) : base(client)
        {
        }

        /// <summary>The part's order types, each with the time-in-force values the exchange takes.</summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            var tifs = new[] { TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK };
            return new List<OrderType>
            {
                new DeribitVendor.API.DeribitLimitOrderType(tifs),
                new DeribitVendor.API.DeribitMarketOrderType(tifs),
                new DeribitVendor.API.DeribitStopLimitOrderType(tifs),
                new DeribitVendor.API.DeribitStopMarketOrderType(tifs),
            };
        }

        /// <summary>The order forms' calculator: the part's, for every symbol.</summary>
        protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account) => new DeribitBalanceCalculator();
    }

    /// <summary>A pending request with the method it asked.</summary>
    internal class DeribitPendingRequest<T> : DeribitVendor.ResponseWaiter<T>
    {
        public DeribitPendingRequest(long requestId) : base(requestId)
        {
        }
    }

    /// <summary>A typed reply under the signed client's name: the part's JsonRpcResult.</summary>
    internal class DeribitRpcResult<T> : JsonRpcResult<T>
    {
    }

    /// <summary>One page of a paged history reply: the part's DataListResult.</summary>
    internal class DeribitPage<T> : DataListResult<T>
    {
    }

    /// <summary>HMAC signing of the login: the secret is turned into hex key text once, then signs each login.</summary>
    internal static class DeribitLoginSigner
    {
        internal static string 낒(string secret) => SignatureHelper.ToHexString(secret ?? string.Empty);

        internal static string 낿(string hexKey, string data) => SignatureHelper.Sign(hexKey, data);
    }

    // The replies of the trading requests of DeribitApiClient (DeribitAccountSummary account summary, DeribitOrder open order, DeribitPosition position) are the trading
    // models of DeribitTradingModels.cs, joined by aliases in GlobalUsings.cs. Its three paged history requests are, in
    // the order the part lists them (constants.cs: deposits, transfers, withdrawals), 낿, 낒 and 낭: the deposit (DeribitDeposit) and
    // withdrawal (DeribitWithdrawal) records are the part's (aliases); the transfer record, which no report reads:
    internal class DeribitTransfer
    {
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum DeribitSide
    {
        [EnumMember(Value = "buy")] Buy,
        [EnumMember(Value = "sell")] Sell,
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum DeribitOrderType
    {
        [EnumMember(Value = "limit")] Limit,
        [EnumMember(Value = "market")] Market,
        [EnumMember(Value = "stop_limit")] StopLimit,
        [EnumMember(Value = "stop_market")] StopMarket,
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum DeribitTimeInForce
    {
        [EnumMember(Value = "good_til_cancelled")] GoodTillCancelled,
        [EnumMember(Value = "fill_or_kill")] FillOrKill,
        [EnumMember(Value = "immediate_or_cancel")] ImmediateOrCancel,
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum DeribitTriggerType
    {
        // The values are those of the "Trigger on" selector (constants.cs: index 0, last 1, mark 2), which the trading
        // vendor casts to this type; None when no trigger was chosen.
        None = -1,
        [EnumMember(Value = "index_price")] IndexPrice = 0,
        [EnumMember(Value = "last_price")] LastPrice = 1,
        [EnumMember(Value = "mark_price")] MarkPrice = 2,
    }
}

namespace TradingPlatform.VendorAPI.Deribit
{
    /// <summary>The currencies constants.cs names (DeribitConsts.SupportedCurrencies).</summary>
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum DeribitCurrency
    {
        [EnumMember(Value = "BTC")] BTC,
        [EnumMember(Value = "ETH")] ETH,
        [EnumMember(Value = "USDC")] USDC,
    }
}
