/*
 * Turns account activity into platform messages. ProcessAccountActivity reads a streamed JSON
 * message holding an account id, a type and an XML payload, and pushes order, order-history,
 * deal-ticket or trade messages. PollAccounts and PollPositions query accounts in loops until
 * their token is cancelled; the second compares reported positions with the shared _rowCounter map
 * and pushes open or close position messages. Both loops set _connectionLost when an exception's
 * message equals one fixed string. Static helpers map vendor strings to and from platform order
 * type, side, time-in-force and status.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Serialization;
using Newtonsoft.Json.Linq;
using TDAmeritradeVendor.RestApi;
using TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using ActivityOrder = TDAmeritradeVendor.SocketApi.AccountActivityXmlMessages.Order;

namespace TDAmeritradeVendor
{
 public sealed partial class TDAmeritradeVendor : Vendor
 {
  /// <summary>
  /// Picks a branch by comparing the type with fixed keys. XML branches create a new XmlSerializer
  /// for each message. Any exception is logged and swallowed, so a bad payload drops only that
  /// message.
  /// </summary>
  void ProcessAccountActivity(JToken message)
  {
   try
   {

    // A message with no account id or no type is ignored without logging.
    if (message[a.k.낒냾()] == null) return;

    string accountId = message[a.k.낒냾()].Value<string>();

    if (message[a.k.낒낖()] == null) return;

    string messageType = message[a.k.낒낖()].Value<string>();

    if (messageType == a.k.낒넃())
    {
     Core.Instance.Loggers.Log(a.k.낒냉() + accountId + a.k.낒냰() + message[a.k.낒넆()].Value<string>());
    }

    else if (messageType == a.k.낒냔())
    {
     // This type does not parse the payload; its raw text becomes a refused deal ticket.
     PushMessage(MessageDealTicket.CreateRefuseDealTicket(message[a.k.낒넆()].Value<string>()));
    }

    else if (messageType == a.k.낒냦())
    {
     var cancelReplaceReader = XmlReader.Create(new StringReader(message[a.k.낒넆()].Value<string>()));

     var cancelReplace = (OrderCancelReplaceRequestMessage)new XmlSerializer(typeof(OrderCancelReplaceRequestMessage)).Deserialize(cancelReplaceReader);

     // A payload without an Order returns before anything is pushed.
     if (cancelReplace.Order == null) return;

     var replacedOrder = new MessageOpenOrder(cancelReplace.Order.Security.Symbol) { Status = OrderStatus.Opened };

     // The activity overload of FillOrder sets id, type, side, quantity, time-in-force and
     // timestamp, but not FilledQuantity.
     TDAmeritradeVendor.FillOrder(replacedOrder, cancelReplace.Order, accountId, cancelReplace.ActivityTimestamp);

     PushMessage(replacedOrder);

     // The history record is built from the open-order message just pushed, so both carry the same
     // fields.
     PushMessage(new MessageOrderHistory(replacedOrder));
    }

    else if (messageType == a.k.낒냳())
    {

     var entryReader = XmlReader.Create(new StringReader(message[a.k.낒넆()].Value<string>()));

     var entry = (OrderEntryRequestMessage)new XmlSerializer(typeof(OrderEntryRequestMessage)).Deserialize(entryReader);

     if (entry.Order == null) return;

     var newOrder = new MessageOpenOrder(entry.Order.Security.Symbol) { Status = OrderStatus.Opened };

     TDAmeritradeVendor.FillOrder(newOrder, entry.Order, accountId, entry.ActivityTimestamp);

     PushMessage(newOrder);

     PushMessage(new MessageOrderHistory(newOrder));
    }

    else if (messageType == a.k.낒넋())
    {

     var uroutReader = XmlReader.Create(new StringReader(message[a.k.낒넆()].Value<string>()));

     var urout = (UROUTMessage)new XmlSerializer(typeof(UROUTMessage)).Deserialize(uroutReader);

     if (urout.Order == null) return;

     // Closing by OrderKey removes the live order, then a separate Cancelled history record is
     // pushed.
     PushMessage(new MessageCloseOrder() { OrderId = urout.Order.OrderKey });

     var cancelledHistory = new MessageOrderHistory(urout.Order.Security.Symbol) { Status = OrderStatus.Cancelled };

     TDAmeritradeVendor.FillOrder(cancelledHistory, urout.Order, accountId, urout.ActivityTimestamp);

     PushMessage(cancelledHistory);
    }

    else if (messageType == a.k.낒냍())
    {

     var fillReader = XmlReader.Create(new StringReader(message[a.k.낒넆()].Value<string>()));
     var fill = (OrderFillMessage)new XmlSerializer(typeof(OrderFillMessage)).Deserialize(fillReader);

     // Order and execution data are handled independently. A fill that has only execution data
     // still yields a trade, but with no symbol, order id or order type.
     if (fill.Order != null)
     {
      PushMessage(new MessageCloseOrder() { OrderId = fill.Order.OrderKey });

      var filledHistory = new MessageOrderHistory(fill.Order.Security.Symbol) { Status = OrderStatus.Filled };

      TDAmeritradeVendor.FillOrder(filledHistory, fill.Order, accountId, fill.ActivityTimestamp);

      PushMessage(filledHistory);
     }

     if (fill.ExecutionInformation != null)
     {
      var execution = fill.ExecutionInformation;

      // Side is Buy only when the execution type equals one key. Any other value, including null,
      // gives Sell.
      var trade = new MessageTrade()
      {
       TradeId = execution.ID,
       AccountId = accountId,
       DateTime = execution.Timestamp,
       Quantity = execution.Quantity,
       Side = execution.Type == a.k.낒냨() ? Side.Buy : Side.Sell,
       Price = execution.ExecutionPrice,
      };

      if (fill.Order != null)
      {
       trade.SymbolId = fill.Order.Security.Symbol;
       trade.OrderId = fill.Order.OrderKey;
       trade.OrderTypeId = TDAmeritradeVendor.GetOrderTypeId(fill.Order.OrderType);
      }

      PushMessage(trade);
     }
    }

   }
#pragma warning disable CA1031 // Следует перехватывать только определенные типы исключений
   catch (Exception ex)
   {
    Core.Instance.Loggers.Log(ex);
   }
#pragma warning restore CA1031 // Следует перехватывать только определенные типы исключений
  }

  void PollAccounts(CancellationToken token)
  {
   TimeSpan interval = TimeSpan.FromSeconds(1);

   // Runs about once per second. Errors are logged and the loop continues.
   while (!token.IsCancellationRequested)
   {
    try
    {
     foreach (var account in GetAccounts(token))
      PushMessage(account);
    }

#pragma warning disable CA1031 // Следует перехватывать только определенные типы исключений
    catch (Exception e)
    {
     Core.Instance.Loggers.Log(e);

     // Only an exact message match sets _connectionLost. Other errors leave the flag alone.
     if (e.Message == a.k.낒냺())
      _connectionLost = true;

    }
#pragma warning restore CA1031 // Следует перехватывать только определенные типы исключений

    // When the token is cancelled during the delay, Wait throws OperationCanceledException outside
    // the try, so the method ends by that exception.
    Task.Delay(interval, token).Wait(token);

   }
  }

  /// <summary>
  /// Runs every 500 ms. _rowCounter maps a position id (symbol, separator, account id) to the last
  /// signed quantity pushed for it.
  /// </summary>
  void PollPositions(CancellationToken token)
  {
   var interval = TimeSpan.FromMilliseconds(500);

   while (!token.IsCancellationRequested)
   {
    try
    {
     var accounts = global::TDAmeritradeVendor.AmeritradeRestClient.GetAccounts(_accessToken, a.k.낒냱(), token);

     for (int i = 0; i < accounts.Length; i++)
     {
      var item = new
      {
       Account = accounts[i]
      };

      // For an account that reports no positions, every known position whose id ends with the
      // separator plus that account id is forgotten and closed. ToArray takes a fixed list of keys
      // before removal starts.
      if (item.Account.positions == null)

       foreach (var positionId in _rowCounter.Keys.Where(key => key.EndsWith(a.k.낒넑() + item.Account.accountId)).ToArray())
       {
        _rowCounter.TryRemove(positionId, out _);

        PushMessage(new MessageClosePosition() { PositionId = positionId });
       }

      else

      foreach (var position in item.Account.positions)
      {
       // For symbol "X" and account "123", the id is "X", then the separator, then "123", which is
       // the suffix the loop above matches.
       var positionId = position.instrument.symbol + a.k.낒넑() + item.Account.accountId;

       // Net signed quantity. Long 100 and short 30 give 70, pushed as Buy 70. Long 0 and short 50
       // give -50, pushed as Sell 50.
       var quantity = position.longQuantity - position.shortQuantity;

       // For a known position, a message is pushed only when the quantity changed. A nonzero
       // change re-sends the open position and records it; a change to zero closes it and drops
       // the entry.
       if (_rowCounter.TryGetValue(positionId, out var knownQuantity))
       {
        if (knownQuantity != quantity)
        {
         if (quantity != 0)
         {
          PushMessage(new MessageOpenPosition(position.instrument.symbol)
          {
           PositionId = positionId,
           AccountId = item.Account.accountId,
           Quantity = Math.Abs(quantity),
           OpenPrice = position.averagePrice,
           Side = quantity > 0 ? Side.Buy : Side.Sell
          });

          _rowCounter[positionId] = quantity;
         }
         else
         {
          PushMessage(new MessageClosePosition() { PositionId = positionId });
          _rowCounter.TryRemove(positionId, out _);
         }
        }
       }
       else
       {
        // An unseen position is pushed and recorded only when its quantity is nonzero.
        if (quantity != 0)
        {
         PushMessage(new MessageOpenPosition(position.instrument.symbol)
         {
          PositionId = positionId,
          AccountId = item.Account.accountId,
          Quantity = Math.Abs(quantity),
          OpenPrice = position.averagePrice,
          Side = quantity > 0 ? Side.Buy : Side.Sell
         });

         _rowCounter[positionId] = quantity;
        }
       }
      }
     }
    }
#pragma warning disable CA1031 // Следует перехватывать только определенные типы исключений
    catch (Exception e)
    {
     Core.Instance.Loggers.Log(e);

     if (e.Message == a.k.낒냺())
      _connectionLost = true;
    }
#pragma warning restore CA1031 // Следует перехватывать только определенные типы исключений

    Task.Delay(interval, token).Wait(token);
   }
  }

  /// <summary>
  /// Fills from a REST order. Side comes from the given leg rather than the order. Price and
  /// trigger are set only when nonzero, so zero leaves the message's defaults. The raw status is
  /// kept in OriginalStatus and also mapped to Status.
  /// </summary>
  static void FillOrder(MessageOpenOrder message, AmeritradeOrder order, Orderlegcollection leg)
  {
   message.OrderId = order.orderId.ToString();

   message.AccountId = order.accountId.ToString();

   message.OrderTypeId = TDAmeritradeVendor.GetOrderTypeId(order.orderType);

   message.Side = TDAmeritradeVendor.GetSide(leg.instruction);

   message.TotalQuantity = order.quantity;

   message.FilledQuantity = order.filledQuantity;

   message.TimeInForce = TDAmeritradeVendor.GetTimeInForce(order.duration);

   if (order.price != 0) message.Price = order.price;

   if (order.stopPrice != 0) message.TriggerPrice = order.stopPrice;

   message.OriginalStatus = order.status;

   message.Status = TDAmeritradeVendor.GetOrderStatus(order.status);

   message.Comment = order.tag;
  }

  /// <summary>
  /// Price is set only for one order type key. Trigger is set only for another key, and only when
  /// the pricing is an OrderPricingStop.
  /// </summary>
  static void FillOrder(MessageOpenOrder message, ActivityOrder order, string accountId, DateTime timestamp)
  {
   message.OrderId = order.OrderKey;

   message.AccountId = accountId;

   message.OrderTypeId = TDAmeritradeVendor.GetOrderTypeId(order.OrderType);

   message.Side = TDAmeritradeVendor.GetSide(order.OrderInstructions);

   message.TotalQuantity = order.OriginalQuantity;

   message.TimeInForce = TDAmeritradeVendor.GetTimeInForce(order.OrderDuration);

   message.LastUpdateTime = timestamp;

   if (order.OrderType == a.k.낒냩())
    message.Price = order.OrderPricing.Limit;

   if (order.OrderType == a.k.낒냗())
   {
    if (order.OrderPricing is OrderPricingStop oPricing)
    {
     message.TriggerPrice = oPricing.Stop;
    }
   }
  }

  /// <summary>
  /// Each output accepts two input spellings. In the last two groups the returned key differs from
  /// both inputs. Unmatched or null input gets a fallback key.
  /// </summary>
  static string GetOrderTypeId(string s)
  {
   switch (s)
   {
    case var @case when @case == a.k.낒냃():
    case var case1 when case1 == a.k.낒냩():
     return a.k.낒냩();

    case var @case when @case == a.k.낒냒():
    case var case1 when case1 == a.k.낒냗():
     return a.k.낒냗();

    case var @case when @case == a.k.낒낳():
    case var case1 when case1 == a.k.낒냈():
     return a.k.낒넀();

    case var @case when @case == a.k.낒낛():
    case var case1 when case1 == a.k.낒냫():
     return a.k.낒냹();
   }

   return a.k.낒낔();
   
  }

  /// <summary>
  /// Sell when the string equals any of four keys, otherwise Buy, so null or unknown instructions
  /// map to Buy.
  /// </summary>
  static Side GetSide(string s)
  {
   return s == a.k.낒넉() | s == a.k.낒낥() | s == a.k.낒낼() | s == a.k.낒냥() ? Side.Sell : Side.Buy;
  }

  /// <summary>
  /// Per side, t picks one of two instruction keys. Both sell results are in GetSide's sell set and
  /// neither buy result is, so GetSide(GetInstruction(side, t)) gives back side. Any Side value
  /// other than Buy or Sell returns null.
  /// </summary>
  static string GetInstruction(Side s, string t)
  {
   switch (s)
   {
    case Side.Buy:
    {
     return t == a.k.낒낡() | t == a.k.낒낶() ? a.k.낒냽() : a.k.낒낝();
    }

    case Side.Sell:
    {
     return t == a.k.낒낡() | t == a.k.낒낶() ? a.k.낒냥() : a.k.낒넉();
    }
   }

   return null;
  }

  /// <summary>
  /// Two keys map to Day and two to GTC. Anything else, including null, maps to IOC.
  /// </summary>
  static TimeInForce GetTimeInForce(string s)
  {
   return s == a.k.낒낹() | s == a.k.낒내() ? TimeInForce.Day : s == a.k.낒낯() | s == a.k.낒낪() ? TimeInForce.GTC : TimeInForce.IOC;
  }

  /// <summary>
  /// Day and GTC return keys that GetTimeInForce maps back to the same value. The default key maps
  /// back to IOC.
  /// </summary>
  static string GetDuration(TimeInForce s)
  {
   switch (s)
   {
    case TimeInForce.Day:
     return a.k.낒내();

    case TimeInForce.GTC:
     return a.k.낒낪();

    default:
     return a.k.낒낱();
   }
  }

  /// <summary>
  /// Several raw statuses collapse into Opened or Inactive. An unlisted status becomes Unspecified
  /// rather than throwing.
  /// </summary>
  static OrderStatus GetOrderStatus(string s)
  {
   switch (s)
   {
    case var @case when @case == a.k.낒냓() || @case == a.k.낒냌() || @case == a.k.낒낧() || @case == a.k.낒냛() || @case == a.k.낒넂():
     return OrderStatus.Opened;

    case var case1 when case1 == a.k.낒냲():
     return OrderStatus.Filled;

    case var case2 when case2 == a.k.낒널():
     return OrderStatus.Cancelled;

    case var case3 when case3 == a.k.낒냏():
     return OrderStatus.Refused;

    case var case4 when case4 == a.k.낒냷() || case4 == a.k.낒냊() || case4 == a.k.낒냢() || case4 == a.k.낒냙():
     return OrderStatus.Inactive;

    default:
     return OrderStatus.Unspecified;
   }
  }
 }
}
