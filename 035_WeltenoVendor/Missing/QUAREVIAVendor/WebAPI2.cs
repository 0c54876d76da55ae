// The web API's envelope messages, absent from the repository: one ClientMsg carries every request the vendor sends
// over the WebSocket, one ServerMsg every reply and update it reads (QUAREVIAVendor.Messaging.cs). Written from the vendor's
// use; the field numbers are this program's own.
using System.Collections.Generic;
using ProtoBuf;

namespace WebAPI2
{
    [ProtoContract]
    public class ClientMsg
    {
        [ProtoMember(1)] public UserSession2.Logon Logon { get; set; }
        [ProtoMember(2)] public UserSession2.Logoff Logoff { get; set; }
        [ProtoMember(3)] public UserSession2.Ping Ping { get; set; }
        [ProtoMember(4)] public UserSession2.Pong Pong { get; set; }
        [ProtoMember(10)] public List<InformationRequest> InformationRequests { get; } = new();
        [ProtoMember(11)] public List<TradeRouting2.TradeSubscription> TradeSubscriptions { get; } = new();
        [ProtoMember(12)] public List<Order2.OrderRequest> OrderRequests { get; } = new();
        [ProtoMember(13)] public List<MarketData2.MarketDataSubscription> MarketDataSubscriptions { get; } = new();
        [ProtoMember(14)] public List<Historical2.TimeAndSalesRequest> TimeAndSalesRequests { get; } = new();
        [ProtoMember(15)] public List<Historical2.TimeBarRequest> TimeBarRequests { get; } = new();
        [ProtoMember(16)] public List<MarketData2.OptionCalculationRequest> OptionCalculationRequests { get; } = new();
    }

    [ProtoContract]
    public class ServerMsg
    {
        [ProtoMember(1)] public UserSession2.LogonResult LogonResult { get; set; }
        [ProtoMember(2)] public UserSession2.LoggedOff LoggedOff { get; set; }
        [ProtoMember(3)] public UserSession2.Ping Ping { get; set; }
        [ProtoMember(4)] public UserSession2.Pong Pong { get; set; }
        [ProtoMember(10)] public List<InformationReport> InformationReports { get; } = new();
        [ProtoMember(11)] public List<TradeRouting2.AccountSummaryStatus> AccountSummaryStatuses { get; } = new();
        [ProtoMember(12)] public List<MarketData2.OptionCalculationReport> OptionCalculationReports { get; } = new();
        [ProtoMember(13)] public List<MarketData2.MarketDataSubscriptionStatus> MarketDataSubscriptionStatuses { get; } = new();
        [ProtoMember(14)] public List<MarketData2.RealTimeMarketData> RealTimeMarketDatas { get; } = new();
        [ProtoMember(15)] public List<Historical2.TimeAndSalesReport> TimeAndSalesReports { get; } = new();
        [ProtoMember(16)] public List<Historical2.TimeBarReport> TimeBarReports { get; } = new();
        [ProtoMember(17)] public List<Order2.OrderStatus> OrderStatuses { get; } = new();
        [ProtoMember(18)] public List<Order2.OrderRequestReject> OrderRequestRejects { get; } = new();
        [ProtoMember(19)] public List<TradeRouting2.PositionStatus> PositionStatuses { get; } = new();
        [ProtoMember(20)] public List<TradeRouting2.TradeSnapshotCompletion> TradeSnapshotCompletions { get; } = new();
        [ProtoMember(21)] public List<TradeRouting2.TradeSubscriptionStatus> TradeSubscriptionStatuses { get; } = new();
        [ProtoMember(22)] public List<UserMessage> UserMessages { get; } = new();
    }

    /// <summary>One information request: its id and exactly one of the request kinds.</summary>
    [ProtoContract]
    public class InformationRequest
    {
        [ProtoMember(1)] public uint Id { get; set; }
        [ProtoMember(2)] public TradingAccount2.AccountsRequest AccountsRequest { get; set; }
        [ProtoMember(3)] public TradingAccount2.CurrencyRatesRequest CurrencyRatesRequest { get; set; }
        [ProtoMember(4)] public Metadata2.SymbolResolutionRequest SymbolResolutionRequest { get; set; }
        [ProtoMember(5)] public Metadata2.OptionMaturityListRequest OptionMaturityListRequest { get; set; }
        [ProtoMember(6)] public Metadata2.InstrumentGroupRequest InstrumentGroupRequest { get; set; }
        [ProtoMember(7)] public TradingSession2.SessionInformationRequest SessionInformationRequest { get; set; }
        [ProtoMember(8)] public TradeRouting2.HistoricalOrdersRequest HistoricalOrdersRequest { get; set; }
        [ProtoMember(9)] public Metadata2.ContributorMetadataRequest ContributorMetadataRequest { get; set; }
    }

    /// <summary>The answer to an information request, matched by <see cref="Id"/>; a reply may come in several parts,
    /// the last one with <see cref="IsReportComplete"/>.</summary>
    [ProtoContract]
    public class InformationReport
    {
        public enum StatusCode
        {
            StatusCodeSuccess = 0,
            StatusCodeSubscribed = 1,
            StatusCodeDropped = 2,
            StatusCodeUpdate = 3,
            StatusCodeDisconnected = 4,
            StatusCodeFailure = 101,
        }

        [ProtoMember(1)] public uint Id { get; set; }
        [ProtoMember(2)] public uint status_code { get; set; }
        [ProtoMember(3)] public string TextMessage { get; set; }
        [ProtoMember(4)] public bool IsReportComplete { get; set; }
        [ProtoMember(10)] public TradingAccount2.AccountsReport AccountsReport { get; set; }
        [ProtoMember(11)] public TradingAccount2.CurrencyRatesReport CurrencyRatesReport { get; set; }
        [ProtoMember(12)] public Metadata2.SymbolResolutionReport SymbolResolutionReport { get; set; }
        [ProtoMember(13)] public Metadata2.OptionMaturityListReport OptionMaturityListReport { get; set; }
        [ProtoMember(14)] public Metadata2.InstrumentGroupReport InstrumentGroupReport { get; set; }
        [ProtoMember(15)] public TradingSession2.SessionInformationReport SessionInformationReport { get; set; }
        [ProtoMember(16)] public TradeRouting2.HistoricalOrdersReport HistoricalOrdersReport { get; set; }
        [ProtoMember(17)] public Metadata2.ContributorMetadataReport ContributorMetadataReport { get; set; }
    }

    /// <summary>A text the server addresses to the user.</summary>
    [ProtoContract]
    public class UserMessage
    {
        [ProtoMember(1)] public string Text { get; set; }
    }

    /// <summary>Codes shared by several messages.</summary>
    public static class Common
    {
        public enum SideCode
        {
            SideCodeBuy = 1,
            SideCodeSell = 2,
        }

        public enum OrderSetTypeCode
        {
            OrderSetTypeCodeOPO = 1,
            OrderSetTypeCodeOCO = 2,
        }
    }
}
