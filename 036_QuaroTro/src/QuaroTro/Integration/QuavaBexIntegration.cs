/*
 * Connects a QuavaBex service to the platform's crypto integration. Connect loads accounts, open
 * positions and open orders into three dictionaries keyed by id. OnConnected then subscribes
 * websocket channels whose handlers keep those dictionaries current and push platform messages.
 * Snapshot queries for accounts, balances, pending orders and positions are answered from the
 * dictionaries, while placing, changing and cancelling orders, history, trades and reports call
 * the service and turn its result or error string into a platform result. Connect must fill the
 * account dictionary before OnConnected subscribes per-account channels from it, and Disconnect
 * clears all three dictionaries.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using QuaroTro.API;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using Account = TradingPlatform.BusinessLayer.Account;
using ConnectionState = TradingPlatform.BusinessLayer.ConnectionState;
using Side = TradingPlatform.BusinessLayer.Side;
using QuaroTro.API.Extensions;
using QuavaBexTrade = QuaroTro.API.QuavaBexFillData;

namespace QuaroTro.Integration
{
	/// <summary>
	/// Besides the base crypto integration, it implements IPlatformDependentVendorIntegration so
	/// that the balance calculator it creates can be handed per-account balance and leverage
	/// lookups from the same caches.
	/// </summary>
	internal class QuavaBexIntegration : CryptoIntegration, IPlatformDependentVendorIntegration
	{
		/// <summary>
		/// Asset id for every account, balance, fee and report amount built here; no other currency
		/// is used for account-level values.
		/// </summary>
		private const string Vendor_USDCurrencyName = "USD";

		private readonly QuavaBexService _service;
		/// <summary>
		/// Accounts keyed by the string form of their numeric Id; channel handlers and the
		/// platform's lookups use the same string key, so every lookup calls Id.ToString() before
		/// reading.
		/// </summary>
		private readonly IDictionary<string, QuavaBexAccount> _accountsById;
		/// <summary>
		/// Open positions keyed by position id; SL/TP order messages search its values by symbol to
		/// find the position they belong to.
		/// </summary>
		private readonly IDictionary<string, QuavaBexOpenPosition> _positionsById;
		/// <summary>
		/// Cached open orders keyed by order id; ProcessStatuses adds live statuses and removes
		/// closed, rejected and canceled ones.
		/// </summary>
		private readonly IDictionary<string, QuavaBexOpenOrder> _ordersById;
		/// <summary>
		/// Id of the account whose ProfileType matched the cross-profile text during Connect; it
		/// stays null when none matched, and TryCreateSymbol then adds no leverage field to any
		/// symbol.
		/// </summary>
		private string _activeAccountId;

		public QuavaBexIntegration(QuavaBexService t)
			: base(t)
		{
			// The same service object is passed to the base class and kept here for the calls this
			// class makes itself.
			_service = t;
			_accountsById = new Dictionary<string, QuavaBexAccount>();
			_positionsById = new Dictionary<string, QuavaBexOpenPosition>();
			_ordersById = new Dictionary<string, QuavaBexOpenOrder>();
		}

		public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
		{
			// The base connection runs first; vendor data is only requested once it reports
			// Connected, otherwise its result is returned as is.
			ConnectionResult connectionResult = base.Connect(connectRequestParameters);
			if (connectionResult.State != ConnectionState.Connected)
			{
				return connectionResult;
			}
			var cancellationToken = connectRequestParameters.CancellationToken;
			// One request returns every account together with its open positions and open orders,
			// so the three caches are filled in a single pass.
			var vendorDataResponse = _service.GetVendorData(cancellationToken, out var errorMessage);
			// Cancellation is checked before the error string, so a cancelled request reports
			// Cancelled even if the service also set an error.
			if (cancellationToken.IsCancellationRequested)
			{
				return ConnectionResult.CreateCancelled(text.QuavaBexIntegration_Connect_Connection_canceled);
			}
			if (!string.IsNullOrEmpty(errorMessage))
			{
				return ConnectionResult.CreateFail(errorMessage);
			}
			var array = vendorDataResponse;
			// Accounts, positions and orders that share an id overwrite the earlier entry, so the
			// last one returned wins; if several accounts match the cross profile, the last one
			// also becomes the active account.
			foreach (var t in array)
			{
				if (t.ProfileType == text.QuavaBexIntegration_Connect_Cross)
				{
					_activeAccountId = t.Id.ToString();
				}
				_accountsById[t.Id.ToString()] = (QuavaBexAccount)t;
				if (t.HasOpenPositions)
				{
					foreach (var openPosition in t.OpenPositions)
					{
						_positionsById[openPosition.Id] = openPosition;
					}
				}
				if (t.HasOpenOrders)
				{
					foreach (var openOrder in t.OpenOrders)
					{
						_ordersById[openOrder.Id] = openOrder;
					}
				}
			}

			return ConnectionResult.CreateSuccess(text.QuavaBexIntegration_Connect_Connection_canceled);
		}

		public override void OnConnected(CancellationToken token)
		{
			if (_service != null)
			{
				// Each channel wraps the handler that will process its messages: account balances,
				// position updates, order updates and fills.
				_service.SubscribeToWebSocketChannel(new QuavaBexAccountsChannel(OnAccountBalanceUpdate));
				_service.SubscribeToWebSocketChannel(new QuavaBexPositionsChannel(SendMessageOnPositionUpdate));
				_service.SubscribeToWebSocketChannel(new QuavaBexOrdersChannel(SendMessageOnOpenOrderUpdate));
				_service.SubscribeToWebSocketChannel(new QuavaBexTradesChannel(SendTradeMessage));
				// Per-account data subscriptions use the ids loaded in Connect; with an empty
				// account cache no account channel is subscribed.
				foreach (var value in _accountsById.Values)
				{
					_service.SubscribeToAccountDataChannel(value.Id, token);
				}
			}
			// The base OnConnected runs only after every subscription has been requested.
			base.OnConnected(token);
		}

		public override void Disconnect()
		{
			// The caches are cleared before unsubscribing, so a late message that reaches a
			// handler finds no account or position and is mostly ignored.
			_accountsById.Clear();
			_positionsById.Clear();
			_ordersById.Clear();
			if (_service != null)
			{
				// Unsubscription builds new channel objects around the same handler delegates that
				// were passed in OnConnected.
				_service.UnsubscribeFromWebSocketChannel(new QuavaBexAccountsChannel(OnAccountBalanceUpdate));
				_service.UnsubscribeFromWebSocketChannel(new QuavaBexPositionsChannel(SendMessageOnPositionUpdate));
				_service.UnsubscribeFromWebSocketChannel(new QuavaBexOrdersChannel(SendMessageOnOpenOrderUpdate));
				_service.UnsubscribeFromWebSocketChannel(new QuavaBexTradesChannel(SendTradeMessage));
			}
			base.Disconnect();
		}

		public override IList<MessageRule> GetRules(CancellationToken token)
		{
			// Rules come from the base list; the nine rules below are appended after it.
			List<MessageRule> list = base.GetRules(token).ToList();
			// The base rule with the one-trading-account-per-profile name is removed first, so the
			// list ends up with only the value set below rather than two entries with that name.
			list.RemoveAll((MessageRule t) => t.Name == text.QuavaBexIntegration_GetRules_One_Trading_Account_Per_Profile);
			list.AddRange((IEnumerable<MessageRule>)new MessageRule[9]
			{
				new MessageRule
				{
					Name = text.QuavaBexIntegration_GetRules_One_Trading_Account_Per_Profile,
					Value = true
				},
				new MessageRule
				{
					Name = text.QuavaBexIntegration_GetRules_One_Account_Per_Session,
					Value = false
				},
				new MessageRule
				{
					Name = text.QuavaBexIntegration_GetRules_One_Dynamic_Account_Per_Login,
					Value = false
				},
				new MessageRule
				{
					Name = text.QuavaBexIntegration_GetRules_Create_Only_Trading_Account,
					Value = false
				},
				new MessageRule
				{
					Name = text.QuavaBexIntegration_GetRules_User_Must_Choose_Currency,
					Value = true
				},
				new MessageRule
				{
					Name = text.QuavaBexIntegration_GetRules_User_Can_Select_Leverage,
					Value = false
				},
				new MessageRule
				{
					Name = text.QuavaBexIntegration_GetRules_Create_Account_For_Every_Asset,
					Value = false
				},
				new MessageRule
				{
					Name = text.QuavaBexIntegration_GetRules_Balance_Combined_USD,
					Value = true
				},
				new MessageRule
				{
					Name = text.QuavaBexIntegration_GetRules_Balance_Combined_USDT,
					Value = true
				}
			});
			return list;
		}

		/// <summary>
		/// Built only from the account cache, without a service call; the token is not used.
		/// </summary>
		public override IList<MessageAccount> GetAccounts(CancellationToken token)
		{
			List<MessageAccount> list = new List<MessageAccount>();
			foreach (var value in _accountsById.Values)
			{
				if (TryGetMessageAccount(value, out var mess))
				{
					list.Add(mess);
				}
			}
			return list;
		}

		/// <summary>
		/// Each cached account yields one USD balance record; the token is not used.
		/// </summary>
		public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
		{
			List<MessageCryptoAssetBalances> list = new List<MessageCryptoAssetBalances>();
			foreach (var value in _accountsById.Values)
			{
				if (TryGetMessageCryptoAssetBalances(value, out var item))
				{
					list.Add(item);
				}
			}
			return list;
		}

		/// <summary>
		/// Answered from the order cache kept by Connect and ProcessStatuses, without a service
		/// call.
		/// </summary>
		public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
		{
			List<MessageOpenOrder> list = new List<MessageOpenOrder>();
			foreach (var value in _ordersById.Values)
			{
				if (TryGetOpenOrderMessage(value, out var mess))
				{
					list.Add(mess);
				}
			}
			return list;
		}

		/// <summary>
		/// Answered from the position cache kept by Connect and SendMessageOnPositionUpdate.
		/// </summary>
		public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
		{
			List<MessageOpenPosition> list = new List<MessageOpenPosition>();
			foreach (var value in _positionsById.Values)
			{
				if (TryGetOpenPosition(value, out var mess))
				{
					list.Add(mess);
				}
			}
			return list;
		}

		public override PnL CalculatePnL(PnLRequestParameters parameters)
		{
			// Symbols without a quoting currency fall back to the base calculation, since the
			// result needs that currency as its asset.
			if (parameters.Symbol?.QuotingCurrency == null)
			{
				return base.CalculatePnL(parameters);
			}
			double closePrice;
			// The cached position's FairPrice, when present, replaces the close price the platform
			// supplied.
			if (parameters.PositionId != null && _positionsById.TryGetValue(parameters.PositionId, out var value) && value.FairPrice.HasValue)
			{
				closePrice = value.FairPrice.Value;
			}
			else
			{
				closePrice = parameters.ClosePrice;
			}
			// Gross PnL is quantity times price move, negated for sells. Example: quantity 2, open
			// 100, close 110 gives 2 × 10 × 1 = 20 for a buy and −20 for a sell.
			return new PnL
			{
				GrossPnL = new PnLItem
				{
					Value = parameters.Quantity * (closePrice - parameters.OpenPrice) * ((parameters.Side == Side.Buy) ? 1 : (-1)),
					AssetID = parameters.Symbol.QuotingCurrency.Id
				}
			};
		}

		public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
		{
			// Plain orders go through the same builder as position closes, keeping the caller's
			// request id.
			return PlaceOrderInternal(parameters, parameters.RequestId);
		}

		public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
		{
			// The symbol must be a known market and the order must be in the order cache; either
			// miss returns an error before anything is sent.
			if (!markets.TryGetValue(parameters.Symbol.Id, out var value))
			{
				return TradingOperationResult.CreateError(parameters.RequestId, text.QuavaBexIntegration_ModifyOrder_Symbol_not_exist + parameters.Symbol.Id);
			}
			if (!_ordersById.TryGetValue(parameters.OrderId, out var value2))
			{
				return TradingOperationResult.CreateError(parameters.RequestId, text.QuavaBexIntegration_ModifyOrder_Order_not_exist + parameters.OrderId);
			}

			// This default error is returned when the service gives neither an order nor an error
			// message.
			var tradingOperationResult = TradingOperationResult.CreateError(parameters.RequestId, text.QuavaBexIntegration_ModifyOrder_Operation_not_supported);
			var modifyOrderRequestInfo = new ModifyOrderRequestInfo(value, parameters.OrderId);
			bool flag = parameters.TakeProfit != null;
			bool flag2 = parameters.StopLoss != null;
			QuavaBexOpenOrder quavaBexOpenOrder;
			// A request with a PositionId is treated as an order tied to a position (SL/TP) and
			// its size is sent as a share of the position, not as an absolute quantity.
			if (parameters.PositionId != null)
			{
				if (!_positionsById.TryGetValue(parameters.PositionId, out var value3))
				{
					return TradingOperationResult.CreateError(parameters.RequestId, text.QuavaBexIntegration_ModifyOrder_Position_not_exist + parameters.PositionId);
				}
				// A zero quantity or a position with no size is rejected, since the share below
				// divides by the size.
				if (parameters.Quantity == 0.0)
				{
					return TradingOperationResult.CreateError(parameters.RequestId, text.QuavaBexIntegration_ModifyOrder_ClosingOrderWrongQuantity + parameters.Quantity);
				}
				if (!value3.Size.HasValue)
				{
					return TradingOperationResult.CreateError(parameters.RequestId, text.QuavaBex_ClosingOrderNoPositionSizeWarning + value3.Size);
				}
				// Stop-loss types take their new trigger from TriggerPrice; every other type moves
				// its trigger to the request's Price.
				if (parameters.OrderTypeId == text.OrderType_StopLoss || parameters.OrderTypeId == text.OrderType_StopLossLimit)
				{
					if (!parameters.TriggerPrice.IsNanOrDefault())
					{
						modifyOrderRequestInfo.TriggerPrice = parameters.TriggerPrice;
					}
				}
				else if (!parameters.Price.IsNanOrDefault())
				{
					modifyOrderRequestInfo.TriggerPrice = parameters.Price;
				}
				// Share of the position rounded to two decimals. Example: quantity 0.5 on a
				// position of size 2 gives 0.25; TryGetOpenOrderMessage later shows 2 × 0.25 =
				// 0.5.
				modifyOrderRequestInfo.SizePercent = Math.Round(parameters.Quantity / value3.Size.Value, 2);
			}
			else
			{
				// Orders that are not tied to a position cannot carry SL or TP in a modify
				// request.
				if (flag2 || flag)
				{
					tradingOperationResult = TradingOperationResult.CreateError(parameters.RequestId, text.QuavaBexIntegration_NotSupportsWithSLTP);
					return tradingOperationResult;
				}
				// Only fields that are neither NaN nor default are copied, so a zero or NaN value
				// leaves that field unchanged on the server.
				if (!parameters.Price.IsNanOrDefault())
				{
					modifyOrderRequestInfo.Price = parameters.Price;
				}
				if (!parameters.TriggerPrice.IsNanOrDefault())
				{
					modifyOrderRequestInfo.TriggerPrice = parameters.TriggerPrice;
				}
				if (!parameters.Quantity.IsNanOrDefault())
				{
					modifyOrderRequestInfo.Size = parameters.Quantity;
				}
			}
			// A returned order means success under that order's id; otherwise a non-empty error
			// string replaces the default error.
			quavaBexOpenOrder = _service.ModifyOrder(modifyOrderRequestInfo, parameters.CancellationToken, out var errorMessage);
			if (quavaBexOpenOrder != null)
			{
				tradingOperationResult = TradingOperationResult.CreateSuccess(parameters.RequestId, quavaBexOpenOrder.Id);
			}
			else if (!string.IsNullOrEmpty(errorMessage))
			{
				tradingOperationResult = TradingOperationResult.CreateError(parameters.RequestId, errorMessage);
			}
			return tradingOperationResult;
		}

		public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
		{
			// Only the symbol is checked against the markets; the order id goes to the service
			// without a cache lookup.
			if (!markets.TryGetValue(parameters.Order.Symbol.Id, out var value))
			{
				return TradingOperationResult.CreateError(parameters.RequestId, text.QuavaBexIntegration_CancelOrder_Symbol_not_exist + parameters.Order.Symbol.Id);
			}

			// Returned when the service gives neither an order nor an error message.
			var tradingOperationResult = TradingOperationResult.CreateError(parameters.RequestId, text.QuavaBexIntegration_CancelOrder_Operation_not_supported);
			var cancelOrderRequestInfo = new CancelOrderRequestInfo(value, parameters.OrderId);
			QuavaBexOpenOrder quavaBexOpenOrder = _service.CancelOrder(cancelOrderRequestInfo, parameters.CancellationToken, out var errorMessage);
			if (quavaBexOpenOrder != null)
			{
				tradingOperationResult = TradingOperationResult.CreateSuccess(parameters.RequestId, quavaBexOpenOrder.Id);
			}
			else if (!string.IsNullOrEmpty(errorMessage))
			{
				tradingOperationResult = TradingOperationResult.CreateError(parameters.RequestId, errorMessage);
			}
			return tradingOperationResult;
		}

		public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
		{
			// A close becomes a new order on the opposite side for CloseQuantity, with the Close
			// type and fill-or-kill, which PlaceOrderInternal turns into a market order.
			PlaceOrderRequestParameters parameters2 = new PlaceOrderRequestParameters
			{
				AccountId = parameters.Position.Account.Id,
				SymbolId = parameters.Position.Symbol.Id,
				Side = ((parameters.Position.Side == Side.Buy) ? Side.Sell : Side.Buy),
				Quantity = parameters.CloseQuantity,
				OrderTypeId = text.QuavaBexIntegration_OrderType_Close,
				TimeInForce = TimeInForce.FOK,
				SendingSource = parameters.SendingSource
			};
			// The close request's own RequestId is passed, since the order parameters built above
			// carry none.
			return PlaceOrderInternal(parameters2, parameters.RequestId);
		}

		private TradingOperationResult PlaceOrderInternal(PlaceOrderRequestParameters parameters, long requestId)
		{
			if (!markets.TryGetValue(parameters.SymbolId, out var market))
			{
				return TradingOperationResult.CreateError(requestId, text.QuavaBexIntegration_PlaceOrderInternal_Symbol_not_exist + parameters.SymbolId);
			}

			// Default result when a request is built but the service returns no order and no error
			// text.
			TradingOperationResult result = TradingOperationResult.CreateError(requestId, text.QuavaBexIntegration_NotSupportedOrderCombination);
			// Orders that carry SL or TP are refused before any request is built.
			if (parameters.StopLoss != null || parameters.TakeProfit != null)
			{
				result = TradingOperationResult.CreateError(parameters.RequestId, text.QuavaBexIntegration_NotSupportsWithSLTP);
				return result;
			}
			QuavaBexPlaceOrderRequestInfo requestInfoForNewOrder = null;
			IList<SettingItem> additionalParameters = parameters.AdditionalParameters;
			// Post-only comes from the visible additional parameter and defaults to false; only
			// plain limit, stop-market and stop-limit orders pass it on to the time-in-force
			// conversion.
			if (!additionalParameters.TryGetVisibleValue<bool>(text.QuavaBexIntegration_PlaceOrder_PostOnly, out var value))
			{
				value = false;
			}
			string orderTypeId = parameters.OrderTypeId;
			// Close orders become market orders; this type is only set by ClosePosition.
			if (orderTypeId == text.QuavaBexIntegration_OrderType_Close)
			{
				requestInfoForNewOrder = QuavaBexPlaceOrderRequestInfo.CreateMarket(market, parameters.Quantity, QuavaBexConverters.ToQuavaBexSide(parameters.Side), QuavaBexConverters.ToQuavaBexTimeInForce(parameters.TimeInForce, false));
			}
			else if (orderTypeId == text.OrderType_Limit || orderTypeId == text.OrderType_TakeProfit || orderTypeId == text.OrderType_TakeProfitLimit)
			{
				// With a PositionId, limit and take-profit types become a position take-profit
				// with a fixed size of 1.0; it is sent as limit only for TakeProfitLimit, and as
				// market for Limit and TakeProfit.
				if (parameters.PositionId != null)
				{
					bool isMarket = parameters.OrderTypeId != text.OrderType_TakeProfitLimit;
					requestInfoForNewOrder = QuavaBexPlaceOrderRequestInfo.CreateTakeProfit(market, 1.0, parameters.Price, QuavaBexConverters.ToQuavaBexSide(parameters.Side), QuavaBexConverters.ToQuavaBexTimeInForce(parameters.TimeInForce, false), !isMarket);
				}
				else
				{
					requestInfoForNewOrder = QuavaBexPlaceOrderRequestInfo.CreateLimit(market, parameters.Quantity, parameters.Price, QuavaBexConverters.ToQuavaBexSide(parameters.Side), QuavaBexConverters.ToQuavaBexTimeInForce(parameters.TimeInForce, value));
				}
			}
			else if (orderTypeId == text.OrderType_Stop || orderTypeId == text.OrderType_StopLoss || orderTypeId == text.OrderType_StopLossLimit)
			{
				// The same split for stops: tied to a position it becomes a stop-loss, sent as
				// limit only for StopLossLimit; otherwise a stop-market order for the given
				// quantity.
				if (parameters.PositionId != null)
				{
					bool isMarket = parameters.OrderTypeId != text.OrderType_StopLossLimit;
					requestInfoForNewOrder = QuavaBexPlaceOrderRequestInfo.CreateStopLoss(market, 1.0, parameters.TriggerPrice, QuavaBexConverters.ToQuavaBexSide(parameters.Side), QuavaBexConverters.ToQuavaBexTimeInForce(parameters.TimeInForce, false), !isMarket);
				}
				else
				{
					requestInfoForNewOrder = QuavaBexPlaceOrderRequestInfo.CreateStopMarket(market, parameters.Quantity, parameters.TriggerPrice, QuavaBexConverters.ToQuavaBexSide(parameters.Side), QuavaBexConverters.ToQuavaBexTimeInForce(parameters.TimeInForce, value));
				}
			}
			else if (orderTypeId == text.OrderType_StopLimit)
			{
				// Stop-limit orders need both the trigger price and the limit price.
				requestInfoForNewOrder = QuavaBexPlaceOrderRequestInfo.CreateStopLimit(market, parameters.Quantity, parameters.TriggerPrice, parameters.Price, QuavaBexConverters.ToQuavaBexSide(parameters.Side), QuavaBexConverters.ToQuavaBexTimeInForce(parameters.TimeInForce, value));
			}
			else
			{
				// Unknown order types leave the request null, so this error is returned without
				// calling the service.
				result = TradingOperationResult.CreateError(requestId, text.QuavaBexIntegration_OperationNotSupported);
			}
			if (requestInfoForNewOrder != null)
			{
				// A visible Comment additional parameter overrides the order's own Comment; a
				// non-empty result is sent as ClientOrderId, which order and trade messages read
				// back as their comment.
				string comment = (additionalParameters.TryGetVisibleValue<string>(text.QuavaBexIntegration_PlaceOrder_Comment, out var value3) ? value3 : parameters.Comment);
				if (!string.IsNullOrEmpty(comment))
				{
					requestInfoForNewOrder.ClientOrderId = comment;
				}
				QuavaBexOpenOrder quavaBexOpenOrder = _service.PlaceOrder(requestInfoForNewOrder, parameters.CancellationToken, out var errorMessage);
				if (quavaBexOpenOrder != null)
				{
					result = TradingOperationResult.CreateSuccess(requestId, quavaBexOpenOrder.Id);
				}
				else if (!string.IsNullOrEmpty(errorMessage))
				{
					result = TradingOperationResult.CreateError(requestId, errorMessage);
				}
			}
			return result;
		}

		public override TradesHistoryMetadata GetTradesMetadata()
		{
			// Fills can be kept locally, reloaded from the server and loaded for one symbol at a
			// time.
			return new TradesHistoryMetadata
			{
				AllowLocalStorage = true,
				AllowReloadFromServer = true,
				AllowSingleSymbolLoading = true
			};
		}

		public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
		{
			CancellationToken cancellationToken = parameters.CancellationToken;
			List<MessageTrade> list = new List<MessageTrade>();
			List<QuavaBexTrade> list2 = new List<QuavaBexTrade>();
			string errorMessage = null;
			parameters.Progress?.Report(0f);
			// With symbol ids given, fills are fetched market by market and unknown ids are
			// skipped; without them one request covers all markets.
			if (parameters.SymbolIds != null)
			{
				for (int i = 0; i < parameters.SymbolIds.Length; i++)
				{
					string id = parameters.SymbolIds[i];
					if (markets.TryGetValue(id, out var value))
					{
						// errorMessage is overwritten on each call, so only the last market's
						// error is checked after the loop.
						list2.AddRange(_service.GetTrades(value, parameters.From, parameters.To, cancellationToken, out errorMessage, delegate(float t)
						{
							// Each symbol takes an equal slice of the progress range using integer
							// division. Example: with 3 symbols, 100 / 3 = 33, so symbol 1 at its
							// own 50% reports 33 × 1 + 50 / 3 ≈ 49.7.
							parameters.Progress?.Report(100 / parameters.SymbolIds.Length * i + t / parameters.SymbolIds.Length);
						}));
					}
				}
			}
			else
			{
				list2.AddRange(_service.GetTrades(parameters.From, parameters.To, cancellationToken, out errorMessage, delegate(float t)
				{
					parameters.Progress?.Report(t);
				}));
			}
			// Progress is set to 100 before the checks, so it completes even when the result is
			// dropped.
			parameters.Progress?.Report(100f);
			// On cancellation or a service error the list is returned empty; an error is also
			// shown to the user as a refuse ticket.
			if (cancellationToken.IsCancellationRequested)
			{
				return list;
			}
			if (!string.IsNullOrEmpty(errorMessage))
			{
				PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
				return list;
			}
			foreach (QuavaBexTrade item in list2)
			{
				if (TryGetMessageTrade(item, out var mess))
				{
					list.Add(mess);
				}
			}
			return list;
		}
		public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
		{
			CancellationToken cancellationToken = parameters.CancellationToken;
			List<MessageOrderHistory> list = new List<MessageOrderHistory>();
			parameters.Progress?.Report(0f);
			// The service reports its own progress in steps, which are passed through unchanged.
			var array = _service.GetOrdersHistory(parameters.From, parameters.To, cancellationToken, out var errorMessage, delegate(float step)
			{
				parameters.Progress?.Report(step);
			});
			parameters.Progress?.Report(100f);
			// Cancellation returns an empty history; a service error returns empty as well, after
			// showing the error as a refuse ticket.
			if (cancellationToken.IsCancellationRequested)
			{
				return list;
			}
			if (!string.IsNullOrEmpty(errorMessage))
			{
				PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
				return list;
			}
			QuavaBexOpenOrder[] array2 = array;
			// Each returned order is turned into an open-order message first and then wrapped as a
			// history entry.
			foreach (var order in array2)
			{
				if (TryGetOpenOrderMessage(order, out var mess))
				{
					list.Add(new MessageOrderHistory(mess));
				}
			}
			return list;
		}

		private void SendMessageOnPositionUpdate(QuavaBexOpenPosition message)
		{
			// Open updates either add a new position or update the cached one; close updates only
			// matter for positions already in the cache.
			if (message.IsOpened)
			{
				if (!_positionsById.TryGetValue(message.Id, out var quavaBexOpenPosition))
				{
					// A position not yet cached is stored as received and pushed once.
					_positionsById[message.Id] = message;
					if (TryGetOpenPosition(message, out var mess))
					{
						PushMessage(mess);
					}
				}
				else if (quavaBexOpenPosition.State(message, out var wasPositionPartialyClosed))
				{
					// A side change (the old position closed, one on the other side opened) is sent
					// as a close of the old position before the updated one is pushed again.
					if (wasPositionPartialyClosed)
					{
						PushMessage(new MessageClosePosition
						{
							PositionId = message.Id
						});
					}
					// The cached instance is pushed, not the incoming message.
					if (TryGetOpenPosition(quavaBexOpenPosition, out var mess2))
					{
						PushMessage(mess2);
					}
					// SL/TP orders on the same symbol are pushed again, since their PositionId and
					// TotalQuantity come from the position's current size.
					if (_ordersById.Count > 0)
					{
						foreach (QuavaBexOpenOrder item in from t in _ordersById.Values
							where t.SymbolId == message.SymbolId && (t.IsStopLoss || t.IsTakeProfit)
							select t)
						{
							if (TryGetOpenOrderMessage(item, out var mess))
							{
								PushMessage(mess);
							}
						}
					}
				}
			}
			else if (_positionsById.ContainsKey(message.Id))
			{
				// The close is pushed before the position leaves the cache.
				PushMessage(new MessageClosePosition
				{
					PositionId = message.Id
				});
				_positionsById.Remove(message.Id);
			}
		}

		private void SendMessageOnOpenOrderUpdate(QuavaBexOpenOrder message)
		{
			// A market order that arrives already Closed is first run through as Placed, so the
			// platform gets the order as opened before the Closed pass removes it and sends the
			// close. The status is put back afterwards.
			if (message.Status.GetValueOrDefault() == QuavaBexOrderStatus.Closed && message.OrderType.GetValueOrDefault() == QuavaBexOrderType.Market)
			{
				message.Status = QuavaBexOrderStatus.Placed;
				ProcessStatuses(message);
				message.Status = QuavaBexOrderStatus.Closed;
			}
			ProcessStatuses(message);
			// For stop orders on a symbol with no cached position, the owning account is pushed
			// again so its open-order count is refreshed.
			if (message.OrderType.GetValueOrDefault() == QuavaBexOrderType.StopMarket || message.OrderType.GetValueOrDefault() == QuavaBexOrderType.StopLimit)
			{
				QuavaBexOpenPosition quavaBexOpenPosition = _positionsById.Values.FirstOrDefault((QuavaBexOpenPosition t) => t.SymbolId == message.SymbolId);
				if (quavaBexOpenPosition == null && _accountsById.TryGetValue(message.AccountId.ToString(), out var value) && TryGetMessageAccount(value, out var mess))
				{
					PushMessage(mess);
				}
			}
		}

		private void OnAccountBalanceUpdate(QuavaBexAccount account)
		{
			// Updates for accounts not loaded in Connect are ignored.
			if (!_accountsById.TryGetValue(account.Id.ToString(), out var value))
			{
				return;
			}
			// When UpdateOnMessage reports a change to the cached account, the balances message is
			// rebuilt from the cached object.
			if (value.UpdateOnMessage(account) && TryGetMessageCryptoAssetBalances(value, out var mess))
			{
				PushMessage(mess);
			}
			// Each key of the balance difference is looked up as a market id; for known markets
			// the symbol is pushed again and the user gets a deposit notice with that key and
			// amount.
			if (value.GetBalanceDifference(account, out var balanceIncrements))
			{
				foreach (KeyValuePair<string, double> item in balanceIncrements)
				{
					if (markets.TryGetValue(item.Key, out var value2) && TryCreateSymbol(value2, out var mess2))
					{
						PushMessage(mess2);
						PushMessage(MessageDealTicket.CreateInfoDealTicket(loc._(text.AccountDeposit_NotifyUserAboutAccountDeposit_Deposit, null, text.QuavaBexYAcTIntegration_Archived), string.Format(loc._(text.QuavaBexIntegration_OnAccountBalanceUpdate_Your_account_balance_by_symbol_id__0__increased_on__1_, null, text.QuavaBexYAcTIntegration_Archived), item.Key, item.Value)));
					}
				}
			}
			// A leverage change pushes the account again, since the account message carries the
			// leverage field.
			if (value.UpdateLeverageOnMessage(account) && TryGetMessageAccount(value, out var mess3))
			{
				PushMessage(mess3);
			}
		}

		private void SendTradeMessage(QuavaBexTrade rabbitTrade)
		{
			// Fills from the trades channel are converted and pushed one at a time.
			if (TryGetMessageTrade(rabbitTrade, out var mess))
			{
				PushMessage(mess);
			}
		}

		private void ProcessStatuses(QuavaBexOpenOrder message)
		{
			MessageOpenOrder messageOpenOrder = null;
			MessageOrderHistory messageOrderHistory = null;
			// Live statuses store or refresh the order and push it with a history entry; final
			// statuses push any reason, a history entry and a close. Any other status, or a null
			// one, pushes nothing.
			switch (message.Status)
			{
			case QuavaBexOrderStatus.Processing:
			case QuavaBexOrderStatus.Open:
			case QuavaBexOrderStatus.Placed:
			case QuavaBexOrderStatus.Canceling:
			case QuavaBexOrderStatus.Amending:
				if (!TryGetOpenOrderMessage(message, out messageOpenOrder))
				{
					return;
				}
				// The cache is keyed by the message's OrderId, which is the vendor order id.
				_ordersById[messageOpenOrder.OrderId] = message;
				messageOrderHistory = new MessageOrderHistory(messageOpenOrder);
				break;
			case QuavaBexOrderStatus.Closed:
			case QuavaBexOrderStatus.Rejected:
			case QuavaBexOrderStatus.Canceled:
				{
					// A non-empty reason on a finished order is shown as a refuse ticket, even for
					// a plain close.
					if (!string.IsNullOrEmpty(message.Reason))
					{
						PushMessage(MessageDealTicket.CreateRefuseDealTicket(message.Reason));
					}
					if (!TryGetOpenOrderMessage(message, out var closedOrder))
					{
						return;
					}
					messageOrderHistory = new MessageOrderHistory(closedOrder);
					// The order leaves the cache before its close is pushed.
					_ordersById.Remove(closedOrder.OrderId);
					PushMessage(new MessageCloseOrder
					{
						OrderId = closedOrder.OrderId
					});
					break;
				}
			}
			// Open message first, then history, so the order exists on the platform before its
			// history entry.
			if (messageOpenOrder != null)
			{
				PushMessage(messageOpenOrder);
			}
			if (messageOrderHistory != null)
			{
				PushMessage(messageOrderHistory);
			}
		}

		private void OnSettingItemValueChanged(SettingItem s)
		{
			try
			{
				// The setting's Text carries the market id set in TryCreateSymbol; edits with no
				// text, a non-double value or an unknown market are ignored.
				if (string.IsNullOrEmpty(s.Text) || !(s.Value is double num) || !markets.TryGetValue(s.Text, out var value))
				{
					return;
				}
				using CancellationTokenSource cancellationTokenSource = new CancellationTokenSource(TimeSpan.FromSeconds(10.0));
				_service.ChangeInitialLeverage(value, num, cancellationTokenSource.Token, out var errorMessage);
				if (!string.IsNullOrEmpty(errorMessage))
				{
					PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
					return;
				}
			}
			catch (Exception e)
			{
				// Exceptions are logged under the connection's name and not rethrown into the
				// setting's change callback.
				Core.Instance.Loggers.Log(e, text.QuavaBexIntegration_Error_happened_during_initial_leverage_change, LoggingLevel.System, _service.ConnectionName);
			}
		}

		private bool TryGetMessageAccount(QuavaBexAccount quavaBexAccount, out MessageCryptoAccount mess)
		{
			// Inside this method the local text hides the text resource class, so only QuaroTro
			// and loc keys are used below.
			string text = quavaBexAccount.Id.ToString();
			// Account id and name are both the numeric id as a string; missing optional values
			// become NaN in the extra info, and Balance becomes 0.
			mess = new MessageCryptoAccount
			{
				AccountId = text,
				AccountName = text,
				AssetId = Vendor_USDCurrencyName,
				Balance = quavaBexAccount.Balance.GetValueOrDefault(),
				NettingType = NettingType.OnePositionPerSymbol,
				AccountAdditionalInfo = new List<AdditionalInfoItem>
				{
					new AdditionalInfoItem
					{
						// Items are grouped into risk, margin and performance groups, each ordered
						// by its own SortIndex starting at 10.
						Id = QuaroTro.Vendor_Health,
						DataType = ComparingType.Double,
						FormatingType = AdditionalInfoItemFormatingType.None,
						GroupInfo = QuaroTro.Vendor_Risk,
						NameKey = loc.key(QuaroTro.Vendor_Health),
						SortIndex = 10,
						Value = quavaBexAccount.Health.GetValueOrDefault(double.NaN),
						Hidden = false
					},
					new AdditionalInfoItem
					{
						Id = QuaroTro.Vendor_ProfileType,
						GroupInfo = QuaroTro.Vendor_Risk,
						NameKey = loc.key(QuaroTro.Vendor_ProfileTypeName),
						SortIndex = 20,
						Value = quavaBexAccount.ProfileType,
						Hidden = false
					},
					new AdditionalInfoItem
					{
						Id = QuaroTro.Vendor_Status,
						GroupInfo = QuaroTro.Vendor_Risk,
						NameKey = loc.key(QuaroTro.Vendor_Status),
						SortIndex = 30,
						Value = quavaBexAccount.Status,
						Hidden = false
					},
					new AdditionalInfoItem
					{
						Id = QuaroTro.Vendor_AccountLeverage,
						DataType = ComparingType.Double,
						GroupInfo = QuaroTro.Vendor_Risk,
						NameKey = loc.key(QuaroTro.Vendor_AccountLeverage),
						SortIndex = 40,
						Value = quavaBexAccount.AccountLeverage.GetValueOrDefault(double.NaN),
						Hidden = false
					},
					new AdditionalInfoItem
					{
						Id = QuaroTro.Vendor_AccountMargin,
						DataType = ComparingType.Double,
						FormatingType = AdditionalInfoItemFormatingType.AssetBalance,
						GroupInfo = QuaroTro.Vendor_Margin,
						NameKey = loc.key(QuaroTro.Vendor_AccountMargin),
						SortIndex = 10,
						Value = quavaBexAccount.AccountMargin.GetValueOrDefault(double.NaN),
						Hidden = false
					},
					new AdditionalInfoItem
					{
						Id = QuaroTro.Vendor_TotalNotional,
						DataType = ComparingType.Double,
						FormatingType = AdditionalInfoItemFormatingType.AssetBalance,
						GroupInfo = QuaroTro.Vendor_Margin,
						NameKey = loc.key(QuaroTro.Vendor_TotalNotional),
						SortIndex = 20,
						Value = quavaBexAccount.TotalNotional.GetValueOrDefault(double.NaN),
						Hidden = false
					},
					new AdditionalInfoItem
					{
						Id = QuaroTro.Vendor_TotalOrderMargin,
						DataType = ComparingType.Double,
						FormatingType = AdditionalInfoItemFormatingType.AssetBalance,
						GroupInfo = QuaroTro.Vendor_Margin,
						NameKey = loc.key(QuaroTro.Vendor_TotalOrderMargin),
						SortIndex = 30,
						Value = quavaBexAccount.TotalOrderMargin.GetValueOrDefault(double.NaN),
						Hidden = false
					},
					new AdditionalInfoItem
					{
						Id = QuaroTro.Vendor_TotalPositionMargin,
						DataType = ComparingType.Double,
						FormatingType = AdditionalInfoItemFormatingType.AssetBalance,
						GroupInfo = QuaroTro.Vendor_Margin,
						NameKey = loc.key(QuaroTro.Vendor_TotalPositionMargin),
						SortIndex = 40,
						Value = quavaBexAccount.TotalPositionMargin.GetValueOrDefault(double.NaN),
						Hidden = false
					},
					new AdditionalInfoItem
					{
						Id = QuaroTro.Vendor_CurrentTotalVolume,
						DataType = ComparingType.Double,
						FormatingType = AdditionalInfoItemFormatingType.None,
						GroupInfo = QuaroTro.Vendor_Performance,
						NameKey = loc.key(QuaroTro.Vendor_CurrentTotalVolume),
						SortIndex = 10,
						Value = quavaBexAccount.CumTradingVolume.GetValueOrDefault(double.NaN),
						Hidden = false
					},
					new AdditionalInfoItem
					{
						Id = QuaroTro.Vendor_CurrentUnrealizedPnl,
						DataType = ComparingType.Double,
						FormatingType = AdditionalInfoItemFormatingType.AssetBalance,
						GroupInfo = QuaroTro.Vendor_Performance,
						NameKey = loc.key(QuaroTro.Vendor_CurrentUnrealizedPnl),
						SortIndex = 20,
						Value = quavaBexAccount.CumUnrealizedPnl.GetValueOrDefault(double.NaN),
						Hidden = false
					},
					new AdditionalInfoItem
					{
						Id = QuaroTro.Vendor_OpenOrdersCount,
						DataType = ComparingType.Integer,
						FormatingType = AdditionalInfoItemFormatingType.None,
						GroupInfo = QuaroTro.Vendor_Performance,
						NameKey = loc.key(QuaroTro.Vendor_OpenOrdersCount),
						SortIndex = 30,
						Value = _ordersById.Count,
						Hidden = false
					},
					new AdditionalInfoItem
					{
						Id = QuaroTro.Vendor_OpenPositionsCount,
						DataType = ComparingType.Integer,
						FormatingType = AdditionalInfoItemFormatingType.None,
						GroupInfo = QuaroTro.Vendor_Performance,
						NameKey = loc.key(QuaroTro.Vendor_OpenPositionsCount),
						SortIndex = 40,
						Value = _positionsById.Count,
						Hidden = false
					}
				}
			};
			// mess is always newly built here, so this returns true; callers keep their false
			// branches.
			return mess != null;
		}

		private bool TryGetMessageCryptoAssetBalances(QuavaBexAccount quavaBexAccount, out MessageCryptoAssetBalances mess)
		{
			// Missing values become 0, and TotalInUSD repeats the balance because the account is
			// held in USD.
			mess = new MessageCryptoAssetBalances
			{
				AccountId = quavaBexAccount.Id.ToString(),
				AssetId = Vendor_USDCurrencyName,
				TotalBalance = quavaBexAccount.Balance.GetValueOrDefault(),
				AvailableBalance = quavaBexAccount.WithdrawableBalance.GetValueOrDefault(),
				Equity = quavaBexAccount.AccountEquity.GetValueOrDefault(),
				TotalInUSD = quavaBexAccount.Balance.GetValueOrDefault()
			};
			// Reserved is what cannot be withdrawn. Example: total 1000 and withdrawable 750 give
			// 250.
			mess.ReservedBalance = mess.TotalBalance - mess.AvailableBalance;
			return mess != null;
		}

		private bool TryGetOpenOrderMessage(QuavaBexOpenOrder rabbitTrade, out MessageOpenOrder mess)
		{
			// Side, Status, OrderType and TimeInForce are read with .Value, so an order missing
			// any of them throws InvalidOperationException here.
			mess = new MessageOpenOrder(rabbitTrade.SymbolId)
			{
				AccountId = rabbitTrade.AccountId.ToString(),
				OrderId = rabbitTrade.Id,
				Side = QuavaBexConverters.ToSide(rabbitTrade.Side.Value),
				Status = QuavaBexConverters.ToOrderStatus(rabbitTrade.Status.Value),
				OrderTypeId = QuavaBexConverters.ToOrderTypeId(rabbitTrade.OrderType.Value),
				TimeInForce = QuavaBexConverters.ToTimeInForce(rabbitTrade.TimeInForce.Value),
				TotalQuantity = rabbitTrade.InitSize.GetValueOrDefault(),
				LastUpdateTime = rabbitTrade.Time,
				FilledQuantity = rabbitTrade.TotalFilledSize.GetValueOrDefault(),
				OriginalStatus = rabbitTrade.Status?.GetEnumMember()
			};
			mess.AdditionalInfoItems = new List<AdditionalInfoItem>();
			if (!string.IsNullOrEmpty(rabbitTrade.ClientOrderId))
			{
				mess.Comment = rabbitTrade.ClientOrderId;
			}
			// Price comes from the order except for stop-market and stop-loss orders. Take-profits
			// show their trigger as Price and set no TriggerPrice. Example: a take-profit
			// triggering at 120 shows Price 120, and a stop-loss triggering at 90 shows
			// TriggerPrice 90 with no Price.
			if (rabbitTrade.OrderType.GetValueOrDefault() != QuavaBexOrderType.StopMarket && !rabbitTrade.IsStopLoss)
			{
				mess.Price = rabbitTrade.Price.GetValueOrDefault();
			}
			if (rabbitTrade.IsTakeProfit)
			{
				mess.Price = rabbitTrade.TriggerPrice.GetValueOrDefault();
			}
			else
			{
				mess.TriggerPrice = rabbitTrade.TriggerPrice.GetValueOrDefault();
			}
			// SL/TP orders are linked to the first cached position on the same symbol, and their
			// quantity is the position size times SizePercent; with no such position they keep
			// InitSize and no PositionId.
			if (rabbitTrade.IsStopLoss || rabbitTrade.IsTakeProfit)
			{
				QuavaBexOpenPosition quavaBexOpenPosition = _positionsById.Values.FirstOrDefault((QuavaBexOpenPosition t) => t.SymbolId == rabbitTrade.SymbolId);
				if (quavaBexOpenPosition != null)
				{
					mess.PositionId = quavaBexOpenPosition.Id;
					mess.TotalQuantity = (quavaBexOpenPosition.Size * rabbitTrade.SizePercent).GetValueOrDefault();
				}
			}
			// Post-only orders carry the same additional-info id that PlaceOrderInternal reads as
			// a parameter.
			if (rabbitTrade.IsPostOnly)
			{
				mess.AdditionalInfoItems.Add(new AdditionalInfoItem
				{
					Id = text.QuavaBexIntegration_PlaceOrder_PostOnly,
					NameKey = loc.key(text.QuavaBexIntegration_PlaceOrder_PostOnly),
					Value = true
				});
			}
			return mess != null;
		}

		private bool TryGetOpenPosition(QuavaBexOpenPosition quavaBexOpenPosition, out MessageOpenPosition mess)
		{
			// Side is read with .Value, so a position without a side throws; other missing values
			// become 0.
			mess = new MessageOpenPosition(quavaBexOpenPosition.SymbolId)
			{
				AccountId = quavaBexOpenPosition.AccountId.ToString(),
				OpenPrice = quavaBexOpenPosition.EntryPrice.GetValueOrDefault(),
				Quantity = quavaBexOpenPosition.Size.GetValueOrDefault(),
				Side = QuavaBexConverters.ToSide(quavaBexOpenPosition.Side.Value),
				PositionId = quavaBexOpenPosition.Id,
				LiquidationPrice = quavaBexOpenPosition.LiquidationPrice.GetValueOrDefault()
			};
			return mess != null;
		}

		private bool TryGetMessageTrade(QuavaBexTrade rabbitTrade, out MessageTrade mess)
		{
			// Side is read with .Value; order type and fee are only set when present, and the fee
			// is always in USD.
			mess = new MessageTrade
			{
				AccountId = rabbitTrade.AccountId.ToString(),
				Price = rabbitTrade.Price.GetValueOrDefault(),
				Quantity = rabbitTrade.Size.GetValueOrDefault(),
				Side = QuavaBexConverters.ToSide(rabbitTrade.Side.Value),
				TradeId = rabbitTrade.Id,
				Comment = rabbitTrade.ClientOrderId,
				SymbolId = rabbitTrade.SymbolId,
				DateTime = rabbitTrade.Timestamp,
				OrderId = rabbitTrade.OrderId
			};
			if (rabbitTrade.OrderType.HasValue)
			{
				mess.OrderTypeId = QuavaBexConverters.ToOrderTypeId(rabbitTrade.OrderType.Value);
			}
			if (rabbitTrade.Fee.HasValue)
			{
				mess.Fee = new PnLItem
				{
					Value = rabbitTrade.Fee.Value,
					AssetID = Vendor_USDCurrencyName
				};
			}
			return mess != null;
		}

		protected override bool TryCreateSymbol(QuavaBexMarket market, out MessageSymbol mess)
		{
			// The base symbol is built first; a failure there returns false without the leverage
			// field.
			if (!base.TryCreateSymbol(market, out mess))
			{
				return false;
			}
			// The leverage field is added only when the active cross account holds a leverage
			// value for this market.
			if (!string.IsNullOrEmpty(_activeAccountId) && _accountsById.TryGetValue(_activeAccountId, out var value) && value.Leverage.TryGetValue(market.Id, out var value2))
			{
				MessageSymbol messageSymbol = mess;
				if (messageSymbol.SymbolAdditionalInfo == null)
				{
					messageSymbol.SymbolAdditionalInfo = new List<AdditionalInfoItem>();
				}
				// The field can be edited from 1 to 20 in steps of 1, and its Text holds the
				// market id so that OnSettingItemValueChanged can find the market.
				mess.SymbolAdditionalInfo.Add(new AdditionalInfoItem
				{
					Id = text.QuavaBexIntegration_AdditionalInfo_Leverage,
					NameKey = loc._(text.QuavaBexIntegration_AdditionalInfo_Leverage, null, text.QuavaBexYAcTIntegration_Archived),
					ToolTipKey = loc._(text.QuavaBexIntegration_AdditionalInfo_Leverage, null, text.QuavaBexYAcTIntegration_Archived),
					GroupInfo = text.QuavaBexIntegration_Leverages,
					SortIndex = 100,
					DataType = ComparingType.Double,
					Value = value2,
					EditingInfo = new EditingInfo
					{
						SettingItem = new SettingItemDouble(text.QuavaBexIntegration_AdditionalInfo_Leverage, value2, 0)
						{
							Minimum = 1.0,
							Maximum = 20.0,
							Increment = 1.0,
							DecimalPlaces = 2,
							UseTradingNumeric = true,
							Text = market.Id
						},
						ValueChanged = OnSettingItemValueChanged
					}
				});
			}
			return mess != null;
		}

		protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account)
		{
			// A new calculator is made on each call and given this integration.
			return new QuavaBexIntegationBalanceCalculator(this);
		}

		double? IPlatformDependentVendorIntegration.GetBalance(string accountId, string assetId)
		{
			// Gives the cached withdrawable balance of the account; assetId is not used, and an
			// unknown account gives null.
			if (!_accountsById.TryGetValue(accountId, out var value))
			{
				return null;
			}
			return value.WithdrawableBalance;
		}

		double? IPlatformDependentVendorIntegration.GetLeverage(string accountId, string marketSymbolId)
		{
			// Gives the account's leverage for one market, or null when the account or the market
			// entry is missing.
			if (!_accountsById.TryGetValue(accountId, out var value))
			{
				return null;
			}
			if (value.Leverage.TryGetValue(marketSymbolId, out var value2))
			{
				return value2;
			}
			return null;
		}

		public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
		{
			// Both date settings in each report are read back by name in GenerateReport, so their
			// keys must match the ones used there.
			return new List<MessageReportType>
			{
				new MessageReportType
				{
					// Report ids 10 to 50 are turned into a balance history type by
					// QuavaBexConverters.TryGetBalanceHistoryType. Each report takes a server-time
					// date and a UTC date.
					Id = 10,
					Name = text.QuavaBexIntegration_GetReportsMetaData_Balance_History,
					Parameters = new List<SettingItem>(2)
					{
						new SettingItemDateTime(text.QuavaBexIntegration_SystemDateTimeSeverTimePeriod, default(DateTime)),
						new SettingItemDateTime(text.QuavaBexIntegration_SystemDateTimeUTCPeriod, default(DateTime))
					}
				},
				new MessageReportType
				{
					Id = 20,
					Name = text.QuavaBexIntegration_GetReportsMetaData_Withdrawal_History,
					Parameters = new List<SettingItem>(2)
					{
						new SettingItemDateTime(text.QuavaBexIntegration_SystemDateTimeSeverTimePeriod, default(DateTime)),
						new SettingItemDateTime(text.QuavaBexIntegration_SystemDateTimeUTCPeriod, default(DateTime))
					}
				},
				new MessageReportType
				{
					Id = 30,
					Name = text.QuavaBexIntegration_GetReportsMetaData_Transfer_History,
					Parameters = new List<SettingItem>(2)
					{
						new SettingItemDateTime(text.QuavaBexIntegration_SystemDateTimeSeverTimePeriod, default(DateTime)),
						new SettingItemDateTime(text.QuavaBexIntegration_SystemDateTimeUTCPeriod, default(DateTime))
					}
				},
				new MessageReportType
				{
					Id = 40,
					Name = text.QuavaBexIntegration_GetReportsMetaData_Fees_History,
					Parameters = new List<SettingItem>(2)
					{
						new SettingItemDateTime(text.QuavaBexIntegration_SystemDateTimeSeverTimePeriod, default(DateTime)),
						new SettingItemDateTime(text.QuavaBexIntegration_SystemDateTimeUTCPeriod, default(DateTime))
					}
				},
				new MessageReportType
				{
					Id = 50,
					Name = text.QuavaBexIntegration_GetReportsMetaData_Points_History,
					Parameters = new List<SettingItem>(2)
					{
						new SettingItemDateTime(text.QuavaBexIntegration_SystemDateTimeSeverTimePeriod, default(DateTime)),
						new SettingItemDateTime(text.QuavaBexIntegration_SystemDateTimeUTCPeriod, default(DateTime))
					}
				}
			};
		}

		public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
		{
			// Each missing setting, or a report type that converts to no balance history type, is
			// logged and falls back to the base report.
			if (!reportRequestParameters.ReportType.Settings.TryGetVisibleValue<DateTime>(text.QuavaBexIntegration_SystemDateTimeSeverTimePeriod, out var value))
			{
				Core.Instance.Loggers.Log(text.QuavaBexIntegration_SystemTimePeriodNotExistsError, LoggingLevel.System, _service.ConnectionName);
				return base.GenerateReport(reportRequestParameters);
			}
			if (!reportRequestParameters.ReportType.Settings.TryGetVisibleValue<DateTime>(text.QuavaBexIntegration_SystemDateTimeUTCPeriod, out var value2))
			{
				Core.Instance.Loggers.Log(text.QuavaBexIntegration_UTCTimePeriodNotExistsError, LoggingLevel.System, _service.ConnectionName);
				return base.GenerateReport(reportRequestParameters);
			}
			if (!QuavaBexConverters.TryGetBalanceHistoryType(reportRequestParameters.ReportType, out var settings))
			{
				Core.Instance.Loggers.Log(text.QuavaBexIntegration_BalanceHistoryTypeNotSet, LoggingLevel.System, _service.ConnectionName);
				return base.GenerateReport(reportRequestParameters);
			}
			var cancellationToken = reportRequestParameters.CancellationToken;
			var quavaBexBalanceHistoryItems = _service.GetBalanceHistory(settings, value, value2, cancellationToken, out var errors, delegate(float t)
			{
				reportRequestParameters.Progress?.Report(t);
			});
			// Cancellation, a service error or an empty result also fall back to the base report;
			// an error is first shown as a refuse ticket.
			if (cancellationToken.IsCancellationRequested)
			{
				return base.GenerateReport(reportRequestParameters);
			}
			if (!string.IsNullOrEmpty(errors))
			{
				PushMessage(MessageDealTicket.CreateRefuseDealTicket(errors));
				return base.GenerateReport(reportRequestParameters);
			}
			if (quavaBexBalanceHistoryItems.Length == 0)
			{
				return base.GenerateReport(reportRequestParameters);
			}
			Report report = new Report();
			// Ten columns in this order; each row below adds exactly ten cells in the same order.
			report.AddColumn(text.QuavaBexIntegration_GenerateReport_Id, ComparingType.String);
			report.AddColumn(text.QuavaBexIntegration_GenerateReport_OpsId2, ComparingType.String);
			report.AddColumn(text.QuavaBexIntegration_GenerateReport_Time, ComparingType.DateTime);
			report.AddColumn(text.QuavaBexIntegration_GenerateReport_AccountId, ComparingType.String);
			report.AddColumn(text.QuavaBexIntegration_GenerateReport_Reason, ComparingType.String);
			report.AddColumn(QuaroTro.Vendor_Status, ComparingType.String);
			report.AddColumn(text.QuavaBexIntegration_GenerateReport_TxHash, ComparingType.String);
			report.AddColumn(text.QuavaBexIntegration_GenerateReport_ShardId, ComparingType.String);
			report.AddColumn(text.QuavaBexIntegration_GenerateReport_Wallet, ComparingType.String);
			report.AddColumn(text.QuavaBexIntegration_GenerateReport_Amount, ComparingType.Double);
			QuavaBexBalanceHistoryItem[] array = quavaBexBalanceHistoryItems;
			foreach (QuavaBexBalanceHistoryItem quavaBexBalanceHistoryItem in array)
			{
				ReportRow reportRow = new ReportRow();
				reportRow.AddCell(quavaBexBalanceHistoryItem.Id);
				reportRow.AddCell(quavaBexBalanceHistoryItem.OpsId2);
				reportRow.AddCell(quavaBexBalanceHistoryItem.Time, new DateTimeFormattingDescription(quavaBexBalanceHistoryItem.Time));
				reportRow.AddCell(quavaBexBalanceHistoryItem.AccountId.ToString());
				reportRow.AddCell(quavaBexBalanceHistoryItem.Reason);
				reportRow.AddCell(quavaBexBalanceHistoryItem.Status);
				reportRow.AddCell(quavaBexBalanceHistoryItem.TxHash);
				reportRow.AddCell(quavaBexBalanceHistoryItem.ShardId);
				reportRow.AddCell(quavaBexBalanceHistoryItem.Wallet);
				// A missing amount still adds a NaN cell so later rows stay aligned with the
				// columns.
				if (quavaBexBalanceHistoryItem.Amount.HasValue)
				{
					reportRow.AddCell(quavaBexBalanceHistoryItem.Amount.Value, new AssetFormattingDescription(Vendor_USDCurrencyName, quavaBexBalanceHistoryItem.Amount.Value, true));
				}
				else
				{
					reportRow.AddCell(double.NaN);
				}
				report.Rows.Add(reportRow);
			}
			return report;
		}

		public override void SendCustomRequest(RequestParameters parameters)
		{
			// A cancel-all request for an account calls the service's
			// CancelAllOrdersOnAllAccounts; any error becomes a refuse ticket.
			if (parameters is CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnAccountRequest cancelAllOpenOrdersOnAccountRequest)
			{
				_service.CancelAllOrdersOnAllAccounts(cancelAllOpenOrdersOnAccountRequest.CancellationToken, out var errorMessage);
				if (!string.IsNullOrEmpty(errorMessage))
				{
					PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
				}
			}
			// The base class still receives every request, including the one handled above.
			base.SendCustomRequest(parameters);
		}
	}
}
