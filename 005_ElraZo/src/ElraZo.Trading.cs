using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using ElraZo.Brokerage.Symbol;
using ElraZo.RestApi;
using ElraZo.RestApi.Models.Account.Position;
using ElraZo.RestApi.Models.Trading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using Position = ElraZo.RestApi.Models.Account.Position.Position;
namespace ElraZo
{
/// <summary>
/// Represents ElraZo integration
/// </summary>
public sealed partial class ElraZo : Vendor
{
#region Public methods

    /// <summary>
    /// Obtains currently open positions (portfolio).
    /// If it is necessary to cancel a long-running operation, you can use the <paramref name="token"/> for this purpose.
    /// Implementation of this method is optional.
    /// In that case portfolio will be retrieved from outside the adapter and build-in in TP automatically.
    /// </summary>
    /// <param name="token">Cancellation token.</param>
    public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
    {
        List<MessageOpenPosition> result = new();

        // Positions from all accounts are merged into one list. A cancellation between accounts
        // returns only what was gathered so far.
        foreach (string accountId in accountNumbers)
        {
            if (token.IsCancellationRequested)
                return result;

            Positions positionsRootObject = restClient.GetPositions(accountId, token).Positions;
            if (positionsRootObject?.Position is not null)
            {
                foreach (Position position in positionsRootObject.Position)
                {
                     
                    result.Add(BrokeragePositionToTPOpenPosition(position, accountId));
                    // These caches are overwritten on each call. Entries for positions that have
                    // since closed are not removed here.
                    positionsById[position.Id] = position;
                    // The symbol-keyed cache holds one position per symbol. When several accounts
                    // hold the same symbol, the last account read wins.
                    positionsBySymbol[position.Symbol] = position;
                }
            }
        }

        return result;
    }

    /// <summary>
    /// Obtains list of pending orders (those that were not executed yet). 
    /// NOTE that this method works correctly for Netting and Gross accounts - to obtain the list of orders for Cash accounts setup pending request.  
    /// If it is necessary to cancel a long-running operation, you can use the <paramref name="token"/> for this purpose.
    /// Implementation of this method is optional. 
    /// In that case pending orders will be retrieved from outside the adapter and build-in in TP automatically.
    /// </summary>
    /// <param name="token">Cancellation token.</param>
    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
    {
        List<MessageOpenOrder> result = new();

        foreach (string accountId in accountNumbers)
        {
            if (token.IsCancellationRequested)
                return result;

            var ordersRootObject = restClient.GetOrders(accountId, token);
            // Orders that failed conversion (null) are dropped. Filled, cancelled and refused
            // orders are also removed, so only working orders are returned.
            if (ordersRootObject?.Orders?.Order is not null)
                result.AddRange(ordersRootObject.Orders.Order.Select(x => BrokerageOrderToTPOpenOrder(x, accountId)).Where(x => x != null).Where(x => x.Status != OrderStatus.Filled).Where(x => x.Status != OrderStatus.Cancelled).Where(x => x.Status != OrderStatus.Refused));
        }

        return result;
    }

    /// <summary>
    /// Invoked when user should place the order.
    /// This method is mandatory. 
    /// So be sure to implement it.
    /// User calls this operation from the <see cref="Order Ticket"/> pressing the Buy/Sell button. 
    /// Also, order might be placed from different client platforms.
    /// If it is necessary to cancel a long-running operation, you can use the <see cref="RequestParameters.CancellationToken"/> for this purpose.
    /// It is important to note, that this method called outside the UI thread.
    /// </summary>
    /// <returns>Placing order result.</returns>
    /// <param name="parameters">Required data for placing the order.</param>
    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        // Symbols listed in describedOptionIds are sent with the option class and all others with the equity
        // class. The class then selects which set of side names is used below.
        string brokerSymbol = describedOptionIds.Contains(parameters.SymbolId)
            ? Constants.OptionClass
            : Constants.EquityClass;

        string orderSide;

        // The open or close action depends on the current position for this symbol in the order's
        // account. With no position, or an order on the same side as the position (positive
        // quantity with Buy, negative with Sell), the order opens or adds. Otherwise it closes.
        // The position is read from the broker for this account before each order.
        Position openPosition = restClient.GetPositions(parameters.Account.Id, parameters.CancellationToken)?.Positions?.Position?
            .FirstOrDefault(p => p.Symbol == parameters.SymbolId);
        if (openPosition is null ||
            (openPosition.Quantity > 0 && parameters.Side == Side.Buy) ||
            (openPosition.Quantity < 0 && parameters.Side == Side.Sell))
        {
            orderSide = brokerSymbol switch
            {
                Constants.EquityClass => parameters.Side switch
                {
                    Side.Buy => Constants.Buy,
                    Side.Sell => Constants.SellShort,
                    _ => throw new Exception(nameof(parameters.Side))
                },
                Constants.OptionClass => parameters.Side switch
                {
                    Side.Buy => Constants.BuyToOpen,
                    Side.Sell => Constants.SellToOpen,
                    _ => throw new Exception(nameof(parameters.Side))
                },
                _ => throw new Exception(nameof(parameters.SymbolId))
            };
        }
        else
        {
            // A position already exists and this order reduces it. Sizes larger than the held
            // amount are rejected, so one order never both closes and reverses the position.
            // Example: holding 5 with a request to sell 8 returns an error, while selling 5 or
            // less passes.
            if (Math.Abs(openPosition.Quantity) < parameters.Quantity)
                return TradingOperationResult.CreateError(parameters.RequestId, "Sorry, but you cant close all position using 1 order. Use 2 orders instead. First order for closing current position, second order for opening position with the opposite side");

            orderSide = brokerSymbol switch
            {
                Constants.EquityClass => parameters.Side switch
                {
                    Side.Buy => Constants.BuyToCover,
                    Side.Sell => Constants.Sell,
                    _ => throw new Exception(nameof(parameters.Side))
                },
                Constants.OptionClass => parameters.Side switch
                {
                    Side.Buy => Constants.BuyToClose,
                    Side.Sell => Constants.SellToClose,
                    _ => throw new Exception(nameof(parameters.Side))
                },
                _ => throw new Exception(nameof(parameters.SymbolId))
            };
        }

        OrderResponseRootObject placedOrder = null;
        // Option orders send the underlier as symbol and the option as option_symbol; both calls tag
        // the order with the comment.
        if (parameters.Symbol.SymbolType == SymbolType.Options)
        {
            placedOrder = restClient.PlaceOrder(
                parameters.Account.Id,
                brokerSymbol,
                parameters.Symbol.UnderlierId,
                parameters.Comment,
                orderSide,
                (int) parameters.Quantity,
                ToBrokerageOrderType(parameters.OrderTypeId),
                ToBrokerageDuration(parameters.TimeInForce),
                parameters.Symbol.RoundPriceToTickSize(parameters.Price),
                parameters.TriggerPrice,
                parameters.SymbolId,
                false,
                parameters.CancellationToken
            );
        }
        else
        {
            placedOrder = restClient.PlaceOrder(
                parameters.Account.Id,
                brokerSymbol,
                parameters.SymbolId,
                parameters.Comment,
                orderSide,
                (int) parameters.Quantity,
                ToBrokerageOrderType(parameters.OrderTypeId),
                ToBrokerageDuration(parameters.TimeInForce),
                parameters.Symbol.RoundPriceToTickSize(parameters.Price),
                parameters.TriggerPrice,
                null,
                false,
                parameters.CancellationToken
            );
        }

        // Errors reported by the broker take precedence over the status. Only when no error text
        // is present is the response status compared with the OK constant. A non-OK status becomes
        // the error message.
        string errorMessage = placedOrder.Errors?.Error?.FirstOrDefault();
        if (!string.IsNullOrEmpty(errorMessage))
            return TradingOperationResult.CreateError(parameters.RequestId, errorMessage);

        return placedOrder.OrderResponse.Status == Constants.OrderStatusOk
            ? TradingOperationResult.CreateSuccess(parameters.RequestId, placedOrder.OrderResponse.Id.ToString())
            : TradingOperationResult.CreateError(parameters.RequestId, placedOrder.OrderResponse.Status);
    }


    /// <summary>
    /// Invoked when user should modify properties for already placed order.
    /// This method is mandatory. So be sure to implement it.
    /// User calls this operation from the <see cref="Order Edit Control"/>.
    /// Also, order might be modified from different client platforms.
    /// If it is necessary to cancel a long-running operation, you can use the <see cref="RequestParameters.CancellationToken"/> for this purpose.
    /// It is important to note, that this method called outside the UI thread.
    /// </summary>
    /// <returns>Modifying order result.</returns>
    /// <param name="parameters">Required data for modifying the order.</param>
    public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
    {
        var modifiedOrder = restClient.ModifyOrder(
            parameters.Account.Id,
            parameters.OrderId,
            ToBrokerageOrderType(parameters.OrderTypeId),
            ToBrokerageDuration(parameters.TimeInForce),
            parameters.Price,
            parameters.TriggerPrice,
             parameters.CancellationToken
        );

        string errorMessage = modifiedOrder.Errors?.Error?.FirstOrDefault();
        if (!string.IsNullOrEmpty(errorMessage))
            return TradingOperationResult.CreateError(parameters.RequestId, errorMessage);

        return modifiedOrder.OrderResponse.Status == Constants.OrderStatusOk
            ? TradingOperationResult.CreateSuccess(parameters.RequestId, modifiedOrder.OrderResponse.Id.ToString())
            : TradingOperationResult.CreateError(parameters.RequestId, modifiedOrder.OrderResponse.Status);
    }


    /// <summary>
    /// Invoked when user should cancel the order.
    /// This method is mandatory. So be sure to implement it.
    /// User calls this operation from the <see cref="Orders and Trades DOM Panel"/> and from the Quotes DOM by clicking the cancel button. 
    /// Also, order might be canceled from different client platforms.
    /// If it is necessary to cancel a long-running operation, you can use the <see cref="RequestParameters.CancellationToken"/> for this purpose.
    /// It is important to note, that this method called outside the UI thread.
    /// </summary>
    /// <returns>Canceling order result.</returns>
    /// <param name="parameters">Required data for canceling the order.</param>
    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
    {
        var canceledOrder = restClient.CancelOrder(parameters.Order.Account.Id, parameters.OrderId, parameters.CancellationToken);

        string errorMessage = canceledOrder.Errors?.Error?.FirstOrDefault();
        if (!string.IsNullOrEmpty(errorMessage))
            return TradingOperationResult.CreateError(parameters.RequestId, errorMessage);

        return canceledOrder.OrderResponse.Status == Constants.OrderStatusOk
            ? TradingOperationResult.CreateSuccess(parameters.RequestId, canceledOrder.OrderResponse.Id.ToString())
            : TradingOperationResult.CreateError(parameters.RequestId, canceledOrder.OrderResponse.Status);
    }


    /// <summary>
    /// Invoked when user should close position (portfolio position).
    /// The engine calculates the position size to be closed and passes CloseQuantity value.
    /// This method is mandatory. So be sure to implement it.
    /// User calls this operation from the portfolio, from the Orders and Trades DOM Panel or from the Quotes DOM. 
    /// Also, position might be closed from different client platforms.
    /// It is important to note, that this method called outside the UI thread.
    /// If it is necessary to cancel a long-running operation, you can use the <see cref="RequestParameters.CancellationToken"/> for this purpose.
    /// </summary>
    /// <returns>Closing position result.</returns>
    /// <param name="parameters">Required data for closing the position.</param>
    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
    {
        // Closing is sent as a market day order on the opposite side of the position. Because
        // PlaceOrder sees the opposite side against a held position, it picks the close action
        // (sell, buy to cover, or the option close actions).
        PlaceOrderRequestParameters order = new PlaceOrderRequestParameters
        {
            Account = parameters.Position.Account,
            Symbol = parameters.Position.Symbol,
            OrderTypeId = OrderType.Market,
            Side = parameters.Position.Side == Side.Buy
                ? Side.Sell
                : Side.Buy,
            Quantity = parameters.CloseQuantity,
            TimeInForce = TimeInForce.GoodForDay
        };

        return PlaceOrder(order);
    }


    /// <summary>
    /// Invoked when platform needs to calculate PNL. 
    /// This method is mandatory. So be sure to implement it.
    /// This operation called very often (for example, when some position quantity has been changed) - so should be fast.
    /// You can return null in the result object if one of gross or net calculation is not supported - in that case the platform will use build-in number.
    /// It is important to note, that this method called outside the UI thread.
    /// </summary>
    /// <returns>PnL in double format in open currency of position.</returns>
    /// <param name="parameters">Required data for calculating PNL.</param>
    public override PnL CalculatePnL(PnLRequestParameters parameters)
    {
        double closePrice = parameters.ClosePrice;
        // The platform's close price is used when one is given. Only when it is NaN is a cached
        // quote used instead: Bid for long positions and Ask for short ones. If no quote is
        // cached, closePrice stays NaN and so does the result.
        if (double.IsNaN(closePrice) && latestQuotes.TryGetValue(parameters.Symbol.Id, out Quote quote))
            closePrice = parameters.Side == Side.Buy
                ? quote.Bid
                : quote.Ask;

        // The sign makes short gains positive. Example: a short of 10 opened at 50 and closed at
        // 48 gives -1 * (48 - 50) * 10 = 20.
        double pnL = (parameters.Side == Side.Buy ? +1 : -1) * (closePrice - parameters.OpenPrice) * parameters.Quantity;

        // Only gross PnL is filled in. The net value is left unset, so the platform supplies its
        // own figure for it.
        return new PnL
        {
            GrossPnL = new PnLItem
            {
                AssetID = parameters.Symbol.QuotingCurrency?.Id,
                Value = pnL
            }
        };
    }
    #endregion Public methods
#region Private methods

    private static MessageOpenOrder BrokerageOrderToTPOpenOrder(RestApi.Models.Account.Orders.Order openOrder, string accountId)
    {
        // Any unexpected type, side or duration string throws inside the initializer. That
        // exception is logged here and null is returned, so one unknown order does not stop the
        // whole listing.
        try
        {
            // Option orders are keyed by their option symbol and equity orders by their plain
            // symbol, so both map to the platform symbol id.
            var result = new MessageOpenOrder(openOrder.Class == Constants.OptionClass
                ? openOrder.OptionSymbol
                : openOrder.Symbol)
            {
                OrderId = openOrder.Id.ToString(),
                AccountId = accountId,
                OrderTypeId = openOrder.Type switch
                {
                    Constants.MarketType => OrderType.Market,
                    Constants.LimitType => OrderType.Limit,
                    Constants.StopType => OrderType.Stop,
                    Constants.StopLimitType => OrderType.StopLimit,
                    _ => throw new Exception(nameof(openOrder.Type))
                },
                Side = openOrder.Side switch
                {
                    Constants.Buy or Constants.BuyToOpen or Constants.BuyToCover or Constants.BuyToClose => Side.Buy,
                    Constants.Sell or Constants.SellShort or Constants.SellToClose or Constants.SellToOpen => Side.Sell,
                    _ => throw new Exception(nameof(openOrder.Side))
                },
                TotalQuantity = openOrder.Quantity,
                FilledQuantity = openOrder.Quantity - openOrder.RemainingQuantity,
                Price = openOrder.Price.IsNanOrDefault()
                    ? double.NaN
                    : openOrder.Price,
                TriggerPrice = openOrder.StopPrice.IsNanOrDefault()
                    ? double.NaN
                    : openOrder.StopPrice,
                AverageFillPrice = openOrder.AvgFillPrice,
                TimeInForce = openOrder.Duration switch
                {
                    Constants.Day => TimeInForce.GoodForDay,
                    Constants.Gtc => TimeInForce.GoodTillCancelled,
                    Constants.PreOrPost => TimeInForce.ExtendedGoodForDay,
                    Constants.Extended => TimeInForce.ExtendedGoodTillCancelled,
                    _ => throw new Exception(nameof(openOrder.Duration))
                },
                OriginalStatus = openOrder.Status,
                Status = openOrder.Status switch
                {
                    Constants.PendingOrderStatus or Constants.OpenOrderStatus => OrderStatus.Opened,
                    Constants.PartiallyFilledOrderStatus => OrderStatus.PartiallyFilled,
                    Constants.FilledOrderStatus => OrderStatus.Filled,
                    Constants.ExpiredOrderStatus or Constants.CanceledOrderStatus => OrderStatus.Cancelled,
                    Constants.RejectedOrderStatus or Constants.ErrorOrderStatus => OrderStatus.Refused,
                    _ => OrderStatus.Unknown
                },
                LastUpdateTime = openOrder.TransactionDate,
                Comment = openOrder.Tag
            };

            return result;
        }
        catch (Exception exception)
        {
            Core.Instance.Loggers.Log(exception);
            return null;
        }
    }


    /// <summary>
    /// Converts ElraZo Position to TP open position
    /// </summary>
    /// <param name="position">ElraZo Position</param>
    /// <param name="accountId">Id of account in open position</param>
    /// <returns>TP open position</returns>
    private static MessageOpenPosition BrokeragePositionToTPOpenPosition(Position position, string accountId)
    {
        MessageOpenPosition result = new(position.Symbol)
        {
            PositionId = position.Id.ToString(),
            AccountId = accountId,
            Quantity = Math.Abs(position.Quantity),
            Side = position.Quantity > 0
                ? Side.Buy
                : Side.Sell,
            OpenTime = position.DateAcquired,
            OpenPrice = (double) (position.CostBasis / position.Quantity)
        };

        return result;
    }

    /// <summary>
    /// Unmapped order types throw. Inside PlaceOrder and ModifyOrder that exception leaves the
    /// method rather than being returned as an error result.
    /// </summary>
    private static string ToBrokerageOrderType(string order) => order switch
    {
        OrderType.Market => Constants.MarketType,
        OrderType.Limit => Constants.LimitType,
        OrderType.Stop => Constants.StopType,
        OrderType.StopLimit => Constants.StopLimitType,
        _ => throw new Exception(nameof(order))
    };

    private static string ToBrokerageDuration(TimeInForce tif) => tif switch
    {
        TimeInForce.GoodForDay => Constants.Day,
        TimeInForce.GoodTillCancelled => Constants.Gtc,
        TimeInForce.ExtendedGoodForDay => Constants.PreOrPost,
        TimeInForce.ExtendedGoodTillCancelled => Constants.Extended,
        _ => throw new Exception(nameof(tif))
    };
    #endregion Private methods
#region Public methods

    /// <summary>
    /// Returns array of trades.
    /// If it is necessary to cancel a long-running operation, you can use the <paramref name="parameters.CancellationToken"/> for this purpose.
    /// Implementation of this method is optional.
    /// In that case trades will be retrieved from outside the adapter and build-in in TP automatically.
    /// </summary>
    public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
    {
        List<MessageTrade> trades = new List<MessageTrade>();
        foreach (string connectedAccount in accountNumbers)
        {
            if (parameters.CancellationToken.IsCancellationRequested)
                return trades;

            // History is read page by page, 100 events per page, starting at page 1. The loop ends
            // only when a page has no events or a request throws.
            int currentPage = 1;

            while (true)
            {
                if (parameters.CancellationToken.IsCancellationRequested)
                    return trades;

                try
                {
                    var ordersRootObject = restClient.GetHistory(connectedAccount, Constants.Trade,
                        parameters.From,
                        parameters.To,
                        100,
                        currentPage,
                        parameters.CancellationToken);

                    if (ordersRootObject?.History?.Event is null)
                        break;

                    // Results are filtered again on type and on the From/To range, even though
                    // both were already passed to the request.
                    trades.AddRange(ordersRootObject.History.Event.Where(x => x.Type == Constants.Trade)
                        .Where(x => x.Date >= parameters.From)
                        .Where(x => x.Date <= parameters.To)
                        .Select(x => new MessageTrade(x.Trade.Symbol)
                        {
                            TradePrice = x.Trade.Price,
                            Quantity = x.Trade.Quantity,
                            Time = x.Date,
                            TradeId = $"{x.Date:yyyyMMdd_HH:mm:ss}_{x.Trade.Price}_{x.Trade.Quantity}", //Format: 20240730_09:05:28
                            AccountId = connectedAccount
                        }));
                }
                catch (Exception)
                {
                    // A failed page stops paging for this account only. Trades already collected
                    // are kept and the next account is still read.
                    break;
                }

                currentPage++;
            }
        }

        return trades;
    }
    #endregion Public methods
}
}
