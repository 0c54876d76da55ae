/*
 * Tracks one account's live state: balance figures, open orders, per-contract daily P/L and
 * positions, all held in concurrent dictionaries. The update methods take protocol messages and
 * store them by id. They then recompute the account totals from every stored entry, so each total
 * reflects the latest message per contract. Positions move between an open map and a closed-only
 * map as their quantity drops to zero and returns. A string map lets orders be found by their
 * unique id or by a numeric server id.
 */
using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer;
using ProtoProtocol;
using static MelviRio.SettingsNames;

namespace MelviRio;

internal class MelviRioStatus : IDisposable
{
    private readonly IDictionary<long, OrderInfo> openOrders;
    /// <summary>
    /// Maps each order's unique id to its server order id, so the string overload of Contains can
    /// reach openOrders.
    /// </summary>
    private readonly IDictionary<string, long> orderIds;
    /// <summary>
    /// Holds the latest daily P/L message per contract id; a new message for a contract replaces
    /// the previous one.
    /// </summary>
    private readonly IDictionary<long, DailyPlRespMsg> instrDailyPl;
    private readonly IDictionary<long, OpenPosition> openProfitLossPositions;
    /// <summary>
    /// Holds positions whose last update had a zero open price or quantity. They stay here so their
    /// fees still count in DailyFee, and they are reused if the contract opens again.
    /// </summary>
    private readonly IDictionary<long, OpenPosition> enqueuedClosedOnlyPositions;
    /// <summary>
    /// Sentinel for "no value": balance fields equal to it become null, and daily P/L fields equal
    /// to it are left out of the sums.
    /// </summary>
    private const short NONE = -1;

    public long Id { get; }
    public string Name { get; }
    public string Description { get; }
    public AccountStatusEnum Status { get; }
    public double Balance { get; private set; }
    public double MarginAvailable { get; private set; }
    public double? StopDrawdownBalance { get; private set; }
    public double? IntradayStopDrawdownBalance { get; private set; }
    public double? ProfitTarget { get; private set; }

    public double? DailyPl
    {
        get;
        private set;
    }

    public double? DailyPlNet
    {
        get;
        private set;
    }

    public double? DailyFee
    {
        get;
        private set;
    }

    public double? OpenPl
    {
        get;
        private set;
    }

    public OpenPosition[] OpenPositions => openProfitLossPositions.Values.ToArray();

    public int OpenPositionsCount => openProfitLossPositions.Count;

    public OrderInfo[] OpenOrders => openOrders.Values.ToArray();

    public int OpenOrdersCount => openOrders.Count;

    public MelviRioStatus(long accountNumber, string accountHeader, string accountDescription, AccountStatusEnum accountStatus)
    {
        Id = accountNumber;
        Name = accountHeader;
        Description = accountDescription;
        Status = accountStatus;

        openOrders = new ConcurrentDictionary<long, OrderInfo>();
        orderIds = new ConcurrentDictionary<string, long>();
        instrDailyPl = new ConcurrentDictionary<long, DailyPlRespMsg>();
        openProfitLossPositions = new ConcurrentDictionary<long, OpenPosition>();
        enqueuedClosedOnlyPositions = new ConcurrentDictionary<long, OpenPosition>();
    }

    public MelviRioStatus(AccountHeaderMsg accountHeader) :
        this(accountHeader.accountNumber, accountHeader.accountHeader, accountHeader.accountDescription, accountHeader.Status)
    {
    }

    internal void Update(BalanceMsg balanceMsg)
    {
        Balance = balanceMsg.Balance;
        // Margin used is subtracted from the balance; for example, a balance of 10000 with 2500
        // used gives 7500 available.
        MarginAvailable = balanceMsg.Balance - balanceMsg.MarginUsed;
        StopDrawdownBalance = balanceMsg.StopDrawdownOverall == NONE ? null : balanceMsg.StopDrawdownOverall;
        IntradayStopDrawdownBalance = balanceMsg.StopDrawdownIntraday == NONE ? null : balanceMsg.StopDrawdownIntraday;
        ProfitTarget = balanceMsg.ProfitTarget == NONE ? null : balanceMsg.ProfitTarget;
    }

    internal void Update(DailyPlRespMsg dailyPl)
    {
        if (dailyPl == null) return;
        // Sums are rebuilt from all stored contracts rather than adjusted step by step. For
        // example, contract 1 at 50 and contract 2 at -30 give a DailyPl of 20.
        instrDailyPl[dailyPl.ContractId] = dailyPl;

        double dailyPlRes = 0, dailyPlNetRes = 0;
        foreach (var dailyPlRespMsg in instrDailyPl.Values)
        {
            if (dailyPlRespMsg.DailyPl != NONE) dailyPlRes += dailyPlRespMsg.DailyPl;
            if (dailyPlRespMsg.DailyNetPl != NONE) dailyPlNetRes += dailyPlRespMsg.DailyNetPl;
        }

        DailyPl = dailyPlRes;
        DailyPlNet = dailyPlNetRes;
    }

    internal bool UpdatePosition(PositionInfoMsg positionInfo, out OpenPosition? position)
    {
        position = null;
        var instrId = positionInfo.ContractId;
        var res = false;

        // NEW or UPDATE
        if (positionInfo.OpenPrice != 0 && positionInfo.OpenQuantity != 0)
        {
            // POSITION HAS CLOSED, BUT WAS OPENED BEFORE
            if (enqueuedClosedOnlyPositions.TryGetValue(instrId, out position))
            {
                // Moves the position object set aside when the contract went flat back into the
                // open map, so the same object is kept instead of a new one being made.
                openProfitLossPositions[instrId] = position;
                enqueuedClosedOnlyPositions.Remove(instrId);
            }
            // IF POSITION NOT HAS CLOSED OR OPENED YET, THIN CREATE NEW
            else if (!openProfitLossPositions.TryGetValue(instrId, out position))
            {
                openProfitLossPositions[instrId] = position = new OpenPosition(positionInfo);
            }

            // In this branch, the position's own Update decides whether totals are recomputed and
            // true is returned.
            res = position.Update(positionInfo);
        }//POSITION HAS BEEN CLOSED OR FLIPPED
        else 
        {
            //POSITION HAS CLOSED
            if (openProfitLossPositions.TryGetValue(instrId, out position))
            {
                // The position is moved rather than dropped, so its daily fee keeps counting after
                // it closes.
                enqueuedClosedOnlyPositions[instrId] = position;
                openProfitLossPositions.Remove(instrId);
            }//POSITION HAS CLOSED WITHOUT ANY OPENS
            else if (!enqueuedClosedOnlyPositions.TryGetValue(instrId, out position))
            {
                enqueuedClosedOnlyPositions[instrId] = position = new OpenPosition(positionInfo);
            }

            // Unlike the open branch, the result of Update is ignored here and the totals are
            // always recomputed.
            position.Update(positionInfo);

            //Forced to "update" position, because of positions object-reference in other thread
            res = true;
        }

        // Totals are rebuilt from all positions: fees come from both maps, and open P/L only from
        // open ones. For example, open fees of 3 and 2 plus a closed fee of 1 give a DailyFee of
        // 6.
        if (res)
        {
            double dailyFee = 0d, openPl = 0d;
            foreach (var pos in openProfitLossPositions.Values)
            {
                dailyFee += pos.DailyFee;
                openPl += pos.OpenPl;
            }

            foreach (var pos in enqueuedClosedOnlyPositions.Values)
            {
                dailyFee += pos.DailyFee;
            }

            DailyFee = dailyFee;
            OpenPl = openPl;
        }

        return res;
    }

    internal OrderInfo Add(OrderInfoMsg orderInfo)
    {
        // Keyed by OrgServerId. An existing entry is returned unchanged, so a repeated message
        // does not replace it.
        if (!openOrders.TryGetValue(orderInfo.OrgServerId, out var order)) openOrders[orderInfo.OrgServerId] = order = new OrderInfo(orderInfo);
        // The first mapping for a unique id wins, and later duplicates are ignored.
        if (!orderIds.ContainsKey(order.UniqueOrderId)) orderIds[order.UniqueOrderId] = order.OrderId;
        return order;
    }

    internal bool Remove(OrderInfo orderInfo)
    {
        var res = openOrders.Remove(orderInfo.OrderId);
        // The string mapping is removed only when the order was actually present in openOrders.
        if (res) orderIds.Remove(orderInfo.UniqueOrderId);
        return res;
    }

    internal bool Contains(OrderInfoMsg orderInfo)
    {
        return openOrders.ContainsKey(orderInfo.SeqServerId);
    }

    internal bool Contains(long serverOrderId, out OrderInfo? orderInfo)
    {
        return openOrders.TryGetValue(serverOrderId, out orderInfo);
    }

    internal bool Contains(string orderId, out OrderInfo? orderInfo)
    {
        // The string is first tried as a unique id, then parsed as a numeric server id. For
        // example, "12345" with no mapping looks up key 12345.
        if (orderIds.TryGetValue(orderId, out long serverOrderId) || long.TryParse(orderId, out serverOrderId))
            return openOrders.TryGetValue(serverOrderId, out orderInfo);

        orderInfo = null;
        return false;
    }

    /// <summary>
    /// Clears only the stored collections; the scalar totals keep their last values.
    /// </summary>
    public void Dispose()
    {
        openOrders.Clear();
        orderIds.Clear();
        instrDailyPl.Clear();
        openProfitLossPositions.Clear();
        enqueuedClosedOnlyPositions.Clear();
    }
}
