using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Threading;
using BellaVio.API;
using Newtonsoft.Json;
using BellaVio.API.Contracts;
using BellaVio.Contracts;
using BellaVio.Integration;
using BellaVio.Internal;
using BellaVio.Models;
using 낭;

// The trading side's types that exist nowhere in the repository under any name, written from their callers, and the
// Hangul names used namespace-qualified, joined by deriving from the part's clear-named class.

namespace 낭
{
    /// <summary>
    /// A strategy's (order draft's) kind. The part names it three ways: the Hangul members the client and strategies
    /// switch on, the draft's own names (OrderKind: Simple, Bracket, Combined, TrailingStop) and the wire names of the
    /// part's OrderStrategyType (EnumMember), which is the same set of five. This build's reading: a bracket of legs
    /// is the bracket at offset, the combined stop-loss/trailing take-profit the order that triggers an OCO.
    /// </summary>
    internal enum 낭넄
    {
        [EnumMember(Value = "SingleOrder")] 날냦 = 0,
        [EnumMember(Value = "OrderTriggersBracketAtOffset")] 날냳 = 1,
        [EnumMember(Value = "OrderTriggersOCO")] 날넋 = 2,
        [EnumMember(Value = "OrderCancelsOthers")] 날냍 = 3,
        [EnumMember(Value = "TrailingStop")] 날냉 = 4,
        [EnumMember(Value = "SingleOrder")] Simple = 날냦,
        [EnumMember(Value = "OrderTriggersBracketAtOffset")] Bracket = 날냳,
        [EnumMember(Value = "OrderTriggersOCO")] Combined = 날넋,
        [EnumMember(Value = "TrailingStop")] TrailingStop = 날냉
    }

    /// <summary>An account's balances (the part's IAccountBalances).</summary>
    internal interface 낭냴 : BellaVio.Contracts.IAccountBalances { }

    /// <summary>A range of strategy ids (the part's IRange).</summary>
    internal interface 낭냖 : BellaVio.Contracts.IRange { }

    /// <summary>What hands out strategy-id ranges: the order-service client.</summary>
    internal interface 낭냡
    {
        낭냖 낒(CancellationToken cancellationToken, out string error);
    }

    /// <summary>A strategy holding sub-orders (the part's IOrderGroup).</summary>
    internal interface 낭낷 : BellaVio.Contracts.IOrderGroup { }

    /// <summary>Subscription to the account's balance updates.</summary>
    internal class AccountBalanceSubscription : OutgoingMessage
    {
        [JsonProperty("SUBSCRIBE")]
        public bool Subscribe { get; set; }

        [JsonProperty("ACCOUNT")]
        public string Account { get; set; }

        public AccountBalanceSubscription(bool subscribe)
        {
            Message = "SUBSCRIBE_ACCOUNT_BALANCE_UPDATE";
            Subscribe = subscribe;
        }
    }

    /// <summary>Subscription to the accounts' fills.</summary>
    internal class FillsSubscription : OutgoingMessage
    {
        [JsonProperty("SUBSCRIBE")]
        public bool Subscribe { get; set; }

        [JsonProperty("ACCOUNTS")]
        public string[] Account { get; set; }

        [JsonProperty("SEND_PRIOR")]
        public bool SendPrior { get; set; }

        public FillsSubscription(bool subscribe)
        {
            Message = "SUBSCRIBE_FILLS_UPDATE";
            Subscribe = subscribe;
        }
    }

    /// <summary>Subscription to the accounts' position sets.</summary>
    internal class PositionsSubscription : OutgoingMessage
    {
        [JsonProperty("SUBSCRIBE")]
        public bool Subscribe { get; set; }

        [JsonProperty("ACCOUNTS")]
        public string[] Account { get; set; }

        [JsonProperty("SEND_PRIOR")]
        public bool SendPrior { get; set; }

        public PositionsSubscription(bool subscribe)
        {
            Message = "SUBSCRIBE_POSITIONS_UPDATE";
            Subscribe = subscribe;
        }
    }
}

namespace 넌
{
    /// <summary>Submission of a single order.</summary>
    internal class 넌낤 : OrderPlaceRequest { public 넌낤(낭냝 order) : base(order) { } }

    /// <summary>Submission of an order with a bracket at offset.</summary>
    internal class 넌낷 : BracketOrderPlaceRequest { public 넌낷(낭냝 order) : base(order) { } }

    /// <summary>
    /// Submission of an order that triggers an OCO. Its own request class is absent; it carries the bracket request's
    /// fields (first stop-loss and take-profit offsets) under its own kind.
    /// </summary>
    internal class 넌너 : BracketOrderPlaceRequest { public 넌너(낭냝 order) : base(order) { } }

    /// <summary>Submission of a trailing stop.</summary>
    internal class 넌낗 : TrailingOrderPlaceRequest { public 넌낗(낭냝 order) : base(order) { } }

    /// <summary>Submission of a group of orders.</summary>
    internal class 넌납 : OrderGroupRequest { public 넌납(List<낭냝> orders) : base(orders) { } }

    /// <summary>Replace of a single order.</summary>
    internal class 넌냂 : OrderModifyRequest { public 넌냂(낭냝 order) : base(order) { } }

    /// <summary>Replace of a bracket's parent order and its offsets.</summary>
    internal class 넌냯 : OrderParameterChangeRequest { public 넌냯(낭냝 order) : base(order) { } }

    /// <summary>Replace of an order that triggers an OCO, with its legs.</summary>
    internal class 넌냭 : BracketOrderModifyRequest { public 넌냭(낭냝 order) : base(order) { } }

    /// <summary>Replace of one sub-order of an OCO.</summary>
    internal class 넌냬 : SubOrderParameterChangeRequest { public 넌냬(낭냝 order) : base(order) { } }

    /// <summary>Replace of a trailing stop.</summary>
    internal class 넌낙 : TrailingOrderModifyRequest { public 넌낙(낭냝 order) : base(order) { } }

    /// <summary>Subscription to the trader's strategy events.</summary>
    internal class StrategyEventsSubscription : OutgoingMessage
    {
        [JsonProperty("SUBSCRIBE")]
        public bool Subscribe { get; set; }

        [JsonProperty("USERNAME")]
        public string Username { get; set; }

        [JsonProperty("SEND_PRIOR")]
        public bool SendPrior { get; set; }

        [JsonProperty("WANTS_STOPPED")]
        public bool WantsStopped { get; set; }

        public StrategyEventsSubscription(bool subscribe)
        {
            Message = "SUBSCRIBE_STRATEGY_NEVENTS_UPDATE";
            Subscribe = subscribe;
        }
    }
}

namespace BellaVio.API.Contracts
{
    /// <summary>The order request of a submission event (the part's OrderRequestRecord).</summary>
    internal class SubmitInfo : global::BellaVio.Data.OrderRequestRecord { }
}

namespace BellaVio.Integration
{
    /// <summary>The strategy-id query as the part's ValratecQueryLastDataResult calls it.</summary>
    internal static class LastDataQueryExtensions
    {
        internal static 낭.낭냖 Execute(this 낭.낭냡 query, CancellationToken token, out string error) => query.낒(token, out error);
    }

    /// <summary>A position of one symbol (absent; written from ValratecPositionsCacheEntry, which implements it).</summary>
    internal interface IValratecPosition
    {
        string PositionId { get; }
        string Account { get; }
        string Symbol { get; }
        double? Quantity { get; }
        double? AvgPrice { get; }
    }
}
