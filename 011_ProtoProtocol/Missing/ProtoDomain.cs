// The domain layer that src/MelviRio/ProtoApi/ProtoVendor.cs and src/MelviRio/MelviRioStatus.cs stand on and the part
// does not hold, written from their callers over the part's wire client (WSSClient) and protobuf messages: the
// trading client, account/order/position models, order requests, ids, helpers and the vendor's texts.
using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer;

namespace MelviRio
{
    internal delegate void DailyPlHandler(DailyPlRespMsg msg);
    internal delegate void ProcessLoadSlpHandler(LoadSlpMsg msg);
    internal delegate void BalanceHandler(BalanceMsg msg);
    internal delegate void PositionHandler(PositionInfoMsg msg);
    internal delegate void TradeHandler(FillTradeReportMsg msg);

    /// <summary>An orders-and-brackets batch: the login snapshot or a later order report.</summary>
    internal class LoadSlpMsg : OrdersAndBracketsResponse
    {
        public LoadSlpMsg(OrdersAndBracketsResponse response)
        {
            if (response == null)
                return;
            this.OrderInfos = response.OrderInfos;
            this.BracketsInfos = response.BracketsInfos;
            this.RequestId = response.RequestId;
            this.OverrideError = response.OverrideError;
        }
    }

    /// <summary>The trading client of the vendor: the wire client's requests and its report events.</summary>
    internal class ProtoClient
    {
        private readonly WSSClient client;
        // The wire handler made for each subscribed vendor handler; delegates compare by target and method.
        private readonly ConcurrentDictionary<Delegate, Delegate> wired = new();

        public ProtoClient(WSSClient client) => this.client = client;

        /// <summary>The wire client (the contract cache asks it directly).</summary>
        public WSSClient Client => this.client;

        public bool IsConnected => this.client.IsConnected;
        public TimeSpan PingTime => this.client.PingTime;
        public TimeSpan RoundTripTime => this.client.RoundTripTime;

        /// <summary>Opens the socket and logs in with the token; the server's refusal is the error.</summary>
        public bool IsTokenValid(CancellationToken token, out string error) => this.client.Connect(token, out error);

        public AccountHeaderMsg[] GetHeaders(CancellationToken token, out string error) => this.client.GetAccountInfos(token, out error);

        public LoadSlpMsg SendLogin(CancellationToken token, out string error) => new(this.client.GetOrdersAndBrackets(token, out error));

        public PositionInfoMsg[] GetOpenedPositions(CancellationToken token, out string error)
            => this.client.GetPositions(token, out error) ?? Array.Empty<PositionInfoMsg>();

        public BalanceMsg[] GetBalance(CancellationToken token) => this.client.GetBalances(token);

        public DailyPlRespMsg[] GetDailyPl(CancellationToken token) => this.client.GetDailyPL(token);

        public ContractRespMsg GetContract(string symbolId, CancellationToken token, out string error) => this.client.GetContract(symbolId, token, out error);

        public long? NewOrder(ClientOrder order, CancellationToken token, long requestId, out string error) => this.client.NewOrder(order, token, requestId, out error);

        public bool ModifyOrder(ModifyOrder order, CancellationToken token, out string error) => this.client.ModifyOrder(order, token, out error);

        public bool CancelOrder(long accountId, long orderId, CancellationToken token, out string error) => this.client.CancelOrder(accountId, orderId, token, out error);

        public bool ClosePosition(long contractId, long accountId, CancellationToken token, out string error) => this.client.CancelFlatSimple(contractId, accountId, token, out error);

        public bool CancelAllOrders(long accountId, CancellationToken token, out string error) => this.client.CancelAllOrdersByAccount(accountId, token, out error);

        public bool CancelAllOrders(long accountId, long contractId, CancellationToken token, out string error) => this.client.CancelAllOrdersByInstr(accountId, contractId, token, out error);

        public bool LinkOrders(long accountId, long[] orderIds, CancellationToken token, out string error) => this.client.CreateOcoGroup(accountId, orderIds, token, out error);

        public void Disconnect() => this.client.Disconnect();

        public void Subscribe(DailyPlHandler handler) { DailyPlAddedHandler w = m => handler(m); if (this.wired.TryAdd(handler, w)) this.client.DailyPlAdded += w; }
        public void Subscribe(ProcessLoadSlpHandler handler) { OrderAddedHandler w = m => handler(new LoadSlpMsg(m)); if (this.wired.TryAdd(handler, w)) this.client.OrderAdded += w; }
        public void Subscribe(BalanceHandler handler) { BalanceAddedHandler w = m => handler(m); if (this.wired.TryAdd(handler, w)) this.client.BalanceAdded += w; }
        public void Subscribe(PositionHandler handler) { PositionChangedHandler w = m => handler(m); if (this.wired.TryAdd(handler, w)) this.client.PositionChanged += w; }
        public void Subscribe(TradeHandler handler) { FillTradeReportAddedHandler w = m => handler(m); if (this.wired.TryAdd(handler, w)) this.client.FillTradeReportAdded += w; }

        public void Unsubscribe(DailyPlHandler handler) { if (this.wired.TryRemove(handler, out var w)) this.client.DailyPlAdded -= (DailyPlAddedHandler)w; }
        public void Unsubscribe(ProcessLoadSlpHandler handler) { if (this.wired.TryRemove(handler, out var w)) this.client.OrderAdded -= (OrderAddedHandler)w; }
        public void Unsubscribe(BalanceHandler handler) { if (this.wired.TryRemove(handler, out var w)) this.client.BalanceAdded -= (BalanceAddedHandler)w; }
        public void Unsubscribe(PositionHandler handler) { if (this.wired.TryRemove(handler, out var w)) this.client.PositionChanged -= (PositionChangedHandler)w; }
        public void Unsubscribe(TradeHandler handler) { if (this.wired.TryRemove(handler, out var w)) this.client.FillTradeReportAdded -= (FillTradeReportAddedHandler)w; }
    }

    /// <summary>The symbol a weekly future trades under, found by its root.</summary>
    internal class NordetiaSymbolInfo
    {
        public string Id { get; init; }
    }

    /// <summary>Looks up a symbol by its root on the trading server's contract list.</summary>
    internal class NordetiaClient
    {
        private readonly WSSClient client;

        public NordetiaClient(WSSClient client) => this.client = client;

        public NordetiaSymbolInfo GetSymbol(string root, CancellationToken token)
        {
            var contract = this.client.GetContract(root, token, out _);
            return contract == null || string.IsNullOrEmpty(contract.FeedSymbol) ? null : new NordetiaSymbolInfo { Id = contract.FeedSymbol };
        }
    }

    /// <summary>One account of the vendor: MelviRioStatus under the names the vendor calls.</summary>
    internal class Account : MelviRioStatus
    {
        public Account(AccountHeaderMsg header) : base(header)
        {
        }

        public void UpdateBalance(BalanceMsg msg) => this.Update(msg);
        public void UpdateDailyPl(DailyPlRespMsg msg) => this.Update(msg);
        public OrderInfo UpdateOrder(OrderInfoMsg msg) => this.Add(msg);
        public bool RemoveOrder(OrderInfo order) => this.Remove(order);
        public bool TryGetOrder(string orderId, out OrderInfo order) => this.Contains(orderId, out order);
        public bool TryGetOrder(long serverOrderId, out OrderInfo order) => this.Contains(serverOrderId, out order);

        /// <summary>A refused request ends here unless it concerns an order the account already holds (a failed modify).</summary>
        public bool TryFinishCurrTransaction(OrderInfoMsg msg) => this.Contains(msg.OrgServerId, out _);
    }

    /// <summary>An order of an account, kept up to date from the server's order reports.</summary>
    internal class OrderInfo
    {
        public OrderInfo(OrderInfoMsg msg)
        {
            this.AccountId = msg.AccNumber;
            this.OrderId = msg.OrgServerId;
            this.ContractId = msg.ContractId;
            this.SymbolId = msg.FeedSymbol;
            this.UniqueOrderId = UniqueIdHelper.GetOrderId(msg.AccNumber, msg.OrgServerId);
        }

        public long AccountId { get; }
        public long OrderId { get; }
        public long ContractId { get; }
        public string UniqueOrderId { get; }
        public string SymbolId { get; private set; }
        public long SeqServerId { get; private set; }
        public OrderStatus Status { get; private set; }
        public Side Side { get; private set; }
        public OrderTypeEnum OrderType { get; private set; }
        public string OrderTypeId { get; private set; }
        public double Price { get; private set; }
        public double LimitPrice { get; private set; }
        public double AveragePrice { get; private set; }
        public double FilledQty { get; private set; }
        public double TotalQty { get; private set; }
        public long LinkedGroupId { get; private set; } = -1;
        public ConcurrentDictionary<long, BracketInfoMsg> StopLossList { get; } = new();
        public ConcurrentDictionary<long, BracketInfoMsg> TakeProfitList { get; } = new();

        public void UpdateOrder(OrderInfoMsg msg)
        {
            if (!string.IsNullOrEmpty(msg.FeedSymbol))
                this.SymbolId = msg.FeedSymbol;
            this.SeqServerId = msg.SeqServerId;
            this.OrderType = msg.OrderType;
            this.OrderTypeId = msg.OrderType switch
            {
                OrderTypeEnum.Market => TradingPlatform.BusinessLayer.OrderType.Market,
                OrderTypeEnum.Limit => TradingPlatform.BusinessLayer.OrderType.Limit,
                OrderTypeEnum.Stop => TradingPlatform.BusinessLayer.OrderType.Stop,
                _ => TradingPlatform.BusinessLayer.OrderType.StopLimit,
            };
            this.Price = msg.OrderPrice;
            this.LimitPrice = msg.OrderLimitPrice;
            this.AveragePrice = msg.AvgPrice;
            // Quantities are signed by side: a sell carries negative quantities.
            var signed = msg.PendingQty != 0 ? msg.PendingQty : msg.FilledQty;
            if (signed != 0)
                this.Side = signed < 0 ? Side.Sell : Side.Buy;
            this.FilledQty = Math.Abs(msg.FilledQty);
            this.TotalQty = Math.Abs(msg.PendingQty) + Math.Abs(msg.FilledQty);
            this.LinkedGroupId = msg.OcoLinkedGroupId > 0 ? msg.OcoLinkedGroupId : -1;
            this.Status = msg.OrderState switch
            {
                OrderInfoMsg.OrderStateEnum.Canceled => OrderStatus.Cancelled,
                OrderInfoMsg.OrderStateEnum.Error => OrderStatus.Refused,
                _ when msg.FilledQty != 0 && msg.PendingQty == 0 => OrderStatus.Filled,
                _ when msg.FilledQty != 0 => OrderStatus.PartiallyFilled,
                _ => OrderStatus.Opened,
            };
        }

        /// <summary>Keeps a bracket of the order while it is live; a cancelled, refused or released one is dropped.</summary>
        public void UpdateSLTPOrder(BracketInfoMsg msg)
        {
            var list = msg.IsTarget ? this.TakeProfitList : this.StopLossList;
            if (msg.BracketState is BracketInfoMsg.BracketStateEnum.Cancelled or BracketInfoMsg.BracketStateEnum.Error
                || (msg.TotalQty != 0 && Math.Abs(msg.ReleasedQty) >= Math.Abs(msg.TotalQty)))
                list.TryRemove(msg.BracketId, out _);
            else
                list[msg.BracketId] = msg;
        }
    }

    /// <summary>A position of an account on one contract.</summary>
    internal class PositionInfo
    {
        public long AccountId { get; protected set; }
        public long ContractId { get; protected set; }
        public string SymbolId { get; protected set; }
        public double Price { get; protected set; }
        public double Quantity { get; protected set; }
        public Side Side => this.Quantity < 0 ? Side.Sell : Side.Buy;
        public bool IsOpened => this.Price != 0 && this.Quantity != 0;
        public string TerminalUniquePosId => UniqueIdHelper.GetPositionId(this.AccountId, this.ContractId);
    }

    /// <summary>A position with its day's fees and open result, kept up to date from position reports.</summary>
    internal class OpenPosition : PositionInfo
    {
        public OpenPosition(PositionInfoMsg msg)
        {
            this.AccountId = msg.AccNumber;
            this.ContractId = msg.ContractId;
            this.SymbolId = msg.FeedSymbol;
        }

        public double DailyFee { get; private set; }
        public double OpenPl { get; private set; }

        /// <summary>Takes the report's values; true when any of them changed.</summary>
        public bool Update(PositionInfoMsg msg)
        {
            var openPl = msg.HasOpenPl ? msg.OpenPl : 0;
            var changed = this.Price != msg.OpenPrice || this.Quantity != msg.OpenQuantity || this.DailyFee != msg.DailyCommissions || this.OpenPl != openPl;
            if (!string.IsNullOrEmpty(msg.FeedSymbol))
                this.SymbolId = msg.FeedSymbol;
            this.Price = msg.OpenPrice;
            this.Quantity = msg.OpenQuantity;
            this.DailyFee = msg.DailyCommissions;
            this.OpenPl = openPl;
            return changed;
        }
    }

    /// <summary>A new order as the wire client sends it; a sell carries a negative quantity.</summary>
    internal class ClientOrder : NewOrderParams
    {
        private static int lastSeqClientId = Environment.TickCount & 0x3FFFFFFF;

        internal static int NextSeqClientId() => Interlocked.Increment(ref lastSeqClientId) & 0x3FFFFFFF;

        private static ClientOrder Create(long accountId, long contractId, Side side, OrderTypeEnum type, int quantity) => new()
        {
            AccountId = accountId,
            ContractId = contractId,
            OrderType = type,
            Quantity = side == Side.Sell ? -quantity : quantity,
            SeqClientId = NextSeqClientId(),
        };

        public static ClientOrder CreateMarketOrder(long accountId, long contractId, Side side, int quantity)
            => Create(accountId, contractId, side, OrderTypeEnum.Market, quantity);

        public static ClientOrder CreateLimitOrder(long accountId, long contractId, Side side, double price, int quantity)
        {
            var order = Create(accountId, contractId, side, OrderTypeEnum.Limit, quantity);
            order.Price = price;
            return order;
        }

        /// <summary>A stop order carries its trigger in Price (as the server reports it back).</summary>
        public static ClientOrder CreateStopOrder(long accountId, long contractId, Side side, double triggerPrice, int quantity)
        {
            var order = Create(accountId, contractId, side, OrderTypeEnum.Stop, quantity);
            order.Price = triggerPrice;
            return order;
        }
    }

    /// <summary>A change of a server order and its brackets.</summary>
    internal class ModifyOrder : ModifyOrderParams
    {
        public ModifyOrder(long contractId, long accountId, long orgServerId)
        {
            this.ContractId = contractId;
            this.AccNumber = accountId;
            this.OrgServerId = orgServerId;
            this.NewSeqClientId = ClientOrder.NextSeqClientId();
        }

        public void SetQuantityAndSide(Side side, int quantity)
        {
            this.Quantity = side == Side.Sell ? -quantity : quantity;
            this.NeedUpdateParentOrder = true;
        }
    }

    /// <summary>Terminal ids of server objects: the account number and the server id.</summary>
    internal static class UniqueIdHelper
    {
        public static string GetOrderId(long accountId, long serverOrderId) => accountId + ProtoApi.ProtoVendor.SEPARATOR + serverOrderId;
        public static string GetPositionId(long accountId, long contractId) => accountId + ProtoApi.ProtoVendor.SEPARATOR + contractId;
    }

    internal static class ProtoHelper
    {
        /// <summary>A fill's signed quantity gives its side.</summary>
        public static Side GetSide(FillTradeReportMsg msg) => msg.Quantity < 0 ? Side.Sell : Side.Buy;

        /// <summary>Whether a requested SL/TP is what the bracket already holds (quantity and price or ticks).</summary>
        public static bool IsCslEqual(SlTpHolder holder, BracketInfoMsg bracket)
        {
            if ((int)holder.Quantity != Math.Abs(bracket.TotalQty))
                return false;
            return holder.PriceMeasurement == PriceMeasurement.Absolute ? holder.Price == bracket.Price : (int)holder.Price == bracket.Ticks;
        }
    }
}

namespace MelviRio.ProtoApi
{
    internal static class IdBuilder
    {
        public static string OrderId(long accountId, long serverOrderId) => UniqueIdHelper.GetOrderId(accountId, serverOrderId);
        public static string PositionId(long accountId, long contractId) => UniqueIdHelper.GetPositionId(accountId, contractId);
        public static string TradeId(long accountId, long positionId, long orderId) => accountId + ProtoVendor.SEPARATOR + positionId + ProtoVendor.SEPARATOR + orderId;
        public static string GroupOrderIdFromTransaction(long accountId, long groupId) => accountId + ProtoVendor.SEPARATOR + groupId;
    }

    /// <summary>
    /// The vendor's texts. The resource table is absent, so each text is a marker made from its name; the order type
    /// ids are the core's, the quoting asset and id separator the vendor's own constants.
    /// </summary>
    internal static class Resources
    {
        internal static string MarketOrderType => OrderType.Market;
        internal static string LimitOrderType => OrderType.Limit;
        internal static string StopOrderType => OrderType.Stop;
        internal static string QuotingAsset => ProtoVendor.QUOTING_CURRENCY_USD;
        internal static string Separator => ProtoVendor.SEPARATOR;
    internal static string AccountIdIsIncorrect => "{AccountIdIsIncorrect}";
    internal static string AccountUnknown => "{AccountUnknown}";
    internal static string AdditionalProfitTarget => "{AdditionalProfitTarget}";
    internal static string AllowDcaForOCO => "{AllowDcaForOCO}";
    internal static string AllowMultipleSLTP => "{AllowMultipleSLTP}";
    internal static string AllowStopLossTakeProfitOrders => "{AllowStopLossTakeProfitOrders}";
    internal static string BanOnRequest => "{BanOnRequest}";
    internal static string Cancelled => "{Cancelled}";
    internal static string CannotLinkOrdersFromDifferentAccounts => "{CannotLinkOrdersFromDifferentAccounts}";
    internal static string ConstantProtectionInOCO => "{ConstantProtectionInOCO}";
    internal static string CslQuantityChangeOnPartCloseEnabled => "{CslQuantityChangeOnPartCloseEnabled}";
    internal static string DailyFee => "{DailyFee}";
    internal static string DailyPl => "{DailyPl}";
    internal static string DailyPlNet => "{DailyPlNet}";
    internal static string Details => "{Details}";
    internal static string EmptyOrderId => "{EmptyOrderId}";
    internal static string EnableCloseFIFOLIFOFirst => "{EnableCloseFIFOLIFOFirst}";
    internal static string Environment => "{Environment}";
    internal static string General => "{General}";
    internal static string InvalidAccountId => "{InvalidAccountId}";
    internal static string InvalidSLTP => "{InvalidSLTP}";
    internal static string Margin => "{Margin}";
    internal static string MultipleCloseTrades => "{MultipleCloseTrades}";
    internal static string NotSupportedOrderType => "{NotSupportedOrderType}";
    internal static string OCOBracketsAllowedToFire => "{OCOBracketsAllowedToFire}";
    internal static string OpenOrdersCount => "{OpenOrdersCount}";
    internal static string OpenPl => "{OpenPl}";
    internal static string OpenPositionsCount => "{OpenPositionsCount}";
    internal static string OrderUnknown => "{OrderUnknown}";
    internal static string Product => "{Product}";
    internal static string RequiredSLTPEnabled => "{RequiredSLTPEnabled}";
    internal static string Status => "{Status}";
    internal static string SupportCSL => "{SupportCSL}";
    internal static string SupportCloseOrderByHistory => "{SupportCloseOrderByHistory}";
    internal static string SupportClosePosition => "{SupportClosePosition}";
    internal static string SupportOCO => "{SupportOCO}";
    internal static string SymbolNotAvailableToTrade => "{SymbolNotAvailableToTrade}";
    internal static string SymbolNotFound => "{SymbolNotFound}";
    internal static string SymbolWithSuchIdPassedIsNotAvaliableToTrade => "{SymbolWithSuchIdPassedIsNotAvaliableToTrade}";
    internal static string TooLittleOrdersForLink => "{TooLittleOrdersForLink}";
    internal static string TrailingMaxDrawdown => "{TrailingMaxDrawdown}";
    internal static string TrailingMaxDrawdownIntraday => "{TrailingMaxDrawdownIntraday}";
    internal static string UnexpectedOrderIdFormat => "{UnexpectedOrderIdFormat}";
    internal static string WeekSymbolIdentifier => "{WeekSymbolIdentifier}";    }
}
