/*
 * Runs the positions panel's trading actions against the platform's Core singleton, mostly as
 * fire-and-forget background tasks, so callers return before any request completes. Requests are
 * tagged with one sending-source string. Results of AdvancedTradingOperations calls are mostly
 * passed to NotifyFailure, while results of direct Core calls are discarded. Table-based actions
 * act only on the first selected position. Stop-loss and take-profit edits go through the private
 * Modify, which cancels, modifies or places a protective order depending on whether one already
 * exists and whether a holder is supplied.
 */
#nullable disable
using System;
using System.Linq;
using System.Collections.Generic;
using System.Threading.Tasks;
using OrdersPanel.Positions.Extensions;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Positions;

internal static class PositionOperations
{
  /// <summary>
  /// Sending-source tag attached to the requests built in this class.
  /// </summary>
  private const string POSITIONS_PANEL_SENDING_SOURCE = "Positions Panel";

  public static void BreakEven(Position pos, int offset, bool customOffset = false)
  {
    // With customOffset the offset argument is ignored: a parameters plugin is opened, marked with
    // the position's Id, and given a callback, and the breakeven is sent only when that plugin
    // calls back with its chosen offset.
    if (customOffset)
    {
      Application.Instance.SendCommand((ApplicationCommand) new ApplicationCommandOpenPlugin()
      {
        Name = "BreakevenParametersPlugin",
        Marker = (pos as ITradingObject)?.Id,
        Parameters = new PluginParameters("CALLBACK", (object) (Action<int>) (offsetValue =>
        {
          Task.Run((Func<AdvancedTradingOperationResult>) (() => Core.Instance.AdvancedTradingOperations.BreakEven(pos, offsetValue, POSITIONS_PANEL_SENDING_SOURCE)));
        }))
      });
    }
    else
    {
      // Without a custom offset, the breakeven is sent at once on a background task; the returned
      // result is never inspected.
      Task.Run((Func<AdvancedTradingOperationResult>) (() => Core.Instance.AdvancedTradingOperations.BreakEven(pos, offset, POSITIONS_PANEL_SENDING_SOURCE)));
    }
  }

  public static void BreakEvenSelected(Table table)
  {
    // Only the first selected position is used, and nothing happens when none is selected; offset
    // 0 is passed to BreakEven.
    Position pos = ((IEnumerable<TradingPlatform.BusinessLayer.Position>) table.GetSelectedPositions()).FirstOrDefault<TradingPlatform.BusinessLayer.Position>();
    if (pos == null)
      return;
    PositionOperations.BreakEven(pos, 0);
  }

  public static void Flatten()
  {
    Task.Run((Func<AdvancedTradingOperationResult>) (() => Core.Instance.AdvancedTradingOperations.Flatten(POSITIONS_PANEL_SENDING_SOURCE)));
  }

  public static void CloseAllPositions()
  {
    // The operation's result goes to the NotifyFailure extension rather than back to the caller,
    // which has already returned.
    Task.Run((Action) (() => Core.Instance.AdvancedTradingOperations.ClosePositions(POSITIONS_PANEL_SENDING_SOURCE).NotifyFailure()));
  }

  public static void ReversePositions(IEnumerable<Position> positions)
  {
    // The sequence is enumerated later, on the background task, so it is read when the task runs
    // rather than when this method is called; positions are reversed one by one by symbol and
    // account.
    Task.Run((Action) (() =>
    {
      foreach (TradingPlatform.BusinessLayer.Position current in positions)
        Core.Instance.AdvancedTradingOperations.ReversePosition(current.Symbol, current.Account, POSITIONS_PANEL_SENDING_SOURCE).NotifyFailure();
    }));
  }

  public static void ClosePositions(List<Position> positions)
  {
    Core.Instance.Loggers.Log("Position Operation: Close positions selected");
    // Each position is closed for its whole Quantity, with one request per position sent in list
    // order on a single task; results are discarded.
    Task.Factory.StartNew((Action) (() => positions.ForEach((Action<TradingPlatform.BusinessLayer.Position>) (c => Core.Instance.ClosePosition(new ClosePositionRequestParameters()
    {
      Position = c,
      CloseQuantity = c.Quantity,
      SendingSource = POSITIONS_PANEL_SENDING_SOURCE
    })))));
  }

  public static void ClosePositionsBySymbol(Symbol symbol)
  {
    Task.Run((Action) (() => Core.Instance.AdvancedTradingOperations.ClosePositions(symbol, POSITIONS_PANEL_SENDING_SOURCE).NotifyFailure()));
  }

  public static void ClosePositionsForAccount(Account account)
  {
    Task.Run((Action) (() => Core.Instance.AdvancedTradingOperations.ClosePositions(account, POSITIONS_PANEL_SENDING_SOURCE).NotifyFailure()));
  }

  public static void ReversePositionsBySymbol(Symbol symbol)
  {
    Task.Run((Action) (() => Core.Instance.AdvancedTradingOperations.ReversePositions(symbol, POSITIONS_PANEL_SENDING_SOURCE).NotifyFailure()));
  }

  public static void ReversePositionsByAccount(Account account)
  {
    Task.Run((Action) (() => Core.Instance.AdvancedTradingOperations.ReversePositions(account, POSITIONS_PANEL_SENDING_SOURCE).NotifyFailure()));
  }

  public static void ReverseAllPositions()
  {
    Task.Run((Action) (() => Core.Instance.AdvancedTradingOperations.ReversePositions(POSITIONS_PANEL_SENDING_SOURCE).NotifyFailure()));
  }

  public static void ModifyStopLoss(Position position, SlTpHolder slTpHolder)
  {
    // Passes the current stop-loss order, which may be null, to Modify; a null holder cancels that
    // order.
    Task.Factory.StartNew((Action) (() => PositionOperations.Modify(position, position.StopLoss, slTpHolder)));
  }

  public static void ModifyTakeProfit(Position position, SlTpHolder slTpHolder)
  {
    Task.Factory.StartNew((Action) (() => PositionOperations.Modify(position, position.TakeProfit, slTpHolder)));
  }

  public static void RemoveStopLoss(Position position)
  {
    Core.Instance.Loggers.Log("Position Operation: Remove stop loss");
    // The log line is written before this guard, so it appears even when there is no stop loss to
    // cancel.
    if (position == null || position.StopLoss == null)
      return;
    Task.Factory.StartNew<TradingOperationResult>((Func<TradingOperationResult>) (() => Core.Instance.CancelOrder(new CancelOrderRequestParameters()
    {
      Order = (Order) position.StopLoss,
      SendingSource = POSITIONS_PANEL_SENDING_SOURCE
    })));
  }

  public static void RemoveTakeProfit(Position position)
  {
    Core.Instance.Loggers.Log("Position Operation: remove take profit");
    if (position == null || position.TakeProfit == null)
      return;
    Task.Factory.StartNew<TradingOperationResult>((Func<TradingOperationResult>) (() => Core.Instance.CancelOrder(new CancelOrderRequestParameters()
    {
      Order = (Order) position.TakeProfit,
      SendingSource = POSITIONS_PANEL_SENDING_SOURCE
    })));
  }

  public static void CloseNegative()
  {
    Task.Run((Action) (() => Core.Instance.AdvancedTradingOperations.CloseNegativePositions(POSITIONS_PANEL_SENDING_SOURCE).NotifyFailure()));
  }

  public static void ClosePositive()
  {
    Task.Run((Action) (() => Core.Instance.AdvancedTradingOperations.ClosePositivePositions(POSITIONS_PANEL_SENDING_SOURCE).NotifyFailure()));
  }

  public static void CloseLong()
  {
    Task.Run((Action) (() => Core.Instance.AdvancedTradingOperations.ClosePositions(Side.Buy, POSITIONS_PANEL_SENDING_SOURCE).NotifyFailure()));
  }

  public static void CloseShort()
  {
    Task.Run((Action) (() => Core.Instance.AdvancedTradingOperations.ClosePositions(Side.Sell, POSITIONS_PANEL_SENDING_SOURCE).NotifyFailure()));
  }

  public static void CloseBySelectedPositionSymbol(Table table)
  {
    Position pos = ((IEnumerable<TradingPlatform.BusinessLayer.Position>) table.GetSelectedPositions()).FirstOrDefault<TradingPlatform.BusinessLayer.Position>();
    if (pos == null)
      return;
    Core.Instance.Loggers.Log("Position Operation: Close positions Symbol: " + pos.Symbol?.Name);
    PositionOperations.ClosePositionsBySymbol(pos.Symbol);
  }

  /// <summary>
  /// The selection is read inside the task, at the moment it runs, and the first selected
  /// position's symbol and account are flattened together.
  /// </summary>
  public static void Flatten(Table table)
  {
    Task.Run((Action) (() =>
    {
      Position pos = ((IEnumerable<TradingPlatform.BusinessLayer.Position>) table.GetSelectedPositions()).FirstOrDefault<TradingPlatform.BusinessLayer.Position>();
      if (pos == null)
        return;
      Symbol symbol = pos.Symbol;
      Account account = pos.Account;
      Core.Instance.AdvancedTradingOperations.Flatten(symbol, account, POSITIONS_PANEL_SENDING_SOURCE);
    }));
  }

  public static bool IsAllowedBreakeven(Table table)
  {
    // Only the first selected table item is checked, and the result is false unless that item
    // holds a Position for which IsBreakevenPossible is true.
    TableItem tableItem = table?.SelectedItems?.FirstOrDefault<TableItem>();
    object dataObject = tableItem?.DataObject;
    if (!(dataObject is Position pos) || !pos.IsBreakevenPossible())
      return false;
    // When either the symbol or the account nets into a single position, the answer comes from the
    // operations allowed for that pair.
    if (pos.Symbol.NettingType == NettingType.OnePosition || pos.Account.NettingType == NettingType.OnePosition)
      return TradingOperationsProcessor.GetAllowedOperationsFor(pos.Symbol, pos.Account).AllowBreakEven;
    // In every other case, the "Allow SL" rule must return the zero status, and the position must
    // already have an order with Stop or TrailingStop behavior; either failing gives false.
    if (Core.Instance.RulesManager.IsAllowed("Allow SL", pos.Account, pos.Symbol).Status != (TradingOperationStatus) 0 || Core.Instance.Orders.Where<TradingPlatform.BusinessLayer.Order>((Func<TradingPlatform.BusinessLayer.Order, bool>) (o => o.PositionId == pos.Id)).FirstOrDefault<TradingPlatform.BusinessLayer.Order>((Func<TradingPlatform.BusinessLayer.Order, bool>) (o =>
    {
      OrderTypeBehavior behavior = o.OrderType.Behavior;
      return behavior == OrderTypeBehavior.Stop || behavior == OrderTypeBehavior.TrailingStop;
    })) == null)
      return false;
    return true;
  }

  /// <summary>
  /// There are four cases: if an order exists and the holder is null, it is cancelled; if an order
  /// exists and a holder is given, it is modified; if there is no order but a holder is given, a
  /// new order is placed; if there is neither, nothing happens.
  /// </summary>
  private static void Modify(Position position, TradingPlatform.BusinessLayer.Order order, SlTpHolder holder)
  {
    Core.Instance.Loggers.Log("Position Operation: modify");
    Symbol symbol = position.Symbol;
    Side side = position.Side;
    if (order != null)
    {
      if (holder == null)
      {
        Core.Instance.CancelOrder(new CancelOrderRequestParameters()
        {
          Order = (Order) order,
          SendingSource = POSITIONS_PANEL_SENDING_SOURCE
        });
      }
      else
      {
        ModifyOrderRequestParameters orderRequestParameters = new ModifyOrderRequestParameters((IOrder) order);
        if (holder.IsTrailing)
        {
          // Trailing switches the order to the "Tr.stop" type id and uses the holder's price as
          // the trail offset, without any price conversion.
          orderRequestParameters.OrderTypeId = "Tr.stop";
          orderRequestParameters.TrailOffset = holder.Price;
        }
        else
        {
          // An offset is signed so that a stop sits below the current price for a long and above
          // it for a short, with take profit the other way; for example, a Buy position with
          // StopLoss offset 5 calls CalculatePrice(CurrentPrice, -5).
          double num = holder.PriceMeasurement == PriceMeasurement.Absolute ? holder.Price : symbol.CalculatePrice(position.CurrentPrice, holder.Price * (double) (holder.Type == CloseOrderType.StopLoss ? (side == Side.Buy ? -1 : 1) : (side == Side.Buy ? 1 : -1)));
          if (holder.Type == CloseOrderType.TakeProfit)
          {
            Connection connection = Core.Instance.Connections[order.ConnectionId];
            // A take profit becomes the first Limit order type of the order's connection, with a
            // limit price. If the connection or the type is missing, OrderTypeId ends up null.
            orderRequestParameters.OrderTypeId = connection?.BusinessObjects?.OrderTypes?.FirstOrDefault<OrderType>((Func<OrderType, bool>) (x => x.Behavior == OrderTypeBehavior.Limit))?.Id;
            orderRequestParameters.Price = num;
          }
          else
          {
            Connection connection = Core.Instance.Connections[order.ConnectionId];
            // A stop loss becomes the first Stop order type of the connection, and the computed
            // value is used as the trigger price.
            orderRequestParameters.OrderTypeId = connection?.BusinessObjects?.OrderTypes?.FirstOrDefault<OrderType>((Func<OrderType, bool>) (x => x.Behavior == OrderTypeBehavior.Stop))?.Id;
            orderRequestParameters.TriggerPrice = num;
          }
          orderRequestParameters.SendingSource = POSITIONS_PANEL_SENDING_SOURCE;
        }
        Core.Instance.ModifyOrder(orderRequestParameters);
      }
    }
    else
    {
      if (holder == null)
        return;
      double num = holder.Price;
      if (holder.PriceMeasurement == PriceMeasurement.Offset)
        num = symbol.CalculatePrice(position.CurrentPrice, holder.Price * (double) (holder.Type == CloseOrderType.StopLoss ? (side == Side.Buy ? -1 : 1) : (side == Side.Buy ? 1 : -1)));
      // For a new order, the behavior is chosen from the holder. A stop loss becomes TrailingStop
      // or Stop, and a take profit becomes Limit.
      OrderTypeBehavior behavior = holder.Type == CloseOrderType.StopLoss ? (holder.IsTrailing ? OrderTypeBehavior.TrailingStop : OrderTypeBehavior.Stop) : OrderTypeBehavior.Limit;
      OrderType[] orderTypes = Core.Instance.Connections[position.ConnectionId]?.BusinessObjects?.OrderTypes;
      // The order type must match that behavior and have bit value 2 set in Usage; if no type
      // qualifies, OrderTypeId is null.
      OrderType orderType = orderTypes?.FirstOrDefault<OrderType>((Func<OrderType, bool>) (o => o.Behavior == behavior && ((int) o.Usage & 2) == 2));
      // The protective order takes the side opposite the position and its full quantity, and
      // PositionId ties it to the position.
      PlaceOrderRequestParameters orderRequestParameters = new PlaceOrderRequestParameters()
      {
        Symbol = position.Symbol,
        Account = position.Account,
        Side = position.Side == Side.Buy ? Side.Sell : Side.Buy,
        Quantity = position.Quantity,
        OrderTypeId = orderType?.Id,
        PositionId = position.Id,
        SendingSource = POSITIONS_PANEL_SENDING_SOURCE
      };
      // A trailing stop takes the raw holder price as its offset and ignores the computed value; a
      // stop uses it as the trigger price, and a limit uses it as the price.
      if (behavior == OrderTypeBehavior.TrailingStop)
        orderRequestParameters.TrailOffset = holder.Price;
      else if (behavior == OrderTypeBehavior.Stop)
        orderRequestParameters.TriggerPrice = num;
      else
        orderRequestParameters.Price = num;
      Core.Instance.PlaceOrder(orderRequestParameters);
    }
  }
}
