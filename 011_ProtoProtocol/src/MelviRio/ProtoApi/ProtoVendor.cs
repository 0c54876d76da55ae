/*
 * Adapts a trading server client to the platform's Vendor contract. Connect loads account headers,
 * the order and bracket snapshot, positions, balances and daily P/L into per-account Account
 * objects held in _accounts. OnConnected then subscribes handlers that keep those objects current
 * and push platform messages. Request methods (place, modify, cancel, close, custom cancel-all and
 * OCO link) check ids against _accounts and the contract lookup _contractData, turn them into
 * client calls, and report failures as error results or refuse tickets. Snapshot getters rebuild
 * platform messages from the cached state. Connect must run before OnConnected, and Disconnect
 * unsubscribes the same handlers before it closes the client.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace MelviRio.ProtoApi;

/// <summary>
/// Vendor for one connection. All per-account state lives in the Account objects in _accounts. The
/// Try… builders below turn that state into platform messages, both for the snapshot getters and
/// for pushed updates.
/// </summary>
internal class ProtoVendor : Vendor
{
    internal const string QUOTING_CURRENCY_USD = "USD";

    internal const string SEPARATOR = "-";

    private readonly ProtoClient _client;

    /// <summary>
    /// Used only to resolve weekly futures symbols by Root when the platform symbol has no stored
    /// trading symbol id.
    /// </summary>
    private readonly NordetiaClient _nordetiaClient;

    /// <summary>
    /// Keyed by server account number and filled from the headers in Connect. Every handler and
    /// request drops input for a number that is not in the map, so an account that is unknown at
    /// connect time never appears.
    /// </summary>
    private readonly IDictionary<long, Account> _accounts;

    /// <summary>
    /// Maps platform symbol ids to contract information. A symbol missing here cannot be traded,
    /// and CalculatePnL falls back to the symbol's own tick data for it.
    /// </summary>
    private readonly DxFeedTpProvider.MarketData.Symbols _contractData;

    /// <summary>
    /// Set in Connect by comparing the chosen connection setting with CONNECTION_REAL.
    /// </summary>
    private bool _isReal;

    /// <summary>
    /// When true, server symbol ids that contain the weekly identifier are cut at the first '&amp;'
    /// before they reach the platform.
    /// </summary>
    public bool EnableLoginAdopt = false;

    /// <summary>
    /// Last open-order message pushed for each server sequence id. ApplyResponse uses it to drop
    /// repeated identical Opened updates. A null entry marks an order that has been partly or fully
    /// filled.
    /// </summary>
    Dictionary<long, MessageOpenOrder?> oldParentOrders = new();

    public ProtoVendor(ProtoClient protoClient, NordetiaClient nordetiaClient)
    {
        _client = protoClient;
        _nordetiaClient = nordetiaClient;
        // The contract lookup is built over the same inner client object that protoClient wraps.
        _contractData = new DxFeedTpProvider.MarketData.Symbols(protoClient.Client);
        _accounts = new ConcurrentDictionary<long, Account>();
    }

    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        var token = connectRequestParameters.CancellationToken;
        // Each step below stops at the first failure. The token is checked after every network
        // call, so a cancel returns Cancelled rather than a partial result.
        if (!_client.IsTokenValid(connectRequestParameters.CancellationToken, out var errorMessage))
        {
            return ConnectionResult.CreateFail(errorMessage);
        }

        // An absent setting gives an empty string, which does not equal CONNECTION_REAL, so
        // _isReal stays false.
        var connection = connectRequestParameters.ConnectionSettings.GetVisibleValueOrDefault(string.Empty, Resources.Product, CONNECTION);
        _isReal = connection == CONNECTION_REAL;

        // Headers come first because every later step (positions, balances, daily P/L) is matched
        // to accounts by number. Rows for unknown numbers are skipped.
        var headers = _client.GetHeaders(token, out errorMessage);
        if (token.IsCancellationRequested)
            return ConnectionResult.CreateCancelled(Resources.Cancelled);
        if (!string.IsNullOrEmpty(errorMessage))
        {
            return ConnectionResult.CreateFail(errorMessage);
        }

        foreach (var header in headers)
        {
            // The indexer overwrites existing entries, so a repeated account number keeps only its
            // last header.
            _accounts[header.accountNumber] = new Account(header);
        }

        // The login response carries the order and bracket snapshot that is applied just below.
        var state = _client.SendLogin(token, out errorMessage);
        if (token.IsCancellationRequested)
            return ConnectionResult.CreateCancelled(Resources.Cancelled);
        if (!string.IsNullOrEmpty(errorMessage))
        {
            return ConnectionResult.CreateFail(errorMessage);
        }

        // recalcAccounts is false here, so orders and brackets are stored in the accounts without
        // pushing any message. GetPendingOrders later serves them from the accounts.
        ProcessConnectResponse(state, false);

        var positions = _client.GetOpenedPositions(token, out errorMessage);
        if (token.IsCancellationRequested)
            return ConnectionResult.CreateCancelled(Resources.Cancelled);
        if (!string.IsNullOrEmpty(errorMessage))
        {
            return ConnectionResult.CreateFail(errorMessage);
        }

        foreach (var position in positions)
        {
            if (_accounts.TryGetValue(position.AccNumber, out var acc))
            {
                // Only cached state changes during connect; no position message is pushed here.
                acc.UpdatePosition(position, out _);
            }
        }

        // Unlike the earlier calls, the balance and daily P/L requests return no error text, so
        // only cancellation is checked.
        var balanceUpds = _client.GetBalance(token);
        if (token.IsCancellationRequested)
            return ConnectionResult.CreateCancelled(Resources.Cancelled);

        foreach (var balanceUpd in balanceUpds)
        {
            if (_accounts.TryGetValue(balanceUpd.AccNumber, out var acc))
            {
                acc.UpdateBalance(balanceUpd);
            }
        }

        var dailyPls = _client.GetDailyPl(token);
        if (token.IsCancellationRequested)
            return ConnectionResult.CreateCancelled(Resources.Cancelled);

        foreach (var dailyPl in dailyPls)
        {
            if (_accounts.TryGetValue(dailyPl.AccNumber, out var acc))
            {
                acc.UpdateDailyPl(dailyPl);
            }
        }

        return ConnectionResult.CreateSuccess(Resources.Cancelled);
    }

    public override void OnConnected(CancellationToken token)
    {
        if (_client != null)
        {
            // Handlers are attached only after Connect has filled _accounts, so incoming updates
            // find the accounts already loaded. The daily P/L and balance handlers both route to
            // overloads of ProcessBalanceUpd.
            _client.Subscribe(new DailyPlHandler(ProcessBalanceUpd));
            _client.Subscribe(new ProcessLoadSlpHandler(ProcessConnectResponse));
            _client.Subscribe(new BalanceHandler(ProcessBalanceUpd));
            _client.Subscribe(new PositionHandler(ProcessPositionUpd));
            _client.Subscribe(new TradeHandler(ProcessTradeUpd));
        }

        base.OnConnected(token);
    }

    public override void Disconnect()
    {
        if (_client != null)
        {
            // Each unsubscribe passes a new delegate over the same instance method. Under .NET
            // delegate equality it equals the one passed in OnConnected. The client is
            // disconnected only after all five are removed.
            _client.Unsubscribe(new DailyPlHandler(ProcessBalanceUpd));
            _client.Unsubscribe(new ProcessLoadSlpHandler(ProcessConnectResponse));
            _client.Unsubscribe(new BalanceHandler(ProcessBalanceUpd));
            _client.Unsubscribe(new PositionHandler(ProcessPositionUpd));
            _client.Unsubscribe(new TradeHandler(ProcessTradeUpd));
            _client.Disconnect();
        }

        base.Disconnect();
    }

    public override PingResult Ping()
    {
        // Reports the client's own connection flag and timing values, with no extra request.
        return new PingResult
        {
            State = _client.IsConnected ? PingEnum.Connected : PingEnum.Disconnected,
            PingTime = _client.PingTime,
            RoundTripTime = _client.RoundTripTime
        };
    }

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
    {
        // Account messages are rebuilt from cached state on every call.
        var accountMessages = new List<MessageAccount>();
        foreach (var account in _accounts.Values)
        {
            if (TryGetMessageAccount(account, out var messageAccount))
            {
                accountMessages.Add(messageAccount);
            }
        }
        // The sort is on the id string, so "10" comes before "9".
        return accountMessages.OrderBy(x => x.AccountId).ToList();
    }

    public override IList<MessageAsset> GetAssets(CancellationToken token)
    {
        var assets = new List<MessageAsset>();
        // A single quoting asset with minimum change 0.01. Account balances, trade P/L and fees in
        // this class are all tagged with Resources.QuotingAsset.
        if (TryCreateMessageAsset(Resources.QuotingAsset, 0.01, out var asset))
        {
            assets.Add(asset);
        }
        return assets;
    }

    public override IList<MessageRule> GetRules(CancellationToken token)
    {
        // Fixed capability flags. OCO linking is served in SendCustomRequest, close position by
        // ClosePosition, and multiple SL/TP per order by PlaceOrder and ModifyOrder.
        return new List<MessageRule>
        {
            new() { Name = Resources.SupportCSL, Value = true },
            new() { Name = Resources.SupportClosePosition, Value = true },
            new() { Name = Resources.SupportOCO, Value = true },
            new() { Name = Resources.SupportCloseOrderByHistory, Value = false },
            new() { Name = Resources.AllowStopLossTakeProfitOrders, Value = true },
            new() { Name = Resources.OCOBracketsAllowedToFire, Value = true },
            new() { Name = Resources.MultipleCloseTrades, Value = true },
            new() { Name = Resources.RequiredSLTPEnabled, Value = false },
            new() { Name = Resources.AllowDcaForOCO, Value = true },
            new() { Name = Resources.EnableCloseFIFOLIFOFirst, Value = true },
            new() { Name = Resources.CslQuantityChangeOnPartCloseEnabled, Value = true },
            new() { Name = Resources.AllowMultipleSLTP, Value = true },
            new() { Name = Resources.ConstantProtectionInOCO, Value = false }
        };
    }

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
    {
        var orderTypes = new List<OrderType>();
        // SL/TP prices are offered as offsets. This matches ConvertBracketToSLTP, which reports
        // every bracket back as a tick offset.
        orderTypes.Add(new MarketOrderType() { SLTPPriceMeasurement = PriceMeasurement.Offset });
        orderTypes.Add(new LimitOrderType() { SLTPPriceMeasurement = PriceMeasurement.Offset });
        orderTypes.Add(new StopOrderType() { SLTPPriceMeasurement = PriceMeasurement.Offset });
        return orderTypes;
    }

    public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
    {
        // Positions of all accounts are flattened into one list, taken from the cached state.
        var positions = new List<MessageOpenPosition>();
        foreach (var account in _accounts.Values)
        {
            foreach (var position in account.OpenPositions)
            {
                if (TryCreateMessageOpenPosition(position, out var messagePosition))
                {
                    positions.Add(messagePosition);
                }
            }
        }
        return positions;
    }

    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
    {
        // Pending orders of all accounts are flattened into one list, taken from the cached
        // orders.
        var orders = new List<MessageOpenOrder>();
        foreach (var account in _accounts.Values)
        {
            foreach (var order in account.OpenOrders)
            {
                if (TryCreateMessageOpenOrder(order, out var messageOrder))
                {
                    orders.Add(messageOrder);
                }
            }
        }
        return orders;
    }

    public override PnL? CalculatePnL(PnLRequestParameters parameters)
    {
        var sign = parameters.Side == Side.Buy ? 1 : -1;
        // The raw result is price difference times quantity, signed by side, and is then scaled to
        // money. Example: buy 2 at 100, close at 102 gives 4. With tick value 12.5 and tick size
        // 0.25 it becomes 4 × 50 = 200.
        var result = sign * (parameters.ClosePrice - parameters.OpenPrice) * parameters.Quantity;

        if (_contractData.TryGetValueBySymbol(parameters.Symbol.Id, out var contractInfo))
        {
            // If either tick field is zero, the raw price difference is returned unscaled, which
            // also avoids a division by zero.
            if (contractInfo.contractInfo.TickValue != 0 && contractInfo.contractInfo.TickSize != 0)
            {
                result *= (contractInfo.contractInfo.TickValue / contractInfo.contractInfo.TickSize);
            }
        }
        else
        {
            // A symbol without contract data uses the platform's variable tick at the close price.
            // A zero tick size again leaves the value unscaled.
            var varTick = parameters.Symbol.FindVariableTick(parameters.ClosePrice);
            if (varTick.TickSize != 0)
            {
                result *= varTick.TickCost / varTick.TickSize;
            }
        }

        // Tagged with the symbol's quoting currency, not with Resources.QuotingAsset.
        return new PnL
        {
            GrossPnL = new PnLItem
            {
                AssetID = parameters.Symbol.QuotingCurrency.Id,
                Value = result
            },
        };
    }

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        // The account id only has to parse as a long here. Unlike ModifyOrder, it is not checked
        // against _accounts.
        if (!long.TryParse(parameters.AccountId, out var accountId))
        {
            return TradingOperationResult.CreateError(parameters.RequestId, Resources.AccountIdIsIncorrect + parameters.AccountId);
        }

        // Weekly futures may be mapped to a different trading symbol id before the contract
        // lookup.
        if (!TryGetSymbolId(parameters, out var symbolId))
        {
            return TradingOperationResult.CreateError(parameters.RequestId, Resources.SymbolNotFound);
        }

        if (!_contractData.TryGetValueBySymbol(symbolId, out var contractInfo))
        {
            return TradingOperationResult.CreateError(parameters.RequestId, Resources.SymbolNotAvailableToTrade);
        }

        ClientOrder order;
        // Order type ids are compared with the Resources constants, and stop orders send
        // TriggerPrice as their price. Quantity is truncated to int, so 2.9 becomes 2.
        switch (parameters.OrderTypeId)
        {
            case var orderTypeId when orderTypeId == Resources.MarketOrderType:
                order = ClientOrder.CreateMarketOrder(accountId, contractInfo.ContractId, parameters.Side, (int)parameters.Quantity);
                break;
            case var orderTypeId when orderTypeId == Resources.LimitOrderType:
                order = ClientOrder.CreateLimitOrder(accountId, contractInfo.ContractId, parameters.Side, parameters.Price, (int)parameters.Quantity);
                break;
            case var orderTypeId when orderTypeId == Resources.StopOrderType:
                order = ClientOrder.CreateStopOrder(accountId, contractInfo.ContractId, parameters.Side, parameters.TriggerPrice, (int)parameters.Quantity);
                break;
            default:
                return TradingOperationResult.CreateError(parameters.RequestId, Resources.NotSupportedOrderType + parameters.OrderTypeId);
        }

        // An SL or TP item with a NaN or default quantity takes the full order quantity; this
        // writes into the caller's item objects. Each item becomes its own bracket, so two stop
        // losses give two brackets.
        foreach (var slItem in parameters.StopLossItems)
        {
            if (slItem.Quantity.IsNanOrDefault())
            {
                slItem.Quantity = parameters.Quantity;
            }

            if (ConvertSLTPToBracket(slItem, out var bracket))
            {
                order.StopLossList.Add(bracket);
            }
        }

        foreach (var tpItem in parameters.TakeProfitItems)
        {
            if (tpItem.Quantity.IsNanOrDefault())
            {
                tpItem.Quantity = parameters.Quantity;
            }

            if (ConvertSLTPToBracket(tpItem, out var bracket))
            {
                order.TakeProfitList.Add(bracket);
            }
        }

        // NewOrder yields a nullable server order id together with an error text.
        var result = _client.NewOrder(order, parameters.CancellationToken, parameters.RequestId, out var errorMessage);
        if (result != null && string.IsNullOrEmpty(errorMessage))
        {
            // The terminal order id combines the account id and the server order id; a report the server refused (with
            // its reason) is an error even though it carries a server id.
            return TradingOperationResult.CreateSuccess(parameters.RequestId, IdBuilder.OrderId(accountId, result.Value));
        }

        // With no id, a non-empty error text is reported as given; without error text the result
        // is EmptyOrderId.
        if (!string.IsNullOrEmpty(errorMessage))
        {
            return TradingOperationResult.CreateError(parameters.RequestId, errorMessage);
        }

        return TradingOperationResult.CreateError(parameters.RequestId, Resources.EmptyOrderId);
    }

    public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
    {
        // The account must both parse and be known, because the order is looked up in that
        // account's cached orders.
        if (!long.TryParse(parameters.AccountId, out var accountId) || !_accounts.TryGetValue(accountId, out var account))
        {
            return TradingOperationResult.CreateError(parameters.RequestId, Resources.AccountUnknown);
        }

        if (!_contractData.TryGetValueBySymbol(parameters.SymbolId, out var contractInfo))
        {
            return TradingOperationResult.CreateError(parameters.RequestId, Resources.SymbolNotAvailableToTrade);
        }

        // parameters.OrderId is the terminal id. The server's own order id comes from the cached
        // orderInfo.
        if (!account.TryGetOrder(parameters.OrderId, out var orderInfo))
        {
            return TradingOperationResult.CreateError(parameters.RequestId, Resources.OrderUnknown);
        }

        var order = new ModifyOrder(contractInfo.ContractId, account.Id, orderInfo.OrderId);

        // For stop orders the trigger price goes into Price, the field that
        // TryCreateMessageOpenOrder reads back as TriggerPrice for stops. NaN or default values
        // leave a field unset, so only the prices the request supplies are changed.
        if (parameters.OrderTypeId == Resources.StopOrderType)
        {
            if (!parameters.TriggerPrice.IsNanOrDefault())
            {
                order.Price = parameters.TriggerPrice;
            }
        }
        else
        {
            if (!parameters.Price.IsNanOrDefault())
            {
                order.Price = parameters.Price;
            }

            if (!parameters.TriggerPrice.IsNanOrDefault())
            {
                order.TriggerPrice = parameters.TriggerPrice;
            }
        }

        // Quantity is again truncated to int before it is combined with the side.
        order.SetQuantityAndSide(parameters.Side, (int)parameters.Quantity);

        // Bracket handling runs only when either the request or the cached order has some SL or
        // TP.
        if (parameters.StopLossItems.Count > 0 || parameters.TakeProfitItems.Count > 0 || orderInfo.StopLossList.Count > 0 || orderInfo.TakeProfitList.Count > 0)
        {
            // An order with no brackets yet gets every requested item inserted as a new bracket,
            // with the same default-quantity rule as PlaceOrder.
            if (orderInfo.StopLossList.Count == 0 && orderInfo.TakeProfitList.Count == 0)
            {
                if (parameters.StopLossItems.Count > 0 || parameters.TakeProfitItems.Count > 0)
                {
                    foreach (var slItem in parameters.StopLossItems)
                    {
                        if (slItem.Quantity.IsNanOrDefault())
                        {
                            slItem.Quantity = parameters.Quantity;
                        }

                        if (ConvertSLTPToBracket(slItem, out var bracket))
                        {
                            order.InsertStopBrackets.Add(bracket);
                        }
                    }

                    foreach (var tpItem in parameters.TakeProfitItems)
                    {
                        if (tpItem.Quantity.IsNanOrDefault())
                        {
                            tpItem.Quantity = parameters.Quantity;
                        }

                        if (ConvertSLTPToBracket(tpItem, out var bracket))
                        {
                            order.InsertTargetBrackets.Add(bracket);
                        }
                    }
                }
            }
            else
            {
                // An order that already has brackets can only have them edited in place. The
                // request must carry exactly as many stop losses and take profits as the order
                // has, so adding or removing one returns InvalidSLTP. Example: an order with one
                // SL and no TP accepts only a request with one SL and no TP.
                if (orderInfo.StopLossList.Count != parameters.StopLossItems.Count || orderInfo.TakeProfitList.Count != parameters.TakeProfitItems.Count)
                {
                    return TradingOperationResult.CreateError(parameters.RequestId, Resources.InvalidSLTP);
                }

                // Requested items are paired with existing brackets by position in the cached
                // list's enumeration order. Only pairs that differ under IsCslEqual are sent,
                // keyed by the existing bracket key.
                var slItems = orderInfo.StopLossList.ToArray();
                for (var i = 0; i < slItems.Length; ++i)
                {
                    var item = slItems[i];
                    var slItem = parameters.StopLossItems[i];
                    if (!ProtoHelper.IsCslEqual(slItem, item.Value) && ConvertSLTPToBracket(slItem, out var bracket))
                    {
                        order.ModifyBrackets[item.Key] = bracket;
                    }
                }

                // Take profits go into the same ModifyBrackets map, each under its own bracket
                // key.
                var tpItems = orderInfo.TakeProfitList.ToArray();
                for (var i = 0; i < tpItems.Length; ++i)
                {
                    var item = tpItems[i];
                    var tpItem = parameters.TakeProfitItems[i];
                    if (!ProtoHelper.IsCslEqual(tpItem, item.Value) && ConvertSLTPToBracket(tpItem, out var bracket))
                    {
                        order.ModifyBrackets[item.Key] = bracket;
                    }
                }
            }
        }

        // On success the unchanged terminal order id is returned; the order's new state arrives
        // later through the handlers.
        if (!_client.ModifyOrder(order, parameters.CancellationToken, out var errorMessage))
        {
            return TradingOperationResult.CreateError(parameters.RequestId, errorMessage);
        }

        return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
    }

    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
    {
        // The account comes from the order's own account object, and the account must be in
        // _accounts.
        if (!long.TryParse(parameters.Order.Account.Id, out var accountId) || !_accounts.TryGetValue(accountId, out var account))
        {
            return TradingOperationResult.CreateError(parameters.RequestId, Resources.AccountUnknown);
        }

        if (!account.TryGetOrder(parameters.OrderId, out var orderInfo))
        {
            return TradingOperationResult.CreateError(parameters.RequestId, Resources.OrderUnknown);
        }

        // The cancel is sent with the server order id taken from the cached order.
        if (!_client.CancelOrder(accountId, orderInfo.OrderId, parameters.CancellationToken, out var errorMessage))
        {
            return TradingOperationResult.CreateError(parameters.RequestId, errorMessage);
        }

        return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
    }

    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
    {
        if (!long.TryParse(parameters.Position.Account.Id, out var accountId) || !_accounts.TryGetValue(accountId, out var account))
        {
            return TradingOperationResult.CreateError(parameters.RequestId, Resources.AccountUnknown);
        }

        // The position's symbol must map to a contract, because the close request is addressed by
        // contract.
        if (!_contractData.TryGetValueBySymbol(parameters.Position.Symbol.Id, out var contractInfo))
        {
            return TradingOperationResult.CreateError(parameters.RequestId, Resources.SymbolNotAvailableToTrade);
        }

        // Only the contract and account are passed on. The platform's position id is not used in
        // the request.
        if (!_client.ClosePosition(contractInfo.ContractId, account.Id, parameters.CancellationToken, out var errorMessage))
        {
            return TradingOperationResult.CreateError(parameters.RequestId, errorMessage);
        }

        return TradingOperationResult.CreateSuccess(parameters.RequestId);
    }

    void ProcessBalanceUpd(BalanceMsg msg)
    {
        // Balance updates for unknown accounts are dropped. Otherwise the cached account is
        // refreshed and the rebuilt account message is pushed.
        if (!_accounts.TryGetValue(msg.AccNumber, out var acc))
        {
            return;
        }

        acc.UpdateBalance(msg);

        if (TryGetMessageAccount(acc, out var messageAccount))
            PushMessage(messageAccount);
    }

    /// <summary>
    /// Overload for daily P/L messages, subscribed through DailyPlHandler. It follows the same
    /// drop, refresh and push steps.
    /// </summary>
    void ProcessBalanceUpd(DailyPlRespMsg msg)
    {
        if (!_accounts.TryGetValue(msg.AccNumber, out var acc))
        {
            return;
        }

        acc.UpdateDailyPl(msg);

        if (TryGetMessageAccount(acc, out var messageAccount))
            PushMessage(messageAccount);
    }

    void ProcessConnectResponse(LoadSlpMsg msg)
    {
        // Live snapshot updates pass recalcAccounts true, so ApplyResponse pushes order, history
        // and account messages, unlike the silent load in Connect.
        ProcessConnectResponse(msg, true);
    }

    void ProcessTradeUpd(FillTradeReportMsg msg)
    {
        // Fills become trade messages without touching cached account state.
        if (TryCreateMessageTrade(msg, out var messageTrade))
            PushMessage(messageTrade);
    }

    void ProcessPositionUpd(PositionInfoMsg msg)
    {
        if (!_accounts.TryGetValue(msg.AccNumber, out var acc))
        {
            return;
        }

        // A false result from UpdatePosition means nothing is pushed, not even the account.
        if (!acc.UpdatePosition(msg, out var positionInfo))
            return;

        // A position that is no longer open is closed on the platform by its terminal unique id.
        if (positionInfo.IsOpened)
        {
            if (TryCreateMessageOpenPosition(positionInfo, out var messageOpenPosition))
                PushMessage(messageOpenPosition);
        }
        else
        {
            PushMessage(new MessageClosePosition
            {
                PositionId = positionInfo.TerminalUniquePosId,
            });
        }

        // The account message is pushed after the position change.
        if (TryGetMessageAccount(acc, out var messageAccount))
            PushMessage(messageAccount);
    }


    public override TradesHistoryMetadata GetTradesMetadata()
    {
        // The platform may keep trade history in local storage.
        return new TradesHistoryMetadata { AllowLocalStorage = true };
    }

    bool TryGetMessageAccount(Account account, out MessageAccount messageAccount)
    {
        // Built from cached account fields. Nullable values show as 0 through DoubleOrZero. Sort
        // indexes set the row order in Details, from margin at 10 to open positions at 70, while
        // environment and status sit in General at 999 and 1000.
        messageAccount = new MessageAccount
        {
            AccountId = account.Id.ToString(),
            AccountName = account.Name,
            NettingType = NettingType.HedgingForSingleInstrument,
            AssetId = Resources.QuotingAsset,
            Balance = account.Balance,
            AccountAdditionalInfo = new List<AdditionalInfoItem>
            {
                new AdditionalInfoItem
                {
                    Id = Resources.Environment,
                    NameKey = loc.key(Resources.Environment),
                    GroupInfo = Resources.General,
                    DataType = ComparingType.Text,
                    SortIndex = 999,
                    Value = account.Description
                },
                new AdditionalInfoItem
                {
                    Id = Resources.Status,
                    NameKey = loc.key(Resources.Status),
                    GroupInfo = Resources.General,
                    DataType = ComparingType.Text,
                    SortIndex = 1000,
                    Value = account.Status.GetDescription()
                },
                new AdditionalInfoItem
                {
                    Id = Resources.Margin,
                    NameKey = loc.key(Resources.Margin),
                    GroupInfo = Resources.Details,
                    DataType = ComparingType.Number,
                    SortIndex = 10,
                    FormatingType = AdditionalInfoItemFormatingType.TradingValue,
                    Value = account.MarginAvailable
                },
                new AdditionalInfoItem
                {
                    Id = Resources.TrailingMaxDrawdown,
                    NameKey = loc.key(Resources.TrailingMaxDrawdown),
                    GroupInfo = Resources.Details,
                    DataType = ComparingType.Number,
                    FormatingType = AdditionalInfoItemFormatingType.TradingValue,
                    SortIndex = 20,
                    Value = DoubleOrZero(account.StopDrawdownBalance)
                },
                new AdditionalInfoItem
                {
                    Id = Resources.TrailingMaxDrawdownIntraday,
                    NameKey = loc.key(Resources.TrailingMaxDrawdownIntraday),
                    GroupInfo = Resources.Details,
                    DataType = ComparingType.Number,
                    FormatingType = AdditionalInfoItemFormatingType.TradingValue,
                    SortIndex = 30,
                    Value = DoubleOrZero(account.IntradayStopDrawdownBalance)
                },
                new AdditionalInfoItem
                {
                    Id = Resources.AdditionalProfitTarget,
                    NameKey = loc.key(Resources.AdditionalProfitTarget),
                    FormatingType = AdditionalInfoItemFormatingType.TradingValue,
                    GroupInfo = Resources.Details,
                    DataType = ComparingType.Number,
                    SortIndex = 40,
                    Value = DoubleOrZero(account.ProfitTarget)
                },
                new AdditionalInfoItem
                {
                    Id = Resources.AdditionalProfitTarget,
                    NameKey = loc.key(Resources.AdditionalProfitTarget),
                    FormatingType = AdditionalInfoItemFormatingType.TradingValue,
                    GroupInfo = Resources.Details,
                    DataType = ComparingType.Number,
                    SortIndex = 40,
                    Value = DoubleOrZero(account.ProfitTarget)
                },
                new AdditionalInfoItem
                {
                    Id = Resources.DailyPl,
                    NameKey = loc.key(Resources.DailyPl),
                    FormatingType = AdditionalInfoItemFormatingType.TradingValue,
                    GroupInfo = Resources.Details,
                    DataType = ComparingType.Number,
                    SortIndex = 40,
                    Value = DoubleOrZero(account.DailyPl)
                },
                new AdditionalInfoItem
                {
                    Id = Resources.DailyPlNet,
                    NameKey = loc.key(Resources.DailyPlNet),
                    FormatingType = AdditionalInfoItemFormatingType.TradingValue,
                    GroupInfo = Resources.Details,
                    DataType = ComparingType.Number,
                    SortIndex = 40,
                    Value = DoubleOrZero(account.DailyPlNet)
                },
                new AdditionalInfoItem
                {
                    Id = Resources.DailyFee,
                    NameKey = loc.key(Resources.DailyFee),
                    FormatingType = AdditionalInfoItemFormatingType.TradingValue,
                    GroupInfo = Resources.Details,
                    DataType = ComparingType.Number,
                    SortIndex = 45,
                    Value = DoubleOrZero(account.DailyFee)
                },
                new AdditionalInfoItem
                {
                    Id = Resources.OpenPl,
                    NameKey = loc.key(Resources.OpenPl),
                    FormatingType = AdditionalInfoItemFormatingType.TradingValue,
                    GroupInfo = Resources.Details,
                    DataType = ComparingType.Number,
                    SortIndex = 50,
                    Value = DoubleOrZero(account.OpenPl)
                },
                new AdditionalInfoItem
                {
                    Id = Resources.OpenOrdersCount,
                    NameKey = loc.key(Resources.OpenOrdersCount),
                    GroupInfo = Resources.Details,
                    DataType = ComparingType.Int,
                    SortIndex = 60,
                    Value = account.OpenOrdersCount
                },
                new AdditionalInfoItem
                {
                    Id = Resources.OpenPositionsCount,
                    NameKey = loc.key(Resources.OpenPositionsCount),
                    GroupInfo = Resources.Details,
                    DataType = ComparingType.Int,
                    SortIndex = 70,
                    Value = account.OpenPositionsCount
                },
            },
        };

        return messageAccount != null;
    }

    bool TryCreateMessageAsset(string assetId, double minimumChange, out MessageAsset messageAsset)
    {
        messageAsset = new MessageAsset
        {
            Id = assetId,
            Name = assetId,
            MinimumChange = minimumChange
        };

        return messageAsset != null;
    }

    string TransformServerSymbolId(string symbolId, long contractId)
    {
        // Only when EnableLoginAdopt is on and the id contains Resources.WeekSymbolIdentifier is
        // everything from the first '&' removed, so "A&B" becomes "A". Otherwise the id is
        // returned as given.
        if (EnableLoginAdopt && !string.IsNullOrEmpty(symbolId) && symbolId.Contains(Resources.WeekSymbolIdentifier))
        {
            symbolId = symbolId.Substring(0, symbolId.IndexOf('&'));
        }
        return symbolId;
    }

    bool TryCreateMessageOpenPosition(PositionInfo pos, out MessageOpenPosition messagePosition)
    {
        // Quantity is sent as an absolute value, and the direction is carried by Side.
        messagePosition = new MessageOpenPosition(TransformServerSymbolId(pos.SymbolId, pos.ContractId))
        {
            OpenPrice = pos.Price,
            PositionId = pos.TerminalUniquePosId,
            Quantity = Math.Abs(pos.Quantity),
            Side = pos.Side,
            AccountId = pos.AccountId.ToString()
        };

        return messagePosition != null;
    }

    bool TryCreateMessageOpenOrder(OrderInfo orderInfo, out MessageOpenOrder messageOrder)
    {
        // OrderId is the terminal UniqueOrderId, the id that ModifyOrder and CancelOrder later
        // receive back.
        messageOrder = new MessageOpenOrder(TransformServerSymbolId(orderInfo.SymbolId, orderInfo.ContractId))
        {
            Status = orderInfo.Status,
            Side = orderInfo.Side,
            AccountId = orderInfo.AccountId.ToString(),
            FilledQuantity = orderInfo.FilledQty,
            OrderTypeId = orderInfo.OrderTypeId,
            OrderId = orderInfo.UniqueOrderId,
            TotalQuantity = orderInfo.TotalQty,
        };
        // A LinkedGroupId of -1 means the order is not linked. Otherwise a group id is built from
        // account and linked group, tying OCO members together.
        if (orderInfo.LinkedGroupId != -1)
            messageOrder.GroupId = IdBuilder.GroupOrderIdFromTransaction(orderInfo.AccountId, orderInfo.LinkedGroupId);

        // Market orders show the average fill price and limit orders their price. Stop orders show
        // the server price as trigger. Stop-limit orders show LimitPrice as price and the server
        // price as trigger. Other types leave both prices unset.
        switch (orderInfo.OrderType)
        {
            case OrderTypeEnum.Market:
                messageOrder.Price = orderInfo.AveragePrice;
                break;
            case OrderTypeEnum.Limit:
                messageOrder.Price = orderInfo.Price;
                break;
            case OrderTypeEnum.Stop:
                messageOrder.TriggerPrice = orderInfo.Price;
                break;
            case OrderTypeEnum.StopLimit:
                messageOrder.Price = orderInfo.LimitPrice;
                messageOrder.TriggerPrice = orderInfo.Price;
                break;
        }

        // Each cached bracket becomes one SL or TP item, through ConvertBracketToSLTP.
        foreach (var sl in orderInfo.StopLossList.Values)
        {
            if (ConvertBracketToSLTP(sl, out var slTpHolder))
            {
                messageOrder.StopLossItems.Add(slTpHolder);
            }
        }

        foreach (var tp in orderInfo.TakeProfitList.Values)
        {
            if (ConvertBracketToSLTP(tp, out var slTpHolder))
            {
                messageOrder.TakeProfitItems.Add(slTpHolder);
            }
        }

        return messageOrder != null;
    }

    bool TryCreateMessageTrade(FillTradeReportMsg msg, out MessageTrade messageTrade)
    {
        // The order id uses the same IdBuilder.OrderId form that PlaceOrder returns. The position
        // id is built from account and contract, and quantity is an absolute value.
        messageTrade = new MessageTrade
        {
            AccountId = msg.AccountId.ToString(),
            Side = ProtoHelper.GetSide(msg),
            Quantity = Math.Abs(msg.Quantity),
            SymbolId = TransformServerSymbolId(msg.FeedSymbol, msg.ContractId),
            OrderId = IdBuilder.OrderId(msg.AccountId, msg.OrderId),
            TradeId = IdBuilder.TradeId(msg.AccountId, msg.PositionId, msg.OrderId),
            PositionId = IdBuilder.PositionId(msg.AccountId, msg.ContractId)
        };

        // Open fills take entry price and time, and close fills take exit price and time, both
        // from Unix milliseconds in UTC. Any other fill type leaves price and time unset.
        switch (msg.FillType)
        {
            case FillTradeReportMsg.FillTradeTypeEnum.Open:
                messageTrade.Price = msg.OpenPrice;
                messageTrade.PositionImpactType = PositionImpactType.Open;
                messageTrade.DateTime = DateTimeOffset.FromUnixTimeMilliseconds(msg.EntryUtc).UtcDateTime;
                break;
            case FillTradeReportMsg.FillTradeTypeEnum.Close:
                messageTrade.Price = msg.ClosePrice;
                messageTrade.PositionImpactType = PositionImpactType.Close;
                messageTrade.DateTime = DateTimeOffset.FromUnixTimeMilliseconds(msg.ExitUtc).UtcDateTime;
                break;
        }

        // P/L and fee are attached only when not NaN or default, so a zero commission produces no
        // Fee item.
        if (!msg.ConvertedGrossPL.IsNanOrDefault())
        {
            messageTrade.GrossPnl = new PnLItem
            {
                AssetID = Resources.QuotingAsset,
                Value = msg.ConvertedGrossPL
            };
        }

        if (!msg.ConvertedCommissions.IsNanOrDefault())
        {
            messageTrade.Fee = new PnLItem
            {
                AssetID = Resources.QuotingAsset,
                Value = msg.ConvertedCommissions
            };
        }

        return messageTrade != null;
    }

    bool ConvertSLTPToBracket(SlTpHolder slTpHolder, out BracketParam bracket)
    {

        // Quantity is truncated to int.
        bracket = new BracketParam
        {
            Quantity = (int)slTpHolder.Quantity
        };
        // Absolute SL/TP values are sent as prices. Any other measurement is treated as a tick
        // offset and truncated, so 4.7 becomes 4 ticks.
        if (slTpHolder.PriceMeasurement == PriceMeasurement.Absolute)
        {
            bracket.PriceMode = BracketParam.PriceModeEnum.Price;
            bracket.Price = slTpHolder.Price;
        }
        else
        {
            bracket.PriceMode = BracketParam.PriceModeEnum.Ticks;
            bracket.TicksOffset = (int)slTpHolder.Price;
        }

        return bracket != null;
    }

    bool ConvertBracketToSLTP(BracketInfoMsg bracket, out SlTpHolder? slTpHolder)
    {
        // Brackets are read back as tick offsets with a positive quantity, and stop losses are
        // reported as not trailing.
        slTpHolder = bracket.IsTarget
            ? SlTpHolder.CreateTP(bracket.Ticks, PriceMeasurement.Offset, Math.Abs(bracket.TotalQty))
            : SlTpHolder.CreateSL(bracket.Ticks, PriceMeasurement.Offset, isTrailing: false, Math.Abs(bracket.TotalQty));
        return slTpHolder != null;
    }

    void ApplyResponse(OrderInfoMsg orderInfoMsg, IEnumerable<BracketInfoMsg>? sltpMessages = null, bool processDeal = false)
    {
        // Applies one order report, plus its bracket reports, to the cached account. When
        // processDeal is true it also pushes the matching platform messages. Reports for unknown
        // accounts are dropped.
        if (!_accounts.TryGetValue(orderInfoMsg.AccNumber, out var acc))
            return;

        // Error and modify-error reports always show a refuse ticket. Processing continues only
        // when TryFinishCurrTransaction accepts this report.
        if (orderInfoMsg.OrderState is OrderInfoMsg.OrderStateEnum.ErrorModify or OrderInfoMsg.OrderStateEnum.Error)
        {
            PushMessage(MessageDealTicket.CreateRefuseDealTicket(orderInfoMsg.Reason));
            if (!acc.TryFinishCurrTransaction(orderInfoMsg))
            {
                return;
            }
        }

        // Historical-position snapshots are not applied to orders.
        if (orderInfoMsg.SnapType == OrderInfoMsg.SnapTypeEnum.HistPos)
        {
            return;
        }

        MessageOpenOrder? opened = null;
        MessageOrderHistory? history = null;
        // The account returns the cached order for this report, and that order is then updated
        // from the report itself.
        var order = acc.UpdateOrder(orderInfoMsg);
        order.UpdateOrder(orderInfoMsg);

        // Bracket reports update the parent order. Each failed bracket shows a refuse ticket, even
        // when processDeal is false.
        if (sltpMessages != null)
        {
            foreach (var sltpMsg in sltpMessages)
            {
                order.UpdateSLTPOrder(sltpMsg);
                if (sltpMsg.BracketState == BracketInfoMsg.BracketStateEnum.Error)
                {
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(sltpMsg.Reason));
                }
            }
        }


        // Without processDeal the cache is updated silently, as during Connect.
        if (!processDeal)
            return;

        switch (order.Status)
        {
            // An Opened update equal under AreMessageOpenOrdersSame to the last one pushed for
            // this sequence id is dropped entirely, account push included. A null entry, left by
            // an earlier fill, is logged and also stops processing.
            case OrderStatus.Opened:
                if (!TryCreateMessageOpenOrder(order, out opened)) return;
                if (oldParentOrders.ContainsKey(order.SeqServerId))
                {
                    if (oldParentOrders[order.SeqServerId] == null)
                    {
                        Core.Instance.Loggers.Log("CHTS push sntmsgWas null!");
                        return;
                    }
                    var old = oldParentOrders[order.SeqServerId];
                    if (old != null && AreMessageOpenOrdersSame(opened, old)) return;
                }
                oldParentOrders[order.SeqServerId] = opened;

                history = new MessageOrderHistory(opened);
                break;
            case OrderStatus.PartiallyFilled:
            // Fills set the dedup entry to null. A partial fill is pushed as an open order plus
            // history. A full fill pushes a close-order message and history, and removes the order
            // from the account.
            case OrderStatus.Filled:
                if (!TryCreateMessageOpenOrder(order, out var fOrder)) return;
                oldParentOrders[order.SeqServerId] = null;
                history = new MessageOrderHistory(fOrder);
                if (order.Status == OrderStatus.PartiallyFilled)
                    opened = fOrder;
                else
                {
                    PushMessage(new MessageCloseOrder()
                    {
                        OrderId = fOrder.OrderId,
                    });
                    acc.RemoveOrder(order);
                }
                break;
            case OrderStatus.Cancelled:
            case OrderStatus.Refused:
                // Cancelled and refused orders are removed from the account before their history
                // and close messages. Their oldParentOrders entry is left as it is.
                if (!TryCreateMessageOpenOrder(order, out var rOrder)) return;
                acc.RemoveOrder(order);
                history = new MessageOrderHistory(rOrder);
                PushMessage(new MessageCloseOrder()
                {
                    OrderId = rOrder.OrderId,
                });
                break;
        }

        // Any close message has already been sent above; the open order, history and account
        // messages follow in that order.
        if (opened != null)
            PushMessage(opened);

        if (history != null)
            PushMessage(history);

        if (TryGetMessageAccount(acc, out var messageAccount))
            PushMessage(messageAccount);
    }


    static bool AreMessageOpenOrdersSame(MessageOpenOrder mOrder1, MessageOpenOrder mOrder2)
    {
        // Compares the two messages field by field. A NaN in the first message's average price,
        // price or trigger price skips that field. Stop loss and take profit are compared only
        // when both messages have one, and only on quantity, plus trailing for the stop loss.
        if (mOrder1.AccountId != mOrder2.AccountId)
            return false;
        if ((!double.IsNaN(mOrder1.AverageFillPrice) && mOrder1.AverageFillPrice != mOrder2.AverageFillPrice))
            return false;
        if (mOrder1.Comment != mOrder2.Comment)
            return false;
        if (mOrder1.FilledQuantity != mOrder2.FilledQuantity)
            return false;
        if (mOrder1.GroupId != mOrder2.GroupId)
            return false;
        if (mOrder1.OrderId != mOrder2.OrderId)
            return false;
        if (mOrder1.OriginalStatus != mOrder2.OriginalStatus)
            return false;
        if (mOrder1.Status != mOrder2.Status)
            return false;
        if ((!double.IsNaN(mOrder1.Price) && mOrder1.Price != mOrder2.Price))
            return false;
        if ((!double.IsNaN(mOrder1.TriggerPrice) && mOrder1.TriggerPrice != mOrder2.TriggerPrice))
            return false;
        if (mOrder1.Side != mOrder2.Side)
            return false;
        if (mOrder1.TimeInForce != mOrder2.TimeInForce)
            return false;
        if (mOrder1.TotalQuantity != mOrder2.TotalQuantity)
            return false;
        if (mOrder1.StopLoss != null && mOrder2.StopLoss != null)
        {
            if (mOrder1.StopLoss.Quantity != mOrder2.StopLoss.Quantity)
                return false;
            if (mOrder1.StopLoss.IsTrailing != mOrder2.StopLoss.IsTrailing)
                return false;
        }
        if (mOrder1.TakeProfit != null && mOrder2.TakeProfit != null)
        {
            if (mOrder1.TakeProfit.Quantity != mOrder2.TakeProfit.Quantity)
                return false;
        }

        return true;
    }

    void ProcessConnectResponse(LoadSlpMsg msg, bool recalcAccounts)
    {
        // When order reports are present, each one is applied together with its brackets. A
        // message with only bracket reports updates brackets of already cached orders and pushes
        // each touched order, even when recalcAccounts is false.
        if (msg.OrderInfos != null)
        {
            foreach (var orderInfoMsg in msg.OrderInfos)
            {
                // Brackets are matched to the order by OrgServerId. A message without a bracket
                // list passes null, and ApplyResponse then skips bracket handling.
                var sltpMsgs = msg.BracketsInfos?.Where(x => x.ParentOrderId == orderInfoMsg.OrgServerId).ToArray();
                ApplyResponse(orderInfoMsg, sltpMsgs, recalcAccounts);
            }
        }
        else if (msg.BracketsInfos != null)
        {
            // Grouping by account and then by parent order means each order is rebuilt and pushed
            // once, however many brackets it has.
            var accsToBrownSLTPs = msg.BracketsInfos.GroupBy(x => x.AccNumber);
            foreach (var brackets in accsToBrownSLTPs)
            {
                if (_accounts.TryGetValue(brackets.Key, out var acc))
                {
                    var ordToBrownSLTPs = brackets.GroupBy(x => x.ParentOrderId);
                    foreach (var orderBrackets in ordToBrownSLTPs)
                    {
                        // Brackets whose parent order is not in the cache are ignored.
                        if (acc.TryGetOrder(orderBrackets.Key, out var order))
                        {
                            foreach (var sltpMsg in orderBrackets)
                            {
                                order.UpdateSLTPOrder(sltpMsg);
                                if (sltpMsg.BracketState == BracketInfoMsg.BracketStateEnum.Error)
                                {
                                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(sltpMsg.Reason));
                                }
                            }

                            if (TryCreateMessageOpenOrder(order, out var msgOrder))
                            {
                                PushMessage(msgOrder);
                            }
                        }
                    }
                }
            }
        }
    }

    static double DoubleOrZero(double? d)
    {
        if (d == null)
            return 0;

        return d.Value;
    }

    /// <summary>
    /// Weekly futures trade under a separate trading symbol id. The locally stored id is tried
    /// first, and the NORDETIA client lookup by Root is used only when it is missing.
    /// </summary>
    bool TryGetSymbolId(OrderRequestParameters parameters, out string symbolId)
    {
        symbolId = parameters.Symbol.Id;

        // Other symbols keep Symbol.Id. If neither lookup finds an id, the plain Symbol.Id is
        // kept, so false comes only from an empty id.
        if (parameters.Symbol.FutureContractType == FutureContractType.WeekFuture)
        {
            if (parameters.Symbol.TryGetTradingSymbolId(out var tradingSymbolId))
            {
                symbolId = tradingSymbolId;
            }
            else
            {
                var symbolInfo = _nordetiaClient.GetSymbol(parameters.Symbol.Root, parameters.CancellationToken);
                if (symbolInfo != null)
                {
                    symbolId = symbolInfo.Id;
                }
            }
        }

        return !string.IsNullOrEmpty(symbolId);
    }



    public override void SendCustomRequest(RequestParameters parameters)
    {
        // Handles three custom request kinds and passes others to the base class. There is no
        // result to return, so every failure is reported as a refuse deal ticket.
        if (parameters is CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnAccountRequest cancelAllRequestOnAccount)
        {
            if (!long.TryParse(cancelAllRequestOnAccount.AccountComplexIdentifier.AccountId, out var accountId))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(Resources.BanOnRequest));
                return;
            }

            // Cancels every open order on the account in one client call.
            if (!_client.CancelAllOrders(accountId, cancelAllRequestOnAccount.CancellationToken, out var error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
            }
        }
        else if (parameters is CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolAndAccountRequest cancelAllRequestOnSymbolAndAccount)
        {
            if (!long.TryParse(cancelAllRequestOnSymbolAndAccount.AccountComplexIdentifier.AccountId, out var accountId))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(Resources.BanOnRequest));
                return;
            }
            // The symbol is resolved to a contract so that the cancel covers only that contract on
            // the account.
            if (!_contractData.TryGetValueBySymbol(cancelAllRequestOnSymbolAndAccount.SymbolComplexIdentifier.SymbolId, out var contractInfo))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(Resources.SymbolWithSuchIdPassedIsNotAvaliableToTrade));
                return;
            }
            if (!_client.CancelAllOrders(accountId, contractInfo.ContractId, cancelAllRequestOnSymbolAndAccount.CancellationToken, out var error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
            }
        }
        else if (parameters is LinkOCORequestParameters ocoRequestParameters)
        {

            #region [=== DXIMPL-38 ===]

            // Linking needs at least two orders, and all of them must belong to one account.
            if (ocoRequestParameters.OrdersToLink.Count <= 1)
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(Resources.TooLittleOrdersForLink));
                return;
            }

            var accIds = ocoRequestParameters.OrdersToLink.Select(o => o.Account.Id).Distinct().ToArray();
            if (accIds.Length > 1)
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(Resources.CannotLinkOrdersFromDifferentAccounts));
                return;
            }
            var accId = accIds.FirstOrDefault();
            if (!long.TryParse(accId, out var account))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(Resources.InvalidAccountId + accId));
                return;
            }


            var orders = new List<long>();
            foreach (var order in ocoRequestParameters.OrdersToLink)
            {
                var ordId = order.Id;
                // Terminal order ids hold the account id, the separator and the server id.
                // Removing the account text leaves the server id. Replace removes every occurrence
                // of that text, not only the prefix.
                ordId = ordId.Replace(account + Resources.Separator, string.Empty);
                // An id that does not parse is reported on its own, and the link is still sent
                // with the ids that did parse.
                if (long.TryParse(ordId, out var id))
                {
                    orders.Add(id);
                }
                else
                {
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(Resources.UnexpectedOrderIdFormat + ordId));
                }
            }

            if (!_client.LinkOrders(account, orders.ToArray(), ocoRequestParameters.CancellationToken, out var error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
            }


            #endregion
        }
        else
            base.SendCustomRequest(parameters);
    }
}
