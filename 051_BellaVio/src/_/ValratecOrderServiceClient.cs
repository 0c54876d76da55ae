/*
 * Wraps one order-service connection for the account in ClientSettings.UserName. Connect opens the
 * base connection, registers four push subscriptions and prepares a sequence source, in that
 * order. The fetch methods then send single requests and return arrays or first messages, passing
 * each response's FormattedError out through error. Placing orders draws a sequence value from
 * that source before sending, while changes and cancels do not. Pushed messages reach OnMessage,
 * which deserializes them by message type and raises the matching event. Order placements and
 * subscriptions pass a waiter factory to Request, and the other calls use Request without one.
 */
using BellaVio.API.Contracts;
using BellaVio.Contracts;
using BellaVio.Integration;
using BellaVio.Internal;
using BellaVio.Models;
namespace 낭 {
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using System.Threading;
  using BellaVio.API;
  using Newtonsoft.Json.Linq;

  /// <summary>
  /// Order-service session for the account named by ClientSettings.UserName: turns pushed balance, fill,
  /// position and strategy messages into events and wraps the fetch, submit, replace and cancel
  /// requests.
  /// </summary>
  internal class ValratecOrderServiceClient : ValratecMqttClient, 낭냡 {
    private const string BalanceUpdateTopic = "SUBSCRIBE_ACCOUNT_BALANCE_UPDATE";
    private const string FillsUpdateTopic = "SUBSCRIBE_FILLS_UPDATE";
    private const string PositionsUpdateTopic = "SUBSCRIBE_POSITIONS_UPDATE";
    private const string StrategyEventsUpdateTopic = "SUBSCRIBE_STRATEGY_NEVENTS_UPDATE";

    /// <summary>
    /// Built with this client in the constructor and initialized as the last step of Connect.
    /// PlaceOrder and PlaceOrders take their SoeId from its Next, so they depend on Connect having
    /// reached that step.
    /// </summary>
    private readonly ValratecQueryLastDataResult _orderIdSource;

    /// <summary>
    /// These events are raised only from OnMessage. BalanceUpdated fires once per balance entry,
    /// and each of the others fires once per pushed message.
    /// </summary>
    internal event BalanceReceivedHandler BalanceUpdated;
    internal event UpdateReceivedHandler PositionSetUpdated;
    internal event EntityReceivedHandler FillsUpdated;
    internal event NotificationReceivedHandler StrategyEventsUpdated;

    public ValratecOrderServiceClient(ConnectionSettings settings) : base(settings) {
      _orderIdSource = new ValratecQueryLastDataResult(this);
    }

    /// <summary>
    /// Steps run in order, and &amp;&amp; stops at the first failure, leaving error with that
    /// step's message. For example, if SubscribeStrategyEvents fails, fills and positions are never
    /// subscribed and the order-id source is not initialized.
    /// </summary>
    public override bool Connect(CancellationToken cancellationToken, out string error) {
      return
        base.Connect(cancellationToken, out error) &&
        SubscribeAccountBalance(cancellationToken, out error) &&
        SubscribeStrategyEvents(cancellationToken, out error) &&
        SubscribeFills(cancellationToken, out error) &&
        SubscribePositions(cancellationToken, out error) &&
        _orderIdSource.TryInitialize(cancellationToken, out error);
    }

    /// <summary>
    /// Returns the first balances message for the user's account, or null when none came back;
    /// error carries the response's formatted error either way.
    /// </summary>
    internal 낭냴 GetBalances(CancellationToken cancellationToken, out string error) {
      AccountTypeRequest request = new ();
      request.Account = ClientSettings.UserName;
      request.Type = a.v.낒낥();

      ResponseSet<AccountBalances> result =
        this.Request<AccountBalances>(request, cancellationToken);
      error = result.FormattedError;

      return result.Messages.FirstOrDefault();
    }

    /// <summary>
    /// Sends the same kind of account order-record search as GetOrderHistory, but with a different
    /// search value, and gathers the OrderEvents of the response through
    /// ResponseExtensions.Collect.
    /// </summary>
    internal ValratecOrderUpdateModel[] 낭(CancellationToken cancellationToken, out string error) {
      OrderRecordSearchRequest request = new ();
      request.OrderRecordSearch = a.v.낒낼();
      request.Account = ClientSettings.UserName;

      ResponseSet<OrderHistoryResponse> result =
        this.Request<OrderHistoryResponse>(request, cancellationToken);
      error = result.FormattedError;

      // A null from ResponseExtensions.Collect becomes an empty array, so callers never get null here.
      return
        ResponseExtensions.Collect<OrderHistoryResponse, ValratecOrderUpdateModel>(
          result,
          p => p.OrderEvents
        )?.ToArray() ??
        Array.Empty<ValratecOrderUpdateModel>();
    }

    /// <summary>
    /// Filters the orders from GetOrderHistory down to Filled and PartiallyFilled; a missing status counts as the
    /// enum default and is kept only if that default is one of these two.
    /// </summary>
    internal ValratecOrderUpdateModel[] GetFilledOrders(CancellationToken cancellationToken, out string error) {
      return
        GetOrderHistory(cancellationToken, out error)
          .Where(order => order.OrderStatus.GetValueOrDefault() == ValratecOrderStatus.Filled || order.OrderStatus.GetValueOrDefault() == ValratecOrderStatus.PartiallyFilled)
          .ToArray();
    }

    /// <summary>
    /// Sends the account's order-record search and gathers the response's OrderEvents through
    /// ResponseExtensions.Collect. GetFilledOrders filters this result.
    /// </summary>
    internal ValratecOrderUpdateModel[] GetOrderHistory(CancellationToken cancellationToken, out string error) {
      OrderRecordSearchRequest request = new ();
      request.OrderRecordSearch = a.v.낒냥();
      request.Account = ClientSettings.UserName;

      ResponseSet<OrderHistoryResponse> result =
        this.Request<OrderHistoryResponse>(request, cancellationToken);
      error = result.FormattedError;

      return ResponseExtensions.Collect<OrderHistoryResponse, ValratecOrderUpdateModel>(result, p => p.OrderEvents)?.ToArray() ?? Array.Empty<ValratecOrderUpdateModel>();
    }

    /// <summary>
    /// Asks for the user's strategies with WantsActive set and WantsStopped cleared, so the
    /// selector names only running ones.
    /// </summary>
    internal IList<StrategyParamsResponse> GetActiveStrategies(CancellationToken cancellationToken, out string error) {
      StrategySelectorRequest request = new ();
      request.StrategySelector =
        new StrategySelector {
          TraderId = ClientSettings.UserName,
          WantsActive = true,
          WantsStopped = false
        };

      ResponseSet<StrategyParamsResponse> result =
        this.Request<StrategyParamsResponse>(request, cancellationToken);
      error = result.FormattedError;

      // Unlike the other fetches, Messages is read directly rather than through ResponseExtensions.Collect; a null list
      // still becomes an empty array.
      return result.Messages?.ToArray() ?? Array.Empty<StrategyParamsResponse>();
    }

    /// <summary>
    /// Gathers PositionSetUpdates from the account-state response and returns an empty array
    /// instead of null, like the other fetches.
    /// </summary>
    internal PositionSet[] GetPositionSets(CancellationToken cancellationToken, out string error) {
      AccountStateRequest request = new ();
      request.Account = ClientSettings.UserName;

      ResponseSet<PositionSetUpdatesResponse> result =
        this.Request<PositionSetUpdatesResponse>(request, cancellationToken);
      error = result.FormattedError;

      return
        ResponseExtensions.Collect<PositionSetUpdatesResponse, PositionSet>(
          result,
          p => p.PositionSetUpdates
        )?.ToArray() ??
        Array.Empty<PositionSet>();
    }

    /// <summary>
    /// Looks up the given account rather than ClientSettings.UserName, and returns null when there
    /// is no message or its URL is null.
    /// </summary>
    internal string GetAccountUrl(
      string account,
      CancellationToken cancellationToken,
      out string error) {
      AccountDataRequest request = new ();
      request.Account = account;

      ResponseSet<UrlResponse> result =
        this.Request<UrlResponse>(request, cancellationToken);
      error = result.FormattedError;

      return result?.Messages?.FirstOrDefault()?.URL;
    }

    /// <summary>
    /// Sends a request with no fields set and returns the first StrategyIdRangeResponse, or null if
    /// none came back.
    /// </summary>
    낭냖 낭냡.낒(CancellationToken cancellationToken, out string error) {
      BasicRequest request = new ();

      ResponseSet<StrategyIdRangeResponse> result =
        this.Request<StrategyIdRangeResponse>(request, cancellationToken);
      error = result.FormattedError;

      return result.Messages.FirstOrDefault();
    }

    internal ResponseSet<StrategyIdResponse> PlaceOrder(
      낭냝 order,
      CancellationToken cancellationToken,
      out string error
    ) {
      // The sequence value is fetched first. If Next yields none, the method returns null, and
      // error keeps the message Next set.
      long? soeId = _orderIdSource.Next(cancellationToken, out error);
      if (!soeId.HasValue)
        return null;

      // Each supported OrderTypeKind maps to its own builder that takes the whole order, and any
      // other kind yields null.
      OrderEntryUpdateRequest request =
        order.OrderTypeKind switch {
          낭넄.날냦 =>
            new 넌.넌낤(order),
          낭넄.날냳 =>
            new 넌.넌낷(order),
          낭넄.날넋 =>
            new 넌.넌너(order),
          낭넄.날냉 =>
            new 넌.넌낗(order),
          _ => null,
        };

      // Unsupported kinds end here: error is a prefix followed by the kind's name, and null is
      // returned without sending anything.
      if (request == null) {
        error = $"{a.v.낒냽()}{order.OrderTypeKind}";
        return null;
      }

      // Both values are set after the builder runs, so they apply to whichever builder was chosen.
      request.SubmitNow = true;
      request.SoeId = soeId.Value;

      // CreateOrderHandler makes the waiter for this request's id.
      ResponseSet<StrategyIdResponse> response =
        this.Request<StrategyIdResponse>(
          request,
          cancellationToken,
          CreateOrderHandler
        );
      error = response.FormattedError;

      return response;
    }

    internal ResponseSet<ResponseMessage> ModifyOrder(
      낭냝 order,
      long strategyId,
      CancellationToken cancellationToken,
      out string error
    ) {
      // One more kind is accepted here than in PlaceOrder, but only when SubOrderIndex has a
      // value. Without it the request is null, and the unsupported-kind error below is returned.
      StrategyChangeRequest request =
        order.OrderTypeKind switch {
          낭넄.날냦 =>
            new 넌.넌냂(order),
          낭넄.날냳 =>
            new 넌.넌냯(order),
          낭넄.날넋 =>
            new 넌.넌냭(order),
          낭넄.날냍 =>
            order.SubOrderIndex.HasValue
              ? new 넌.넌냬(order)
              : null,
          낭넄.날냉 =>
            new 넌.넌낙(order),
          _ => null,
        };

      if (request == null) {
        error = $"{a.v.낒냽()}{order.OrderTypeKind}";
        return null;
      }

      // No sequence value is drawn for changes; the existing strategy is identified by strategyId
      // instead.
      request.StrategyId = strategyId;
      ResponseSet<ResponseMessage> result =
        this.Request<ResponseMessage>(request, cancellationToken);
      error = result.FormattedError;
      
      return result;
    }

    internal ResponseSet<StrategyIdResponse> PlaceOrders(
      List<낭냝> orders,
      CancellationToken cancellationToken,
      out string error
    ) {
      long? soeId = _orderIdSource.Next(cancellationToken, out error);
      if (!soeId.HasValue)
        return null;

      // The whole list goes into one request that shares a single SoeId, so a call with three
      // orders draws one value, not three.
      var request =
        new 넌.넌납(orders) {
          SubmitNow = true,
          SoeId = soeId.Value
        };

      ResponseSet<StrategyIdResponse> response =
        this.Request<StrategyIdResponse>(
          request,
          cancellationToken,
          CreateOrderHandler
        );
      error = response.FormattedError;

      return response;
    }

    internal bool CancelOrder(
      OrderSymbol cancelRequest,
      CancellationToken cancellationToken,
      out string error) {
      SingleOrderRequest request = new ();
      // Only the order id (placed in OrderCancelReplaceId), the symbol and the cancel request type
      // are sent. The result is reduced to IsSuccess, with details left in error.
      request.OrderRequest = new ValratecOrderUpdateModel {
        OrderCancelReplaceId = cancelRequest.OrderId,
        Symbol = cancelRequest.Symbol,
        RequestType = ValratecOrderRequestType.CancelRequest
      };

      ResponseSet<ResponseMessage> result =
        this.Request<ResponseMessage>(request, cancellationToken);
      error = result.FormattedError;

      return result.IsSuccess;
    }

    private bool SubscribeAccountBalance(CancellationToken cancellationToken, out string error) {
      // Subscribes the user's account, using the waiter from CreateSubscriptionHandler for the
      // reply. Success means IsSuccess on that reply.
      AccountBalanceSubscription request = new (true) {
        Account = ClientSettings.UserName
      };

      ResponseSet<ResponseMessage> result =
        this.Request<ResponseMessage>(
          request,
          cancellationToken,
          CreateSubscriptionHandler
        );
      error = result.FormattedError;

      return result.IsSuccess;
    }

    private bool SubscribeFills(CancellationToken cancellationToken, out string error) {
      // Account is a one-element array holding the user name. SendPrior is false, as in the
      // positions and strategy-event subscriptions.
      FillsSubscription request = new (true) {
        Account =
          new [] {
            ClientSettings.UserName
          },
        SendPrior = false
      };

      var result =
        this.Request<ResponseMessage>(
          request,
          cancellationToken,
          CreateSubscriptionHandler
        );
      error = result.FormattedError;

      return result.IsSuccess;
    }

    private bool SubscribeStrategyEvents(CancellationToken cancellationToken, out string error) {
      // Keyed by Username rather than Account. WantsStopped is false, matching the active-only
      // filter in GetActiveStrategies.
      넌.StrategyEventsSubscription request = new (true) {
        Username = ClientSettings.UserName,
        SendPrior = false,
        WantsStopped = false
      };

      ResponseSet<ResponseMessage> result =
        this.Request<ResponseMessage>(
          request,
          cancellationToken,
          CreateSubscriptionHandler
        );
      error = result.FormattedError;

      return result.IsSuccess;
    }

    private bool SubscribePositions(CancellationToken cancellationToken, out string error) {
      PositionsSubscription request = new (true) {
        Account =
          new [] {
            ClientSettings.UserName
          },
        SendPrior = false
      };

      ResponseSet<ResponseMessage> result =
        this.Request<ResponseMessage>(
          request,
          cancellationToken,
          CreateSubscriptionHandler
        );
      error = result.FormattedError;

      return result.IsSuccess;
    }


    protected override void OnMessage(JContainer message, string messageType) {
      // Message types are compared against values from a.v in a fixed order. The first match
      // handles the message, and a handled message never reaches the base class.
      if (messageType == a.v.낒낝()) {
        var balanceUpdate = message.ToObject<BalancesResponse>();
        // A missing payload or a null Balances list drops the message without any event. Otherwise
        // each AccountState raises BalanceUpdated separately, so two balances give two calls.
        if (balanceUpdate?.Balances == null)
          return;

        foreach (AccountState balance in balanceUpdate.Balances)
          BalanceUpdated?.Invoke(balance);
      } else if (messageType == a.v.낒낹()) {
        // Fills, strategy and position messages each raise their event once with the whole
        // deserialized object, and skip only a null result.
        var fillsUpdate = message.ToObject<AccountOrderUpdatesResponse>();
        if (fillsUpdate == null)
          return;

        FillsUpdated?.Invoke(fillsUpdate);
      } else if (messageType == a.v.낒내()) {
        var strategyUpdate = message.ToObject<ParamUpdatesResponse>();
        if (strategyUpdate == null)
          return;

        StrategyEventsUpdated?.Invoke(strategyUpdate);
      } else if (messageType == a.v.낒낯()) {
        var setUpdate = message.ToObject<PositionSetUpdatesResponse>();
        if (setUpdate == null)
          return;

        PositionSetUpdated?.Invoke(setUpdate);
      } else {
        // Types not matched above fall through to the base client.
        base.OnMessage(message, messageType);
      }
    }

    /// <summary>
    /// Both factories receive the request id from Request. Orders get a
    /// ValratecRequestIdResponseWaiter, while subscriptions get a ValratecAnyResponseWaiter from
    /// the factory below.
    /// </summary>
    protected static ValratecResponseWaiter CreateOrderHandler(long requestId) {
      return new ValratecRequestIdResponseWaiter(requestId);
    }

    protected static ValratecResponseWaiter CreateSubscriptionHandler(long requestId) {
      return new ValratecAnyResponseWaiter(requestId);
    }
  }
}
