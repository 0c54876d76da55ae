// Written from the vendor's callers: the open-API messages miriNexV20Vendor sends and reads that no file of the
// repository holds (the repository's ProtoFiles hold only a part of the set). Field numbers are this program's own;
// stubs/miriNexServer uses these same classes.
using System.Collections.Generic;
using ProtoBuf;

namespace miriNex.ProtoFiles
{
    /// <summary>Payload type of each open-API message (numbers are this program's own).</summary>
    public enum ProtoOAPayloadType
    {
        ProtoOaApplicationAuthReq = 2100,
        ProtoOaApplicationAuthRes = 2101,
        ProtoOaAccountAuthReq = 2102,
        ProtoOaAccountAuthRes = 2103,
        ProtoOaErrorRes = 2104,
        ProtoOaClientDisconnectEvent = 2105,
        ProtoOaAccountsTokenInvalidatedEvent = 2106,
        ProtoOaVersionReq = 2107,
        ProtoOaAccountLogoutReq = 2108,
        ProtoOaAmendOrderReq = 2109,
        ProtoOaAmendPositionSLTPReq = 2110,
        ProtoOaAssetClassListReq = 2111,
        ProtoOaAssetClassListRes = 2112,
        ProtoOaAssetListReq = 2113,
        ProtoOaAssetListRes = 2114,
        ProtoOaCancelOrderReq = 2115,
        ProtoOaClosePositionReq = 2116,
        ProtoOaDealListReq = 2117,
        ProtoOaDealListRes = 2118,
        DepthEvent = 2119,
        ExecutionEvent = 2120,
        ProtoOaGetAccountListByAccessTokenReq = 2121,
        ProtoOaGetAccountListByAccessTokenRes = 2122,
        ProtoOaGetTickDataReq = 2123,
        ProtoOaGetTickDataRes = 2124,
        ProtoOaGetTrendbarsReq = 2125,
        ProtoOaGetTrendbarsRes = 2126,
        ProtoOaNewOrderReq = 2127,
        OrderErrorEvent = 2128,
        ProtoOaReconcileReq = 2129,
        ProtoOaReconcileRes = 2130,
        SpotEvent = 2131,
        ProtoOaSubscribeDepthQuotesReq = 2132,
        ProtoOaSubscribeDepthQuotesRes = 2133,
        ProtoOaSubscribeLiveTrendbarReq = 2134,
        ProtoOaSubscribeSpotsReq = 2135,
        ProtoOaSubscribeSpotsRes = 2136,
        ProtoOaSymbolByIdReq = 2137,
        ProtoOaSymbolByIdRes = 2138,
        ProtoOaSymbolCategoryListReq = 2139,
        ProtoOaSymbolCategoryListRes = 2140,
        ProtoOaSymbolsForConversionReq = 2141,
        ProtoOaSymbolsForConversionRes = 2142,
        ProtoOaSymbolsListReq = 2143,
        ProtoOaSymbolsListRes = 2144,
        ProtoOaTraderReq = 2145,
        ProtoOaTraderRes = 2146,
        TrailingSlChanged = 2147,
        ProtoOaUnsubscribeDepthQuotesReq = 2148,
        ProtoOaUnsubscribeDepthQuotesRes = 2149,
        ProtoOaUnsubscribeLiveTrendbarReq = 2150,
        ProtoOaUnsubscribeSpotsReq = 2151,
        ProtoOaUnsubscribeSpotsRes = 2152,
        /// <summary>The error reply of a request (the same message as ProtoOAErrorRes).</summary>
        ErrorRes = ProtoOaErrorRes,
    }

    [ProtoContract]
    public class ProtoOAAccountLogoutReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaAccountLogoutReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
    }

    [ProtoContract]
    public class ProtoOAAmendOrderReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaAmendOrderReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long orderId { get; set; }
        [ProtoMember(4)] public long Volume { get; set; }
        [ProtoMember(5)] public double limitPrice { get; set; }
        [ProtoMember(6)] public double stopPrice { get; set; }
        [ProtoMember(7)] public long expirationTimestamp { get; set; }
        [ProtoMember(8)] public double stopLoss { get; set; }
        [ProtoMember(9)] public double takeProfit { get; set; }
        [ProtoMember(10)] public long relativeStopLoss { get; set; }
        [ProtoMember(11)] public long relativeTakeProfit { get; set; }
    }

    [ProtoContract]
    public class ProtoOAAmendPositionSLTPReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaAmendPositionSLTPReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long positionId { get; set; }
        [ProtoMember(4)] public double stopLoss { get; set; }
        [ProtoMember(5)] public double takeProfit { get; set; }
    }

    [ProtoContract]
    public class ProtoOAAssetClassListReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaAssetClassListReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
    }

    [ProtoContract]
    public class ProtoOAAssetClassListRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaAssetClassListRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public List<ProtoOAAssetClass> assetClasses { get; set; } = new();
    }

    [ProtoContract]
    public class ProtoOAAssetListReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaAssetListReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
    }

    [ProtoContract]
    public class ProtoOAAssetListRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaAssetListRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public List<ProtoOAAsset> Assets { get; set; } = new();
    }

    [ProtoContract]
    public class ProtoOACancelOrderReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaCancelOrderReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long orderId { get; set; }
    }

    [ProtoContract]
    public class ProtoOAClosePositionReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaClosePositionReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long positionId { get; set; }
        [ProtoMember(4)] public long Volume { get; set; }
    }

    [ProtoContract]
    public class ProtoOADealListReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaDealListReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long fromTimestamp { get; set; }
        [ProtoMember(4)] public long toTimestamp { get; set; }
    }

    [ProtoContract]
    public class ProtoOADealListRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaDealListRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public List<ProtoOADeal> Deals { get; set; } = new();
        [ProtoMember(4)] public bool hasMore { get; set; }
    }

    [ProtoContract]
    public class ProtoOADepthEvent
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.DepthEvent;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public ulong symbolId { get; set; }
        [ProtoMember(4)] public List<ProtoOADepthQuote> newQuotes { get; set; } = new();
        [ProtoMember(5)] public List<ulong> deletedQuotes { get; set; } = new();
    }

    [ProtoContract]
    public class ProtoOAExecutionEvent
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ExecutionEvent;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public ProtoOAExecutionType executionType { get; set; }
        [ProtoMember(4)] public ProtoOAPosition Position { get; set; }
        [ProtoMember(5)] public ProtoOAOrder Order { get; set; }
        [ProtoMember(6)] public ProtoOADeal Deal { get; set; }
        [ProtoMember(7)] public ProtoOADepositWithdraw depositWithdraw { get; set; }
    }

    [ProtoContract]
    public class ProtoOAGetAccountListByAccessTokenReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaGetAccountListByAccessTokenReq;
        [ProtoMember(2)] public string accessToken { get; set; }
    }

    [ProtoContract]
    public class ProtoOAGetAccountListByAccessTokenRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaGetAccountListByAccessTokenRes;
        [ProtoMember(2)] public string accessToken { get; set; }
        [ProtoMember(3)] public List<ProtoOACtidTraderAccount> ctidTraderAccounts { get; set; } = new();
    }

    [ProtoContract]
    public class ProtoOAGetTickDataReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaGetTickDataReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long symbolId { get; set; }
        [ProtoMember(4)] public ProtoOAQuoteType Type { get; set; }
        [ProtoMember(5)] public long fromTimestamp { get; set; }
        [ProtoMember(6)] public long toTimestamp { get; set; }
    }

    [ProtoContract]
    public class ProtoOAGetTickDataRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaGetTickDataRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public List<ProtoOATickData> tickDatas { get; set; } = new();
        [ProtoMember(4)] public bool hasMore { get; set; }
    }

    [ProtoContract]
    public class ProtoOAGetTrendbarsReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaGetTrendbarsReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long fromTimestamp { get; set; }
        [ProtoMember(4)] public long toTimestamp { get; set; }
        [ProtoMember(5)] public ProtoOATrendbarPeriod Period { get; set; }
        [ProtoMember(6)] public long symbolId { get; set; }
    }

    [ProtoContract]
    public class ProtoOAGetTrendbarsRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaGetTrendbarsRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public ProtoOATrendbarPeriod Period { get; set; }
        [ProtoMember(4)] public long Timestamp { get; set; }
        [ProtoMember(5)] public List<ProtoOATrendbar> Trendbars { get; set; } = new();
        [ProtoMember(6)] public long symbolId { get; set; }
    }

    [ProtoContract]
    public class ProtoOANewOrderReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaNewOrderReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long symbolId { get; set; }
        [ProtoMember(4)] public ProtoOAOrderType orderType { get; set; }
        [ProtoMember(5)] public ProtoOATradeSide tradeSide { get; set; }
        [ProtoMember(6)] public long Volume { get; set; }
        [ProtoMember(7)] public double limitPrice { get; set; }
        [ProtoMember(8)] public double stopPrice { get; set; }
        [ProtoMember(9)] public ProtoOATimeInForce timeInForce { get; set; }
        [ProtoMember(10)] public long expirationTimestamp { get; set; }
        [ProtoMember(11)] public double stopLoss { get; set; }
        [ProtoMember(12)] public double takeProfit { get; set; }
        [ProtoMember(13)] public string Comment { get; set; }
        [ProtoMember(14)] public double baseSlippagePrice { get; set; }
        [ProtoMember(15)] public int slippageInPoints { get; set; }
        [ProtoMember(16)] public long relativeStopLoss { get; set; }
        [ProtoMember(17)] public long relativeTakeProfit { get; set; }
    }

    [ProtoContract]
    public class ProtoOAOrderErrorEvent
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.OrderErrorEvent;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public string errorCode { get; set; }
        [ProtoMember(4)] public long orderId { get; set; }
        [ProtoMember(5)] public long positionId { get; set; }
        [ProtoMember(6)] public string Description { get; set; }
    }

    [ProtoContract]
    public class ProtoOAReconcileReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaReconcileReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
    }

    [ProtoContract]
    public class ProtoOAReconcileRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaReconcileRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public List<ProtoOAPosition> Positions { get; set; } = new();
        [ProtoMember(4)] public List<ProtoOAOrder> Orders { get; set; } = new();
    }

    [ProtoContract]
    public class ProtoOASpotEvent
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.SpotEvent;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long symbolId { get; set; }
        [ProtoMember(4)] public ulong Bid { get; set; }
        [ProtoMember(5)] public ulong Ask { get; set; }
    }

    [ProtoContract]
    public class ProtoOASubscribeDepthQuotesReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaSubscribeDepthQuotesReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long[] symbolIds { get; set; }
    }

    [ProtoContract]
    public class ProtoOASubscribeDepthQuotesRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaSubscribeDepthQuotesRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
    }

    [ProtoContract]
    public class ProtoOASubscribeLiveTrendbarReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaSubscribeLiveTrendbarReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public ProtoOATrendbarPeriod Period { get; set; }
        [ProtoMember(4)] public long symbolId { get; set; }
    }

    [ProtoContract]
    public class ProtoOASubscribeSpotsReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaSubscribeSpotsReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long[] symbolIds { get; set; }
    }

    [ProtoContract]
    public class ProtoOASubscribeSpotsRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaSubscribeSpotsRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
    }

    [ProtoContract]
    public class ProtoOASymbolByIdReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaSymbolByIdReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long[] symbolIds { get; set; }
    }

    [ProtoContract]
    public class ProtoOASymbolByIdRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaSymbolByIdRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public List<ProtoOASymbol> Symbols { get; set; } = new();
    }

    [ProtoContract]
    public class ProtoOASymbolCategoryListReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaSymbolCategoryListReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
    }

    [ProtoContract]
    public class ProtoOASymbolCategoryListRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaSymbolCategoryListRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public List<ProtoOASymbolCategory> symbolCategories { get; set; } = new();
    }

    [ProtoContract]
    public class ProtoOASymbolsForConversionReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaSymbolsForConversionReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long firstAssetId { get; set; }
        [ProtoMember(4)] public long lastAssetId { get; set; }
    }

    [ProtoContract]
    public class ProtoOASymbolsForConversionRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaSymbolsForConversionRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public List<ProtoOALightSymbol> Symbols { get; set; } = new();
    }

    [ProtoContract]
    public class ProtoOASymbolsListReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaSymbolsListReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
    }

    [ProtoContract]
    public class ProtoOASymbolsListRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaSymbolsListRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public List<ProtoOALightSymbol> Symbols { get; set; } = new();
    }

    [ProtoContract]
    public class ProtoOATraderReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaTraderReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
    }

    [ProtoContract]
    public class ProtoOATraderRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaTraderRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public ProtoOATrader Trader { get; set; }
    }

    [ProtoContract]
    public class ProtoOATrailingSLChangedEvent
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.TrailingSlChanged;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long positionId { get; set; }
        [ProtoMember(4)] public long orderId { get; set; }
        [ProtoMember(5)] public double stopPrice { get; set; }
    }

    [ProtoContract]
    public class ProtoOAUnsubscribeDepthQuotesReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaUnsubscribeDepthQuotesReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long[] symbolIds { get; set; }
    }

    [ProtoContract]
    public class ProtoOAUnsubscribeDepthQuotesRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaUnsubscribeDepthQuotesRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
    }

    [ProtoContract]
    public class ProtoOAUnsubscribeLiveTrendbarReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaUnsubscribeLiveTrendbarReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public ProtoOATrendbarPeriod Period { get; set; }
        [ProtoMember(4)] public long symbolId { get; set; }
    }

    [ProtoContract]
    public class ProtoOAUnsubscribeSpotsReq
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaUnsubscribeSpotsReq;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
        [ProtoMember(3)] public long[] symbolIds { get; set; }
    }

    [ProtoContract]
    public class ProtoOAUnsubscribeSpotsRes
    {
        [ProtoMember(1)] public ProtoOAPayloadType payloadType { get; set; } = ProtoOAPayloadType.ProtoOaUnsubscribeSpotsRes;
        [ProtoMember(2)] public long ctidTraderAccountId { get; set; }
    }

    [ProtoContract]
    public class ProtoOAAsset
    {
        [ProtoMember(1)] public long assetId { get; set; }
        [ProtoMember(2)] public string Name { get; set; }
        [ProtoMember(3)] public string displayName { get; set; }
    }

    [ProtoContract]
    public class ProtoOADeal
    {
        [ProtoMember(1)] public long dealId { get; set; }
        [ProtoMember(2)] public long orderId { get; set; }
        [ProtoMember(3)] public long positionId { get; set; }
        [ProtoMember(4)] public long Volume { get; set; }
        [ProtoMember(5)] public long filledVolume { get; set; }
        [ProtoMember(6)] public long symbolId { get; set; }
        [ProtoMember(7)] public long createTimestamp { get; set; }
        [ProtoMember(8)] public long executionTimestamp { get; set; }
        [ProtoMember(9)] public long utcLastUpdateTimestamp { get; set; }
        [ProtoMember(10)] public double executionPrice { get; set; }
        [ProtoMember(11)] public ProtoOATradeSide tradeSide { get; set; }
        [ProtoMember(12)] public ProtoOADealStatus dealStatus { get; set; }
        [ProtoMember(13)] public long Commission { get; set; }
        [ProtoMember(14)] public ProtoOAClosePositionDetail closePositionDetail { get; set; }
        [ProtoMember(15)] public double marginRate { get; set; }
    }

    [ProtoContract]
    public class ProtoOAClosePositionDetail
    {
        [ProtoMember(1)] public double entryPrice { get; set; }
        [ProtoMember(2)] public long grossProfit { get; set; }
        [ProtoMember(3)] public long Swap { get; set; }
        [ProtoMember(4)] public long Commission { get; set; }
        [ProtoMember(5)] public long Balance { get; set; }
        [ProtoMember(6)] public double quoteToDepositConversionRate { get; set; }
        [ProtoMember(7)] public long closedVolume { get; set; }
        [ProtoMember(8)] public long balanceVersion { get; set; }
    }

    [ProtoContract]
    public class ProtoOADepositWithdraw
    {
        [ProtoMember(1)] public long Balance { get; set; }
        [ProtoMember(2)] public long Delta { get; set; }
        [ProtoMember(3)] public long balanceVersion { get; set; }
    }

    [ProtoContract]
    public class ProtoOALightSymbol
    {
        [ProtoMember(1)] public long symbolId { get; set; }
        [ProtoMember(2)] public string symbolName { get; set; }
        [ProtoMember(3)] public bool Enabled { get; set; }
        [ProtoMember(4)] public long baseAssetId { get; set; }
        [ProtoMember(5)] public long quoteAssetId { get; set; }
        [ProtoMember(6)] public long symbolCategoryId { get; set; }
        [ProtoMember(7)] public string Description { get; set; }
    }

    [ProtoContract]
    public class ProtoOASymbol
    {
        [ProtoMember(1)] public long symbolId { get; set; }
        [ProtoMember(2)] public int Digits { get; set; }
        [ProtoMember(3)] public long maxVolume { get; set; }
        [ProtoMember(4)] public long minVolume { get; set; }
        [ProtoMember(5)] public long stepVolume { get; set; }
        [ProtoMember(6)] public double swapLong { get; set; }
        [ProtoMember(7)] public double swapShort { get; set; }
        [ProtoMember(8)] public ProtoOADayOfWeek swapRollover3Days { get; set; }
    }

    [ProtoContract]
    public class ProtoOASymbolCategory
    {
        [ProtoMember(1)] public long Id { get; set; }
        [ProtoMember(2)] public long assetClassId { get; set; }
        [ProtoMember(3)] public string Name { get; set; }
    }

    [ProtoContract]
    public class ProtoOAOrder
    {
        [ProtoMember(1)] public long orderId { get; set; }
        [ProtoMember(2)] public ProtoOATradeData tradeData { get; set; }
        [ProtoMember(3)] public ProtoOAOrderType orderType { get; set; }
        [ProtoMember(4)] public ProtoOAOrderStatus orderStatus { get; set; }
        [ProtoMember(5)] public ProtoOATimeInForce timeInForce { get; set; }
        [ProtoMember(6)] public bool trailingStopLoss { get; set; }
        [ProtoMember(7)] public long utcLastUpdateTimestamp { get; set; }
        [ProtoMember(8)] public long positionId { get; set; }
        [ProtoMember(9)] public double executionPrice { get; set; }
        [ProtoMember(10)] public long executedVolume { get; set; }
        [ProtoMember(11)] public long expirationTimestamp { get => __expirationTimestamp ?? default; set => __expirationTimestamp = value; }
        public bool ShouldSerializeexpirationTimestamp() => __expirationTimestamp != null;
        private long? __expirationTimestamp;
        [ProtoMember(12)] public double limitPrice { get => __limitPrice ?? default; set => __limitPrice = value; }
        public bool ShouldSerializelimitPrice() => __limitPrice != null;
        private double? __limitPrice;
        [ProtoMember(13)] public long relativeStopLoss { get => __relativeStopLoss ?? default; set => __relativeStopLoss = value; }
        public bool ShouldSerializerelativeStopLoss() => __relativeStopLoss != null;
        private long? __relativeStopLoss;
        [ProtoMember(14)] public long relativeTakeProfit { get => __relativeTakeProfit ?? default; set => __relativeTakeProfit = value; }
        public bool ShouldSerializerelativeTakeProfit() => __relativeTakeProfit != null;
        private long? __relativeTakeProfit;
        [ProtoMember(15)] public double stopLoss { get => __stopLoss ?? default; set => __stopLoss = value; }
        public bool ShouldSerializestopLoss() => __stopLoss != null;
        private double? __stopLoss;
        [ProtoMember(16)] public double stopPrice { get => __stopPrice ?? default; set => __stopPrice = value; }
        public bool ShouldSerializestopPrice() => __stopPrice != null;
        private double? __stopPrice;
        [ProtoMember(17)] public double takeProfit { get => __takeProfit ?? default; set => __takeProfit = value; }
        public bool ShouldSerializetakeProfit() => __takeProfit != null;
        private double? __takeProfit;
    }
}
