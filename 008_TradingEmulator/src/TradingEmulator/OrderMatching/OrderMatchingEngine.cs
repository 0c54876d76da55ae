/*
 * Emulates order matching for one symbol. Requests can be queued from any thread and are applied
 * on the next Process call, which then checks every open order for expiry and matches it against
 * the supplied DomWrapper book. Results leave the engine only through events: order updates and
 * refusal tickets on NewMessage, status changes on NewOrderHistory, fills on NewTrade, and
 * last-trade and book changes on NewQuote. A fill takes size out of the book levels, updates
 * account reserves and margin through the per-account calculators, updates the position keeper,
 * and may place stop-loss and take-profit child orders. Only the request queue and id map are
 * concurrent collections; openOrders is a plain List with no locking, so the calls that touch it
 * must run on one thread.
 */
#nullable enable
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using System;
using System.Linq;
using System.Collections.Generic;
using System.Collections.Concurrent;
using EmulatorBasedHelper;
using TradingEmulator.AccountInfo;
using TradingEmulator.EmulatorApi;

namespace TradingEmulator.OrderMatching;

/// <summary>
/// Owns the open-order list for the symbol in messageSymbol; callers drive it only through
/// EnqueueRequest, Process and CancelAccountOrders.
/// </summary>
internal sealed class OrderMatchingEngine
{
    public event Action<MessageQuote>? NewQuote;
    public event Action<MessageTrade>? NewTrade;
    public event Action<MessageOrderHistory>? NewOrderHistory;
    public event Action<Message>? NewMessage;
    private readonly MessageSymbol messageSymbol;
    private readonly TradingEmulator.Common.ICurrentTimeProvider timeProvider;
    /// <summary>
    /// Live orders. Process walks a copy of this list because filling an order can add stop-loss
    /// and take-profit children to it.
    /// </summary>
    private readonly List<MessageOpenOrder> openOrders = new();
    /// <summary>
    /// Filled by EnqueueRequest and drained at the start of each Process call, so requests take
    /// effect in the order they were queued.
    /// </summary>
    private readonly ConcurrentQueue<RequestParameters> pendingRequests = new();
    /// <summary>
    /// Maps RequestId to the order id already returned to the caller. CreateOpenOrder removes the
    /// entry, so each mapping is used at most once.
    /// </summary>
    private readonly ConcurrentDictionary<long, string> requestOrderIds = new();
    private readonly IPositionKeeperProvider emulatorBridge;
    private readonly IDictionary<string, AccountInfoCalculatorBase> infoCalculators;
    /// <summary>
    /// Group siblings that UpdateFilledOrder cancelled during a fill. Their cancel events are
    /// already sent, so Process only removes them from openOrders without cancelling them again.
    /// </summary>
    private readonly HashSet<string> cancelledGroupOrderIds = new();
    /// <summary>
    /// Read from the provider on every access, so several reads during one fill can differ if the
    /// provider's clock moves.
    /// </summary>
    private DateTime CurrentDateTime => timeProvider.CurrentDateTimeUTC;

    public OrderMatchingEngine(
        IPositionKeeperProvider emulatorBridge,
        IDictionary<string, AccountInfoCalculatorBase> infoCalculators,
        MessageSymbol messageSymbol,
        TradingEmulator.Common.ICurrentTimeProvider timeProvider)
    {
        this.emulatorBridge = emulatorBridge;
        this.infoCalculators = infoCalculators;
        this.messageSymbol = messageSymbol;
        this.timeProvider = timeProvider;
    }

    /// <summary>
    /// Returns the order id before the request is processed. A modify request reuses the target
    /// order's id, which may be null; any other request gets a fresh GUID. A repeated RequestId
    /// overwrites the earlier mapping.
    /// </summary>
    public string EnqueueRequest(RequestParameters requestParameters)
    {
        string? orderId = requestParameters is ModifyOrderRequestParameters modifyParameters
            ? modifyParameters.OrderId
            : Guid.NewGuid().ToString();
        requestOrderIds[requestParameters.RequestId] = orderId;
        pendingRequests.Enqueue(requestParameters);
        return orderId;
    }

    /// <summary>
    /// Requests are drained first, so an order placed in this pass can fill against the same book
    /// in the same call.
    /// </summary>
    public void Process(DomWrapper dom)
    {
        while (pendingRequests.TryDequeue(out var requestParameters))
        {
            HandleRequest(requestParameters);
        }

        if (!openOrders.Any())
            return;

        var filledOrders = new List<MessageOpenOrder>();

        // A copy is iterated because TryFillOrder can add child orders to openOrders. Those
        // children are first matched on the next Process call.
        foreach (var openOrder in openOrders.ToArray())
        {
            // The cancel events for this order were sent when its group sibling filled, so it is
            // only dropped here.
            if (cancelledGroupOrderIds.Contains(openOrder.OrderId))
            {
                filledOrders.Add(openOrder);
                cancelledGroupOrderIds.Remove(openOrder.OrderId);

                continue;
            }

            // A good-till-date order whose ExpirationTime is default never expires.
            if (openOrder.TimeInForce == TimeInForce.GoodTillDate
                && openOrder.ExpirationTime != default
                && openOrder.ExpirationTime < CurrentDateTime)
            {
                filledOrders.Add(openOrder);
                CancelOrder(openOrder);

                continue;
            }

            if (openOrder.TimeInForce == TimeInForce.Day)
            {
                // Day orders expire after more than 24 hours since LastUpdateTime, not at a
                // calendar boundary. An order placed at 10:00 survives until strictly after 10:00
                // the next day.
                if (CurrentDateTime - openOrder.LastUpdateTime > TimeSpan.FromDays(1))
                {
                    filledOrders.Add(openOrder);
                    CancelOrder(openOrder);

                    continue;
                }
            }

            // Buys match against asks and sells against bids. Any other side value never fills and
            // stays open.
            var isFilled = openOrder.Side switch
            {
                Side.Buy => TryFillOrder(dom, openOrder, QuotePriceType.Ask),
                Side.Sell => TryFillOrder(dom, openOrder, QuotePriceType.Bid),
                _ => false
            };

            // True also covers orders that TryFillOrder cancelled (fill-or-kill,
            // immediate-or-cancel, margin failure), since true means the order must leave the
            // list.
            if (isFilled)
                filledOrders.Add(openOrder);
        }

        // Removal is deferred so the snapshot loop never sees a changing list.
        foreach (var filledOrder in filledOrders)
        {
            openOrders.Remove(filledOrder);
        }
    }

    /// <summary>
    /// Cancels immediately instead of queuing. Requests still pending for the account are not
    /// affected.
    /// </summary>
    public void CancelAccountOrders(string accountId)
    {
        foreach (MessageOpenOrder openOrder in openOrders.Where(n => n.AccountId == accountId).ToArray())
        {
            CancelOrder(openOrder);
            openOrders.Remove(openOrder);
        }
    }

    /// <summary>
    /// Dispatches on the runtime request type. Each refusal sends a refuse deal ticket through
    /// NewMessage and returns without changing state; an unknown type throws.
    /// </summary>
    private void HandleRequest(RequestParameters requestParameters)
    {
        switch (requestParameters)
        {
            case PlaceOrderRequestParameters r:
                {
                    var messageOpenOrder = CreateOpenOrder(r);
                    // The order is linked to an existing position, which must be found in the
                    // account's position keeper.
                    if (!string.IsNullOrEmpty(r.PositionId))
                    {
                        if (!emulatorBridge.낿(messageOpenOrder.SymbolId, messageOpenOrder.AccountId, out PositionKeeping.PositionKeeper netPositionCalculator))
                        {
                            this.NewMessage?.Invoke(MessageDealTicket.CreateRefuseDealTicket(a.aa.냎()));
                            return;
                        }

                        var position = netPositionCalculator.GetPosition(r.PositionId);
                        if (position is null)
                        {
                            this.NewMessage?.Invoke(MessageDealTicket.CreateRefuseDealTicket(a.aa.낰() + messageOpenOrder.PositionId + a.aa.낣()));
                            return;
                        }

                        // A quantity covering the whole position turns the order into a full
                        // closing order. Only four order type ids are allowed. The side is flipped
                        // and the quantity is clipped to the position: for example, a long 5 with
                        // a request for 8 becomes a sell of 5, good till cancel.
                        if (r.Quantity >= position.Quantity)
                        {
                            var orderTypeId = messageOpenOrder.OrderTypeId;
                            if (orderTypeId != a.aa.냯()
                                && orderTypeId != a.aa.냬()
                                && orderTypeId != a.aa.납()
                                && orderTypeId != a.aa.낷())
                            {
                                this.NewMessage?.Invoke(MessageDealTicket.CreateRefuseDealTicket(messageOpenOrder.OrderTypeId + a.aa.냂()));
                                return;
                            }

                            messageOpenOrder.PositionId = netPositionCalculator.GetFillPositionId(r.PositionId);
                            messageOpenOrder.Side = position.Side == Side.Buy
                                ? Side.Sell
                                : Side.Buy;
                            messageOpenOrder.TotalQuantity = position.Quantity;
                            messageOpenOrder.TimeInForce = TimeInForce.GoodTillCancel;

                            // The flag read back by OrderAdditionalSettings.GetFlag in
                            // TryFillOrder caps fills at the quantity the position keeper reports.
                            // For a closing order it is set only when the symbol does not use
                            // hedging.
                            if (r.Symbol.NettingType != NettingType.Hedging)
                            {
                                OrderAdditionalSettings.SetFlag(messageOpenOrder, true);
                            }
                        }
                    }

                    if (!this.infoCalculators.TryGetValue(messageOpenOrder.AccountId, out var info))
                    {
                        this.NewMessage?.Invoke(MessageDealTicket.CreateRefuseDealTicket(a.aa.낤()));
                        return;
                    }

                    // Margin is checked with price 0 at placement time; orders of the types
                    // checked in TryFillOrder are checked again at each level's price during the
                    // fill.
                    if (!info.CheckMargin(messageOpenOrder, this.messageSymbol, 0))
                    {
                        this.NewMessage?.Invoke(MessageDealTicket.CreateRefuseDealTicket(a.aa.냭()));
                        return;
                    }

                    // The order is stored and announced before the reserve is updated, so
                    // subscribers see it as open first.
                    this.openOrders.Add(messageOpenOrder);

                    this.NewMessage?.Invoke(messageOpenOrder);

                    var orderHistory = new MessageOrderHistory(messageOpenOrder)
                    {
                        Status = OrderStatus.Open,
                    };

                    this.NewOrderHistory?.Invoke(orderHistory);
                    info.UpdateReservedByOrderAdd(messageOpenOrder, this.messageSymbol);
                }
                break;

            case ModifyOrderRequestParameters r:
                {
                    // The replacement order gets the existing order's id, because EnqueueRequest
                    // stored it in requestOrderIds.
                    var messageOpenOrder = CreateOpenOrder(r);
                    var existingOrder = openOrders.FirstOrDefault(n => n.OrderId == messageOpenOrder.OrderId);
                    if (existingOrder is null)
                    {
                        this.NewMessage?.Invoke(MessageDealTicket.CreateRefuseDealTicket($"{a.aa.너()}{messageOpenOrder.OrderId}{a.aa.난()}"));
                        return;
                    }

                    // The new total must exceed what is already filled. With 3 filled, a new total
                    // of 3 is refused.
                    if (existingOrder.FilledQuantity >= messageOpenOrder.TotalQuantity)
                    {
                        this.NewMessage?.Invoke(MessageDealTicket.CreateRefuseDealTicket(a.aa.냣()));
                        return;
                    }

                    // A modify cannot move an order to a different position or change its position
                    // link.
                    if (existingOrder.PositionId != r.PositionId)
                    {
                        this.NewMessage?.Invoke(MessageDealTicket.CreateRefuseDealTicket(a.aa.넎()));

                        return;
                    }

                    if (!this.infoCalculators.TryGetValue(messageOpenOrder.AccountId, out var info))
                    {
                        this.NewMessage?.Invoke(MessageDealTicket.CreateRefuseDealTicket(a.aa.낤()));
                        return;
                    }

                    if (!info.CheckMargin(messageOpenOrder, this.messageSymbol, 0))
                    {
                        this.NewMessage?.Invoke(MessageDealTicket.CreateRefuseDealTicket(a.aa.냤()));
                        return;
                    }

                    // CreateOpenOrder does not copy PositionId, so it is taken from the request
                    // here.
                    messageOpenOrder.PositionId = r.PositionId;
                    if (!string.IsNullOrEmpty(messageOpenOrder.PositionId))
                    {
                        OrderAdditionalSettings.SetFlag(messageOpenOrder, true);
                    }

                    // The old order's reserve is released before the new one is reserved, and
                    // FilledQuantity carries over so the remaining quantity is preserved.
                    this.openOrders.Remove(existingOrder);
                    info.UpdateReservedByOrderRemove(existingOrder, this.messageSymbol);

                    messageOpenOrder.FilledQuantity = existingOrder.FilledQuantity;
                    this.openOrders.Add(messageOpenOrder);
                    info.UpdateReservedByOrderAdd(messageOpenOrder, this.messageSymbol);

                    this.NewMessage?.Invoke(messageOpenOrder);

                    var orderHistory = new MessageOrderHistory(messageOpenOrder)
                    {
                        Status = OrderStatus.Open,
                    };

                    this.NewOrderHistory?.Invoke(orderHistory);
                }
                break;

            case CancelOrderRequestParameters r:
                {
                    var openOrder = openOrders.FirstOrDefault(n => n.OrderId == r.OrderId);
                    if (openOrder is null)
                    {
                        this.NewMessage?.Invoke(MessageDealTicket.CreateRefuseDealTicket($"{a.aa.냡()}{r.OrderId}{a.aa.낙()}"));
                        return;
                    }

                    // The order leaves the list before the cancel events, because CancelOrder does
                    // not remove orders itself.
                    this.openOrders.Remove(openOrder);
                    this.CancelOrder(openOrder);
                }
                break;

            // The position keeper is looked up with this engine's symbol id rather than a symbol
            // taken from the request.
            case ClosePositionRequestParameters r:
                {
                    if (!emulatorBridge.낿(this.messageSymbol.Id, r.Position.Account.Id, out PositionKeeping.PositionKeeper netPositionCalculator))
                    {
                        this.NewMessage?.Invoke(MessageDealTicket.CreateRefuseDealTicket(a.aa.냎()));
                        return;
                    }

                    var position = netPositionCalculator.GetPosition(r.Position.Id);
                    if (position is null)
                    {
                        // A missing position throws instead of sending a refusal. The exception
                        // leaves Process, and any requests still queued wait for the next call.
                        throw new Exception(a.aa.낗());
                    }

                    double closeQuantity = r.CloseQuantity;
                    // NaN or zero means close the whole position.
                    if (double.IsNaN(closeQuantity) || closeQuantity == 0.0d)
                    {
                        closeQuantity = position.Quantity;
                    }

                    // Unlike a placed order, the closing order is added with no margin check and
                    // takes the side opposite the position.
                    var message = new MessageOpenOrder(position.SymbolId)
                    {
                        PositionId = position.PositionId,
                        OrderId = Guid.NewGuid().ToString(),
                        AccountId = position.AccountId,
                        OrderTypeId = a.aa.낷(),
                        TotalQuantity = closeQuantity,
                        Side = position.Side == Side.Buy
                            ? Side.Sell
                            : Side.Buy,
                        TimeInForce = TimeInForce.GoodTillCancel,
                        LastUpdateTime = timeProvider.CurrentDateTimeUTC,
                        Status = OrderStatus.Open,
                    };

                    // Capping fills at the position quantity stops the close from overshooting
                    // into a reversed position.
                    OrderAdditionalSettings.SetFlag(message, true);

                    if (!infoCalculators.TryGetValue(message.AccountId, out var info))
                    {
                        this.NewMessage?.Invoke(MessageDealTicket.CreateRefuseDealTicket(a.aa.낤()));
                        return;
                    }

                    this.openOrders.Add(message);
                    info.UpdateReservedByOrderAdd(message, this.messageSymbol);
                    this.NewMessage?.Invoke(message);

                    var orderHistory = new MessageOrderHistory(message)
                    {
                        Status = OrderStatus.Open,
                    };
                    this.NewOrderHistory?.Invoke(orderHistory);
                }

                break;

            // Every child shares one new group id and is handled through the same recursion, so
            // each can be refused on its own. A child whose RequestId was never queued gets a
            // fresh GUID in CreateOpenOrder.
            case PlaceMultiOrderOrderRequestParameters r:
                {
                    var groupId = Guid.NewGuid().ToString();
                    foreach (var parameters in r.OrderParameters)
                    {
                        parameters.GroupId = groupId;
                        HandleRequest(parameters);
                    }
                }
                break;

            case LinkOCORequestParameters r:
                {
                    string[] ordersToLink = r.OrdersToLink.Select(n => n.Id).ToArray();

                    // Ids that are not currently open are ignored. Linking replaces any earlier
                    // group id, and each linked order is announced again.
                    var ocoOrders = this.openOrders.Where(n => ordersToLink.Contains(n.OrderId));
                    var groupId = Guid.NewGuid().ToString();
                    foreach (var order in ocoOrders)
                    {
                        order.GroupId = groupId;
                        this.NewMessage?.Invoke(order);

                        var historyOrder = new MessageOrderHistory(order)
                        {
                            Status = OrderStatus.Open,
                        };

                        this.NewOrderHistory?.Invoke(historyOrder);
                    }
                }

                break;

            default:
                throw new Exception(a.aa.냕());
        }
    }

    /// <summary>
    /// Returns true when the order must leave openOrders, either because it is fully filled or
    /// because it was cancelled here; false keeps it resting. Triggers use only the first level,
    /// while fills walk the levels in collection order.
    /// </summary>
    private bool TryFillOrder(DomWrapper dom, MessageOpenOrder messageOpenOrder, QuotePriceType quotePriceType)
    {
        AccountInfoCalculatorBase infoCalculator;
        // The lookup results are not checked; the calculator and keeper are used later as found.
        this.infoCalculators.TryGetValue(messageOpenOrder.AccountId, out infoCalculator);

        PositionKeeping.PositionKeeper netPositionCalculator;
        this.emulatorBridge.낿(messageSymbol.Id, messageOpenOrder.AccountId, out netPositionCalculator);
        var priceLevelsCollection = quotePriceType switch
        {
            QuotePriceType.Bid => dom.Bids,
            QuotePriceType.Ask => dom.Asks,
            _ => throw new Exception(a.aa.냀())
        };
        var priceLevels = priceLevelsCollection;
        if ((priceLevels is null) || (!priceLevels.Any()))
        {
            return false;
        }

        // The first level is treated as the best price for trigger checks.
        var priceLevel = priceLevels.First();

        // Before any fill, the trigger trails the best price by TrailOffset ticks and only moves
        // in the order's favour. With tick 0.25, offset 4 and a best ask of 100, a buy's candidate
        // is 101: an existing trigger of 102 moves to 101, while 100.5 stays.
        if (messageOpenOrder.OrderTypeId == a.aa.납()
            && messageOpenOrder.FilledQuantity == 0)
        {
            var triggerPrice = ApplyTicksOffset(priceLevel.Price, messageOpenOrder.TrailOffset
                                                   * (messageOpenOrder.Side == Side.Buy
                                                       ? 1
                                                       : -1), messageSymbol.VariableTickList.FirstOrDefault().TickSize);
            if (double.IsNaN(messageOpenOrder.TriggerPrice)
                || (messageOpenOrder.Side == Side.Buy
                    && (messageOpenOrder.TriggerPrice - triggerPrice) > double.Epsilon)
                || (messageOpenOrder.Side == Side.Sell
                    && (triggerPrice - messageOpenOrder.TriggerPrice) > double.Epsilon))
            {
                messageOpenOrder.TriggerPrice = triggerPrice;
                this.NewMessage?.Invoke(messageOpenOrder);

                var orderHistory = new MessageOrderHistory(messageOpenOrder)
                {
                    Status = OrderStatus.Open,
                };
                this.NewOrderHistory?.Invoke(orderHistory);
            }
        }

        // Decimal arithmetic keeps repeated subtraction of fill sizes from leaving binary residue
        // that would defeat the exact zero checks below.
        decimal quantityLeft = ((decimal)messageOpenOrder.TotalQuantity
                                - (decimal)messageOpenOrder.FilledQuantity);
        decimal remainingFillQuantity = quantityLeft;

        // Flagged orders fill at most what the keeper reports for them. With nothing left,
        // fill-or-kill and position-linked orders are cancelled; the rest stay open without
        // filling.
        if (OrderAdditionalSettings.GetFlag(messageOpenOrder))
        {
            decimal positionQuantity = (decimal)netPositionCalculator.낿(messageOpenOrder);
            if (positionQuantity <= 0)
            {
                if (messageOpenOrder.TimeInForce == TimeInForce.FillOrKill
                    || (!string.IsNullOrEmpty(messageOpenOrder.PositionId)))
                {
                    this.CancelOrder(messageOpenOrder);
                    return true;
                }
            }

            remainingFillQuantity = Math.Min(remainingFillQuantity, positionQuantity);
        }

        // The order types with ids 냯 and 납 wait for the best price to reach the trigger: buys need
        // the price at or above it, sells at or below. After a partial fill this check is skipped.
        if (messageOpenOrder.OrderTypeId == a.aa.냯()
            || messageOpenOrder.OrderTypeId == a.aa.납())
        {
            if (messageOpenOrder.FilledQuantity == 0)
            {
                if ((messageOpenOrder.Side == Side.Buy
                     && priceLevel.Price < messageOpenOrder.TriggerPrice)
                    || (messageOpenOrder.Side == Side.Sell
                        && priceLevel.Price > messageOpenOrder.TriggerPrice))
                {
                    return false;
                }
            }
        }

        // The filtered levels are materialised so the fill-or-kill sum and the fill loop see the
        // same set.
        var filteredPriceLevels = FilterPriceLevels(priceLevels, messageOpenOrder).ToArray();

        // Fill-or-kill needs the whole remainder available at once. Remaining 10 against levels of
        // 4 and 5 is cancelled.
        if (messageOpenOrder.TimeInForce == TimeInForce.FillOrKill)
        {
            if (quantityLeft
                > (decimal)filteredPriceLevels.Sum(n => n.Size))
            {
                this.CancelOrder(messageOpenOrder);
                return true;
            }
        }

        // The position cap left nothing to fill in this pass, so the order stays open.
        if (remainingFillQuantity == 0)
        {
            return false;
        }

        if (quantityLeft < 0)
        {
            throw new Exception(a.aa.냞());
        }

        foreach (var priceLevelItem in filteredPriceLevels)
        {
            if (priceLevelItem.Size < double.Epsilon)
            {
                throw new Exception(a.aa.냼());
            }

            if (messageOpenOrder.OrderTypeId == a.aa.낷()
                || messageOpenOrder.OrderTypeId == a.aa.납())
            {
                // Orders of these two types are margin-checked at each level's price, and a
                // failure cancels the rest of the order.
                if (!infoCalculator.CheckMargin(messageOpenOrder, this.messageSymbol, priceLevelItem.Price))
                {
                    this.CancelOrder(messageOpenOrder);
                    return true;
                }
            }

            // Each level gives at most its size and never more than the capped remainder.
            decimal fillQuantity = Math.Min((decimal)priceLevelItem.Size, remainingFillQuantity);
            var trade = new MessageTrade
            {
                TradeId = Guid.NewGuid().ToString(),
                SymbolId = messageOpenOrder.SymbolId,
                AccountId = messageOpenOrder.AccountId,
                DateTime = this.CurrentDateTime,
                Comment = messageOpenOrder.Comment,
                OrderId = messageOpenOrder.OrderId,
                OrderTypeId = messageOpenOrder.OrderTypeId,
                Side = messageOpenOrder.Side,
                Price = priceLevelItem.Price,
                Quantity = (double)fillQuantity,
            };

            remainingFillQuantity -= fillQuantity;
            quantityLeft -= fillQuantity;
            // The book level itself is reduced, so later orders in the same Process call see less
            // liquidity.
            priceLevelItem.Size -= (double)fillQuantity;

            if (quantityLeft < 0)
                throw new Exception(a.aa.냞());

            // The size filled before this trade weights the running average. For 2 at 100 then 3
            // at 101, the average is (2×100 + 3×101) / 5 = 100.6.
            decimal filledQuantity = (decimal)messageOpenOrder.FilledQuantity;
            messageOpenOrder.FilledQuantity = (double)((decimal)messageOpenOrder.FilledQuantity
                                                       + fillQuantity);
            messageOpenOrder.AverageFillPrice = messageOpenOrder.AverageFillPrice.IsNanOrDefault()
                ? trade.Price
                : (double)((filledQuantity * (decimal)messageOpenOrder.AverageFillPrice
                   + (decimal)trade.Price
                   * (decimal)trade.Quantity) / (decimal)messageOpenOrder.FilledQuantity);

            // FilledQuantity is already updated here, which PlaceStopLossTakeProfit relies on to
            // work out how much earlier fills covered.
            this.UpdateFilledOrder(messageOpenOrder, quantityLeft == 0, infoCalculator);
            this.PlaceStopLossTakeProfit(messageOpenOrder, trade, netPositionCalculator);

            netPositionCalculator.낿(trade, messageOpenOrder.PositionId, OrderAdditionalSettings.GetFlag(messageOpenOrder));

            this.NewTrade?.Invoke(trade);

            this.NewQuote?.Invoke(new Last(trade.SymbolId, trade.Price, trade.Quantity, this.CurrentDateTime)
            {
                AggressorFlag = messageOpenOrder.Side == Side.Buy
                    ? AggressorFlag.BuyAggressor
                    : AggressorFlag.SellAggressor,
            });

            // An emptied level is removed from the book and sent with Closed set; otherwise its
            // new size is sent.
            if (priceLevelItem.Size < double.Epsilon)
            {
                priceLevels.Remove(priceLevelItem);
                this.NewQuote?.Invoke(new Level2Quote(
                    quotePriceType,
                    this.messageSymbol.Id,
                    priceLevelItem.Id,
                    priceLevelItem.Price,
                    priceLevelItem.Size,
                    this.CurrentDateTime)
                {
                    Closed = true
                });
            }
            else
            {
                this.NewQuote?.Invoke(new Level2Quote(
                    quotePriceType,
                    this.messageSymbol.Id,
                    priceLevelItem.Id,
                    priceLevelItem.Price,
                    priceLevelItem.Size,
                    this.CurrentDateTime));
            }

            // Level-one quotes are regenerated after every level change so they match the book.
            this.NewQuote?.Invoke(dom.GetGeneratedQuotesLevel1());

            infoCalculator.UpdateByTrade(trade, this.messageSymbol);
            netPositionCalculator.낿(dom);

            // A full fill removes the order. Reaching the position cap keeps the order resting for
            // later passes.
            if (quantityLeft == 0)
                return true;

            if (remainingFillQuantity == 0)
                return false;
        }

        // Immediate-or-cancel cancels whatever the walk over the levels left unfilled.
        if (messageOpenOrder.TimeInForce == TimeInForce.ImmediateOrCancel)
        {
            this.CancelOrder(messageOpenOrder);
            return true;
        }

        return false;
    }

    /// <summary>
    /// Called once per trade. It cancels any group siblings, sets Filled or PartiallyFilled, and
    /// releases the order's reserve.
    /// </summary>
    private void UpdateFilledOrder(MessageOpenOrder messageOpenOrder, bool closed, AccountInfoCalculatorBase infoCalculator)
    {
        // Siblings are cancelled now but removed from openOrders later by Process through
        // cancelledGroupOrderIds.
        if (!string.IsNullOrEmpty(messageOpenOrder.GroupId))
        {
            foreach (var oco in this.openOrders.Where(n => n.GroupId != null
                && n.GroupId == messageOpenOrder.GroupId
                && n.OrderId != messageOpenOrder.OrderId))
            {
                this.cancelledGroupOrderIds.Add(oco.OrderId);
                this.CancelOrder(oco);
            }
        }

        if (closed)
        {
            messageOpenOrder.Status = OrderStatus.Filled;
            this.NewMessage?.Invoke(new MessageCloseOrder()
            {
                OrderId = messageOpenOrder.OrderId,
            });
        }
        else
        {
            messageOpenOrder.Status = OrderStatus.PartiallyFilled;

            // Partial fills are announced as a separate snapshot object, with additional info
            // items cloned, so subscribers do not hold the live order.
            this.NewMessage?.Invoke(new MessageOpenOrder(messageOpenOrder.SymbolId)
            {
                OrderId = messageOpenOrder.OrderId,
                AccountId = messageOpenOrder.AccountId,
                OrderTypeId = messageOpenOrder.OrderTypeId,
                Price = messageOpenOrder.Price,
                TriggerPrice = messageOpenOrder.TriggerPrice,
                TrailOffset = messageOpenOrder.TrailOffset,
                TotalQuantity = messageOpenOrder.TotalQuantity,
                FilledQuantity = messageOpenOrder.FilledQuantity,
                Side = messageOpenOrder.Side,
                TimeInForce = messageOpenOrder.TimeInForce,
                ExpirationTime = messageOpenOrder.ExpirationTime,
                PositionId = messageOpenOrder.PositionId,
                GroupId = messageOpenOrder.GroupId,
                LastUpdateTime = messageOpenOrder.LastUpdateTime,
                TakeProfit = messageOpenOrder.TakeProfit,
                StopLoss = messageOpenOrder.StopLoss,
                Status = messageOpenOrder.Status,
                AdditionalInfoItems = messageOpenOrder.AdditionalInfoItems?.Select(n => (AdditionalInfoItem)n.Clone()!)
                    .ToList(),
            });
        }

        this.NewOrderHistory?.Invoke(new MessageOrderHistory(messageOpenOrder));
        infoCalculator.UpdateReservedByOrderRemove(messageOpenOrder, this.messageSymbol);
    }

    /// <summary>
    /// Spreads each trade's quantity over the take-profit and stop-loss items in list order,
    /// pairing the current item of each list. A chunk that has both gets its own group id, so the
    /// pair cancels each other when one fills.
    /// </summary>
    private void PlaceStopLossTakeProfit(MessageOpenOrder messageOpenOrder, MessageTrade trade, PositionKeeping.PositionKeeper netPositionCalculator)
    {
        if (!string.IsNullOrEmpty(messageOpenOrder.PositionId))
            return; // no OCO parameters when linked to existing position.

        var counterSide = messageOpenOrder.Side == Side.Buy
            ? Side.Sell
            : Side.Buy;

        // Quantity filled by earlier trades. The item quantities it already used are skipped
        // without placing orders. With take-profit items of 3 and 7, a first fill of 4 places 3
        // and 1. A second fill of 6 skips the first 4 (3 from the first item, 1 from the second)
        // and then places 6.
        var closePositionQuantity = messageOpenOrder.FilledQuantity - trade.Quantity;

        var ocoEnumerator = messageOpenOrder.TakeProfitItems.GetEnumerator();
        var slEnumerator = messageOpenOrder.StopLossItems.GetEnumerator();

        // An item with NaN quantity counts as the order's whole TotalQuantity.
        double remainedQuantity = trade.Quantity;

        double ocoQuanity = 0, slQuantity = 0;
        while (remainedQuantity > double.Epsilon)
        {
            // A list stays on its current item while that item still has quantity left; otherwise
            // it moves to the next item.
            var ocoCompleted = ocoQuanity > double.Epsilon;
            if (!ocoCompleted)
            {
                ocoCompleted = ocoEnumerator.MoveNext();
                if (ocoCompleted)
                {
                    var item = ocoEnumerator.Current;

                    ocoQuanity = double.IsNaN(item.Quantity) ? messageOpenOrder.TotalQuantity : item.Quantity;
                }
            }

            var slCompleted = slQuantity > double.Epsilon;
            if (!slCompleted)
            {
                slCompleted = slEnumerator.MoveNext();
                if (slCompleted)
                {
                    var item = slEnumerator.Current;
                    slQuantity = double.IsNaN(item.Quantity) ? messageOpenOrder.TotalQuantity : item.Quantity;
                }
            }

            // Once both lists run out, any rest of the trade gets no protective order.
            if (!ocoCompleted && !slCompleted)
                break;

            var quantity = double.MaxValue;
            if (ocoCompleted)
                quantity = Math.Min(quantity, ocoQuanity);
            if (slCompleted)
                quantity = Math.Min(quantity, slQuantity);

            quantity = Math.Min(quantity, remainedQuantity);

            // This chunk falls inside quantity covered by earlier fills, so it is only consumed
            // and remainedQuantity stays unchanged.
            if (closePositionQuantity > double.Epsilon)
            {
                if (closePositionQuantity < quantity)
                {
                    ocoQuanity -= closePositionQuantity;
                    slQuantity -= closePositionQuantity;
                    closePositionQuantity = 0;
                }
                else
                {
                    ocoQuanity -= quantity;
                    slQuantity -= quantity;
                    closePositionQuantity -= quantity;
                }

                continue;
            }

            // A lone stop-loss or take-profit gets no group, so nothing cancels it when another
            // order fills.
            var groupId = ocoCompleted && slCompleted
                ? Guid.NewGuid().ToString()
                : null;

            if (slCompleted)
            {
                var slItem = slEnumerator.Current;
                // The stop-loss is type 냯 on the opposite side. Its trigger is absolute or a tick
                // offset from the fill price: below a buy fill, above a sell fill. Its position id
                // comes from the keeper for the parent order.
                var orderSlSide = new MessageOpenOrder(messageOpenOrder.SymbolId)
                {
                    AccountId = messageOpenOrder.AccountId,
                    OrderId = Guid.NewGuid().ToString(),
                    PositionId = netPositionCalculator.GetFillPositionId(messageOpenOrder.OrderId),
                    Side = counterSide,
                    OrderTypeId = a.aa.냯(),
                    Status = OrderStatus.Open,
                    LastUpdateTime = this.CurrentDateTime,
                    TimeInForce = TimeInForce.GoodTillCancel,
                    GroupId = groupId,
                    TriggerPrice = (double)(slItem.PriceMeasurement switch
                    {
                        PriceMeasurement.Absolute => slItem.Price,
                        PriceMeasurement.Relative => ApplyTicksOffset(trade.Price,
                        slItem.Price * (messageOpenOrder.Side == Side.Buy ? -1 : 1),
                        this.messageSymbol.VariableTickList.FirstOrDefault().TickSize),

                        _ => 0
                    }),
                    TotalQuantity = quantity
                };

                // A trailing item becomes type 납, with the item price as its offset in ticks,
                // which TryFillOrder multiplies by the tick size.
                if (slItem.IsTrailing)
                {
                    orderSlSide.TrailOffset = slItem.Price;
                    orderSlSide.OrderTypeId = a.aa.납();
                }

                // The flag caps the child's fills at the remaining position.
                OrderAdditionalSettings.SetFlag(orderSlSide, true);

                this.openOrders.Add(orderSlSide);
                this.NewMessage?.Invoke(orderSlSide);
                var orderHistory = new MessageOrderHistory(orderSlSide);
                this.NewOrderHistory?.Invoke(orderHistory);
            }

            if (ocoCompleted)
            {
                var ocoItem = ocoEnumerator.Current;
                // The take-profit is type 냬 with a limit price: above a buy fill, below a sell
                // fill.
                var orderOcoSide = new MessageOpenOrder(messageOpenOrder.SymbolId)
                {
                    AccountId = messageOpenOrder.AccountId,
                    OrderId = Guid.NewGuid().ToString(),
                    PositionId = netPositionCalculator.GetFillPositionId(messageOpenOrder.OrderId),
                    Side = counterSide,
                    OrderTypeId = a.aa.냬(),
                    Status = OrderStatus.Open,
                    LastUpdateTime = this.CurrentDateTime,
                    TimeInForce = TimeInForce.GoodTillCancel,
                    GroupId = groupId,
                    Price = (double)(ocoItem.PriceMeasurement switch
                    {
                        PriceMeasurement.Absolute => ocoItem.Price,
                        PriceMeasurement.Relative => ApplyTicksOffset(trade.Price,
                        ocoItem.Price * (messageOpenOrder.Side == Side.Buy ? 1 : -1),
                        this.messageSymbol.VariableTickList.FirstOrDefault().TickSize),

                        _ => 0
                    }),
                    TotalQuantity = quantity
                };

                OrderAdditionalSettings.SetFlag(orderOcoSide, true);

                this.openOrders.Add(orderOcoSide);
                this.NewMessage?.Invoke(orderOcoSide);
                var orderHistory = new MessageOrderHistory(orderOcoSide);
                this.NewOrderHistory?.Invoke(orderHistory);
            }

            // The chunk is used up on both lists, even when only one of them had an active item.
            remainedQuantity -= quantity;
            ocoQuanity -= quantity;
            slQuantity -= quantity;
        }
    }

    /// <summary>
    /// Sends the close and Cancelled history messages and releases the reserve, but leaves removal
    /// from openOrders to the caller. If the account has no calculator, nothing is sent.
    /// </summary>
    private void CancelOrder(MessageOpenOrder cloneOrder)
    {
        if (!this.infoCalculators.TryGetValue(cloneOrder.AccountId, out var info))
        {
            return;
        }

        this.NewMessage.Invoke(new MessageCloseOrder()
        {
            OrderId = cloneOrder.OrderId
        });

        var orderUpdated = new MessageOrderHistory(cloneOrder)
        {
            Status = OrderStatus.Cancelled,
        };
        this.NewOrderHistory?.Invoke(orderUpdated);

        info.UpdateReservedByOrderRemove(cloneOrder, this.messageSymbol);
    }

    /// <summary>
    /// For the type with id 냬, buys keep levels at or below the order price and sells keep levels
    /// at or above it; other types use every level. A side other than buy or sell makes the switch
    /// expression throw.
    /// </summary>
    private static IEnumerable<PriceLevelItem> FilterPriceLevels(IEnumerable<PriceLevelItem> priceLevels, MessageOpenOrder messageOpenOrder)
    {
        return messageOpenOrder.OrderTypeId == a.aa.냬()
            ? (messageOpenOrder.Side switch
            {
                Side.Buy => priceLevels.Where(n => n.Price <= messageOpenOrder.Price),
                Side.Sell => priceLevels.Where(n => n.Price >= messageOpenOrder.Price),
            })
            : priceLevels;
    }

    /// <summary>
    /// Computes price + delta × tickSize in decimal. For example, 100 + (−3 × 0.25) = 99.25.
    /// </summary>
    private static double ApplyTicksOffset(double middlePrice, double deltaPrice, double tickSize)
    {
        return (double)((decimal)middlePrice + (decimal)deltaPrice * (decimal)tickSize);
    }

    /// <summary>
    /// Builds a new order from the request. The id comes from requestOrderIds when present, and
    /// PositionId is left for the caller to set.
    /// </summary>
    private MessageOpenOrder CreateOpenOrder(OrderRequestParameters requestParameters)
    {
        var order = new MessageOpenOrder(requestParameters.SymbolId)
        {
            OrderId = this.requestOrderIds.TryRemove(requestParameters.RequestId, out var value)
                ? value
                : Guid.NewGuid().ToString(),
            AccountId = requestParameters.AccountId,
            OrderTypeId = requestParameters.OrderTypeId,
            Price = requestParameters.Price,
            TriggerPrice = requestParameters.TriggerPrice,
            TrailOffset = requestParameters.TrailOffset,
            TotalQuantity = requestParameters.Quantity,
            Side = requestParameters.Side,
            TimeInForce = requestParameters.TimeInForce,
            ExpirationTime = requestParameters.ExpirationTime,
            GroupId = requestParameters.GroupId,
            Comment = requestParameters.Comment,
            LastUpdateTime = this.timeProvider.CurrentDateTimeUTC,
            Status = OrderStatus.Open,
        };

        // Stop-loss and take-profit holders are cloned rather than shared with the request.
        foreach (var stopLoss in requestParameters.StopLossItems)
        {
            order.StopLossItems.Add(stopLoss.Clone() as SlTpHolder);
        }

        foreach (var takeProfit in requestParameters.TakeProfitItems)
        {
            order.TakeProfitItems.Add(takeProfit.Clone() as SlTpHolder);
        }

        // The additional-parameters flag set here decides whether TryFillOrder caps fills at the
        // position quantity.
        OrderAdditionalSettings.SetFlag(order, requestParameters.AdditionalParameters);

        return order;
    }
}
