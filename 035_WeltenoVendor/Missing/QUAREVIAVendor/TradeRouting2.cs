// Trade routing messages of the web API (namespace TradeRouting2) that the repository lacks: trade subscriptions
// (orders, positions, account summaries) with their status and snapshot-completion notices, position statuses with
// their open positions and matched trades. Written from the vendor's use (QUAREVIAVendor.Connection/History/Trading/OrderRequests/TradesAndReports/Messaging.cs);
// field numbers are this program's own.
using System;
using System.Collections.Generic;
using ProtoBuf;

namespace TradeRouting2
{
    /// <summary>Whose trading a subscription covers (publication_type); the vendor also sends 4, all accounts the
    /// user is authorized for.</summary>
    public enum TradeSubscriptionType
    {
        Account = 1,
        SalesSeries = 2,
        Brokerage = 3,
        AllAuthorized = 4,
    }

    /// <summary>What a trade subscription delivers (subscription_scopes).</summary>
    public enum SubscriptionScope
    {
        Orders = 1,
        Positions = 2,
        Collateral = 3,
        AccountSummary = 4,
    }

    [ProtoContract]
    public class TradeSubscription
    {
        [ProtoMember(1)] public uint Id { get; set; }
        [ProtoMember(2)] public uint publication_type { get; set; }
        [ProtoMember(3)] public bool Subscribe { get; set; }
        [ProtoMember(4)] public bool MatchIntradayFirst { get; set; }
        [ProtoMember(5)] public uint[] SubscriptionScopes { get; set; }
        [ProtoMember(6)] public AccountSummaryParameters AccountSummaryParameters { get; set; }
    }

    /// <summary>The AccountSummaryStatus fields (their tags) a subscriber wants.</summary>
    [ProtoContract]
    public class AccountSummaryParameters
    {
        [ProtoMember(1)] public uint[] RequestedFields { get; set; }
    }

    [ProtoContract]
    public class TradeSubscriptionStatus
    {
        public enum StatusCode
        {
            StatusCodeSuccess = 0,
            StatusCodeDisconnected = 1,
            StatusCodeFailure = 101,
            StatusCodeSubscriptionLimitViolation = 102,
            StatusCodeContributorRequired = 103,
            StatusCodeSubscriptionRateLimitViolation = 104,
        }

        [ProtoMember(1)] public uint Id { get; set; }
        [ProtoMember(2)] public uint status_code { get; set; }
        [ProtoMember(3)] public Shared1.Text Details { get; set; }
    }

    /// <summary>Sent after the last snapshot item of a trade subscription.</summary>
    [ProtoContract]
    public class TradeSnapshotCompletion
    {
        [ProtoMember(1)] public uint SubscriptionId { get; set; }
        [ProtoMember(2)] public uint[] SubscriptionScopes { get; set; }
    }

    /// <summary>A position of an account in a contract: its open parts and the matched buy/sell groups.</summary>
    [ProtoContract]
    public class PositionStatus
    {
        [ProtoMember(1)] public List<uint> SubscriptionIds { get; } = new();
        [ProtoMember(2)] public bool IsSnapshot { get; set; }
        [ProtoMember(3)] public int AccountId { get; set; }
        [ProtoMember(4)] public uint ContractId { get; set; }
        [ProtoMember(5)] public Metadata2.ContractMetadata ContractMetadata { get; set; }
        [ProtoMember(6)] public List<OpenPosition> OpenPositions { get; } = new();
        [ProtoMember(7)] public List<PurchaseAndSalesGroup> PurchaseAndSalesGroups { get; } = new();
    }

    /// <summary>One open part of a position; a quantity of 0 removes it.</summary>
    [ProtoContract]
    public class OpenPosition
    {
        [ProtoMember(1)] public int Id { get; set; }
        [ProtoMember(2)] public Quarevia.Decimal Qty { get; set; }
        [ProtoMember(3)] public double PriceCorrect { get; set; }
        [ProtoMember(4)] public bool IsShort { get; set; }
        [ProtoMember(5)] public long TradeDate { get; set; }
    }

    /// <summary>One side of a matched (closed) pair of trades.</summary>
    [ProtoContract]
    public class MatchedTrade
    {
        [ProtoMember(1)] public Quarevia.Decimal Qty { get; set; }
        [ProtoMember(2)] public bool IsShort { get; set; }
        [ProtoMember(3)] public double Price { get; set; }
        [ProtoMember(4)] public long TradeDate { get; set; }
        [ProtoMember(5, DataFormat = DataFormat.WellKnown)] public DateTime? TradeUtcTimestamp { get; set; }
        [ProtoMember(6)] public bool IsClose { get; set; }
    }

    /// <summary>Narrows an order snapshot (HistoricalOrdersRequest); nothing sets it here.</summary>
    [ProtoContract]
    public class OrderSnapshotFilter
    {
        [ProtoMember(1)] public uint[] OrderStatuses { get; set; }
    }
}
