/*
 * Adapts a Binance trading client to the platform's vendor interface. Connect wires up the account
 * stream and REST client, and the class then places, modifies and cancels orders, loads trade and
 * order history, builds five kinds of reports, and turns account-stream messages into platform
 * messages. Stream messages are queued on a buffered processor and dispatched by type. Executions,
 * REST order responses and periodic reconciliation all go through PushOrder, which keeps
 * Context.Cache.Orders in step and emits open, close, history and trade messages. Callers hold
 * ordersLock around PushOrder, while lastOrderStatuses and recentOrderEvents drop stale or
 * repeated events. After a successful connect, OnConnected starts the periodic stream check,
 * cleanup and reconciliation jobs.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using CancelAllOpenOrdersRequests;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Integration.Limitation;
using TradingPlatform.BusinessLayer.Utils;
using 낙;

namespace 낗
{
	internal class BinanceTradingVendorBase : 낙.TradingVendorBase
	{
		/// <summary>
		/// REST client used for every account, order and history call; optional capability
		/// interfaces (OCO, wallet history, futures) are detected by casting it at the point of
		/// use.
		/// </summary>
		public IBinanceTradingClient ApiClient { get; init; }

		/// <summary>
		/// Strategy behind both GetTrades overloads and GetTradesMetadata; when null, GetTrades
		/// returns null and the callback overload defers to the base class.
		/// </summary>
		public 낙.IBinanceHistoryLoader<BinanceAccountTrade> AccountTradesLoadingStrategy { get; init; }

		/// <summary>
		/// Strategy behind GetOrdersHistory; when null, that method returns null rather than an
		/// empty list.
		/// </summary>
		public 낙.IBinanceHistoryLoader<BinanceOrder> AccountOrdersLoadingStrategy { get; init; }

		public BalanceCalculatorFactory BalanceCalculatorFactory { get; init; }

		/// <summary>
		/// Returns null when no factory was supplied, leaving the base class with no calculator for
		/// the symbol and account.
		/// </summary>
		protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account) => this.BalanceCalculatorFactory?.Invoke(symbol, account);

		public bool IsGttAllowed { get; init; }

		/// <summary>
		/// Account stream source; Connect calls CreateConfig and Start on it, Disconnect stops it,
		/// and CheckAccountStream reconnects it every five minutes.
		/// </summary>
		public 낙.IBinanceStreamConnection AccountStreamProcessor { get; init; }

		protected BinanceTradingVendorBase(StreamConnectionManagerConfig config) : base(config)
		{
			// The event set and the status map must exist before any stream message or order
			// response reaches PushOrder.
			this.recentOrderEvents = new HashSet<OrderEvent>();
			this.orderEventsLock = new object();
			this.ordersLock = new object();
			this.lastOrderStatuses = new ConcurrentDictionary<string, string>();
			// Serialises stream-message handling: OnMessage only enqueues, and ProcessMessage runs
			// on this processor once Connect has started it.
			this.messageProcessor = new ActionBufferedProcessor();
		}

		/// <summary>
		/// Connects in a fixed order. It wires stream subscribe callbacks, creates the stream
		/// config, runs the base connect, loads account info, and optionally loads rebates and the
		/// wallet-transfer handler. Only then does it start the account stream and the message
		/// processor. Cancellation is checked between the network steps, so a cancelled connect
		/// never starts either processor.
		/// </summary>
		public override ConnectionResult Connect(ConnectRequestParameters parameters)
		{
			CancellationToken cancellationToken = parameters.CancellationToken;
			IProgress<string> connectingProgress = parameters.ConnectingProgress;
			UserDataStreamBase streamProcessor;
			// Only a UserDataStreamBase gets the subscribe and unsubscribe callbacks, so it can
			// route stream changes through this vendor's Subscribe and Unsubscribe.
			if ((streamProcessor = (this.AccountStreamProcessor as UserDataStreamBase)) != null)
			{
				streamProcessor.SubscribeStreamsAction = new Action<StreamMetadata[], Action>(this.Subscribe);
				streamProcessor.UnsubscribeStreamsAction = new Action<StreamMetadata[], Action>(this.Unsubscribe);
			}
			connectingProgress.Report(a.co.낭낮());
			accountStreamConfig = this.AccountStreamProcessor.CreateConfig(cancellationToken);
			if (cancellationToken.IsCancellationRequested)
			{
				return ConnectionResult.CreateCancelled(a.co.낰());
			}
			// Any state other than Connected from the base connect is returned unchanged, so later
			// steps never run on a half-connected vendor.
			ConnectionResult connectionResult = base.Connect(parameters);
			if (connectionResult.State != TradingPlatform.BusinessLayer.ConnectionState.Connected)
			{
				return connectionResult;
			}
			if (cancellationToken.IsCancellationRequested)
			{
				return ConnectionResult.CreateCancelled(a.co.낰());
			}
			connectingProgress.Report(a.co.넌낿());
			BinanceError binanceError;
			// Account info is cached before the stream starts, so OnAccountUpdate and
			// ProcessBalance have an object to update; an error here fails the whole connect.
			base.Context.Cache.AccountInfo = this.ApiClient.GetAccountInformationAsync(BinanceRequestPriority.High, cancellationToken).GetResult(out binanceError);
			if (binanceError != null)
			{
				return ConnectionResult.CreateFail(binanceError.ToString(), null);
			}
			if (cancellationToken.IsCancellationRequested)
			{
				return ConnectionResult.CreateCancelled(a.co.낰());
			}
			// Rebates and account operations are skipped on testnet and for one vendor name. In
			// those cases accountOperationHandler stays null and GetAccountOperations falls back
			// to the base list.
			if (!base.Context.Settings.IsTestnet && base.Context.VendorName != a.co.냠())
			{
				connectingProgress.Report(a.co.넌낒());
				base.Context.Cache.RebatesInfo = this.ApiClient.GetUserRebatesInfoAsync(base.Context.Settings.BrokerId, BinanceRequestPriority.High, cancellationToken).GetResult(out binanceError);
				if (cancellationToken.IsCancellationRequested)
				{
					return ConnectionResult.CreateCancelled(a.co.낰());
				}
				if (!base.Context.ConnectionSettings.IsPortfolioMargin)
				{
					// The wallet-transfer handler is created only for non-portfolio-margin
					// accounts; it receives PushMessage so it can report results as platform
					// messages.
					this.accountOperationHandler = new 낙.WalletTransferOperation(base.Context, new Action<Message>(this.PushMessage));
				}
			}
			connectingProgress.Report(a.co.넌낭());
			// The stream starts before the message processor, but messages pushed in between wait
			// in the processor's buffer rather than being lost.
			this.AccountStreamProcessor.Start(cancellationToken);
			this.messageProcessor.Start();
			return ConnectionResult.CreateSuccess(a.co.낰(), null);
		}

		/// <summary>
		/// Stops the stream first so no new messages are enqueued, then the processor, then the
		/// base connection.
		/// </summary>
		public override void Disconnect()
		{
			this.AccountStreamProcessor.Stop();
			this.messageProcessor.Stop();
			base.Disconnect();
		}

		public override void OnConnected(CancellationToken token)
		{
			base.OnConnected(token);
			// Four repeating jobs: a stream check every 5 minutes, event-set and status-map
			// cleanup every minute, and open-order reconciliation at the configured
			// CheckOrdersInterval.
			ActionRepeater.BeginRepeat(new ActionRepeaterCallback(this.CheckAccountStream), TimeSpan.FromMinutes(5.0));
			ActionRepeater.BeginRepeat(new ActionRepeaterCallback(this.RemoveExpiredOrderEvents), TimeSpan.FromMinutes(1.0));
			ActionRepeater.BeginRepeat(new ActionRepeaterCallback(this.RemoveStaleOrderStatuses), TimeSpan.FromMinutes(1.0));
			ActionRepeater.BeginRepeat(new ActionRepeaterCallback(this.CheckOrders), base.Context.Settings.CheckOrdersInterval);
		}

		/// <summary>
		/// Builds request-rate limits from the cached exchange info, keeping only entries whose
		/// Type matches one value. Each entry becomes a Limit over IntervalNum units of its base
		/// period. For example, an interval mapped to Minute with IntervalNum 1 and Limit 1200
		/// gives a Limit of 1200 per 1-minute period. Entries with an unrecognised interval are
		/// dropped; if no exchange info or no matching entries exist, the base metadata is
		/// returned.
		/// </summary>
		public override LimitationMetadata GetLimitationMetadata()
		{
			BinanceRateLimits[] array;
			if (base.Context.Cache.ExchangeInfo == null || base.Context.Cache.ExchangeInfo.RateLimits == null)
			{
				return base.GetLimitationMetadata();
			}
			array = (from r in base.Context.Cache.ExchangeInfo.RateLimits
			where r.Type == a.co.냶냊()
			select r).ToArray<BinanceRateLimits>();
			if (!array.Any<BinanceRateLimits>())
			{
				return base.GetLimitationMetadata();
			}
			List<Limit> list = new List<Limit>();
			foreach (BinanceRateLimits binanceRateLimits in array)
			{
				BasePeriod basePeriod;
				// TryGetBasePeriod logs and returns false for unknown intervals, so such a rate
				// limit contributes nothing instead of failing the whole list.
				if (BinanceTradingVendorBase.TryGetBasePeriod(binanceRateLimits.Interval, out basePeriod))
				{
					list.Add(new Limit(new Period(basePeriod, binanceRateLimits.IntervalNum), binanceRateLimits.Limit, default(LimitInterval), new RequestType[]
					{
						default(RequestType),
						(RequestType)17
					}));
				}
			}
			return new LimitationMetadata
			{
				Limits = list
			};
		}

		public override IList<MessageAccount> GetAccounts(CancellationToken token)
		{
			return new List<MessageAccount>
			{
				Factory.낿()
			};
		}

		public override IList<MessageRule> GetRules(CancellationToken token)
		{
			List<MessageRule> list = new List<MessageRule>
			{
				new MessageRule
				{
					Name = a.co.낭내(),
					Value = true
				},
				new MessageRule
				{
					Name = a.co.넌넌(),
					Value = true
				},
				new MessageRule
				{
					Name = a.co.넌냶(),
					Value = true
				},
				new MessageRule
				{
					Name = a.co.넌냎(),
					Value = true
				}
			};
			// The extra licence rule is only offered while the context reports rebates as working.
			if (base.Context.IsRebateWorking)
			{
				list.Add(new LicenceMessageRule
				{
					Name = a.co.넌낰(),
					Value = true
				});
			}
			return list;
		}

		public override TradesHistoryMetadata GetTradesMetadata()
		{
			return new TradesHistoryMetadata
			{
				AllowLocalStorage = true,
				AllowSingleSymbolLoading = ((this.AccountTradesLoadingStrategy == null) ? false : this.AccountTradesLoadingStrategy.AllowSingleSymbolLoading)
			};
		}

		/// <summary>
		/// Synchronous history load: passes the request's range, symbols, reload flag, progress and
		/// token to the strategy, then converts each loaded trade into a platform trade message.
		/// </summary>
		public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
		{
			낙.IBinanceHistoryLoader<BinanceAccountTrade> accountTradesLoadingStrategy = this.AccountTradesLoadingStrategy;
			if (accountTradesLoadingStrategy == null)
			{
				return null;
			}
			return (from r in accountTradesLoadingStrategy.Load(new 낙.BinanceHistoryLoadingParameters
			{
				From = parameters.From,
				To = parameters.To,
				SymbolIds = parameters.SymbolIds,
				ForceReload = parameters.ForceReload,
				Progress = parameters.Progress,
				CancellationToken = parameters.CancellationToken
			}).Cast<BinanceAccountTrade>()
			select Factory.낿(r)).ToList<MessageTrade>();
		}

		/// <summary>
		/// Falls back to the base loader when the strategy cannot load per symbol; otherwise the
		/// strategy loads in the background.
		/// </summary>
		public override void GetTrades(TradesHistoryRequestParameters parameters, AccountTradesLoadingCallback callback)
		{
			낙.IBinanceHistoryLoader<BinanceAccountTrade> accountTradesLoadingStrategy = this.AccountTradesLoadingStrategy;
			if (accountTradesLoadingStrategy == null || !accountTradesLoadingStrategy.AllowSingleSymbolLoading)
			{
				base.GetTrades(parameters, callback);
				return;
			}
			// The load runs on a thread-pool task and returns at once; the callback receives each
			// batch converted to trade messages, or null when the strategy passes a null batch,
			// together with the strategy's isLast flag.
			Task.Run(() =>
			{
				// The property is read again inside the task with ?. so a strategy cleared after
				// the check above makes the task do nothing rather than throw.
				this.AccountTradesLoadingStrategy?.Load(new 낙.BinanceHistoryLoadingParameters
				{
					From = parameters.From,
					To = parameters.To,
					SymbolIds = parameters.SymbolIds,
					ForceReload = parameters.ForceReload,
					Progress = parameters.Progress,
					Callback = (trades, isLast) => callback(trades?.Cast<BinanceAccountTrade>().Select(t => this.Factory.낿(t)).ToList<MessageTrade>(), isLast),
					CancellationToken = parameters.CancellationToken
				});
			});
		}

		/// <summary>
		/// Loads order history through the orders strategy. Unlike GetTrades it passes no
		/// ForceReload flag.
		/// </summary>
		public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
		{
			낙.IBinanceHistoryLoader<BinanceOrder> accountOrdersLoadingStrategy = this.AccountOrdersLoadingStrategy;
			if (accountOrdersLoadingStrategy == null)
			{
				return null;
			}
			return (from r in accountOrdersLoadingStrategy.Load(new 낙.BinanceHistoryLoadingParameters
			{
				From = parameters.From,
				To = parameters.To,
				SymbolIds = parameters.SymbolIds,
				Progress = parameters.Progress,
				CancellationToken = parameters.CancellationToken
			}).Cast<BinanceOrder>()
			select Factory.낭(r)).ToList<MessageOrderHistory>();
		}

		/// <summary>
		/// Offers a single wallet-transfer operation when the handler exists and the account is not
		/// testnet. The form has a selector with four items (values 1 to 4), an asset selector and
		/// an amount field. The asset selector and the amount field are refilled by the handler
		/// through setting relations, and the handler also updates, confirms and executes the
		/// transfer.
		/// </summary>
		public override IList<MessageAccountOperation> GetAccountOperations(CancellationToken token)
		{
			if (base.Context.Settings.IsTestnet || this.accountOperationHandler == null)
			{
				return base.GetAccountOperations(token);
			}
			List<SelectItem> source = new List<SelectItem>
			{
				new SelectItem(a.co.넌낣(), 1),
				new SelectItem(a.co.넌냯(), 2),
				new SelectItem(a.co.넌냬(), 3),
				new SelectItem(a.co.넌납(), 4)
			};
			return new List<MessageAccountOperation>
			{
				new MessageAccountOperation
				{
					Name = a.co.낒낹(),
					ButtonText = a.co.넌낷(),
					Settings = new List<SettingItem>
					{
						new SettingItemSelectorLocalized(a.co.낒낢(), source.First<SelectItem>(), source, 0),
						new SettingItemSelector(a.co.낒낶(), string.Empty, Array.Empty<string>(), 0)
						{
							Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>
							{
								{
									a.co.낒낢(),
									null
								}
							}, this.accountOperationHandler.FillAssets)
						},
						new SettingItemDoubleWithLink(a.co.낒낾(), 0.0, new Action<object>(BinanceTradingVendorBase.SetAmountToMaximum), 0)
						{
							Minimum = 0.0,
							Maximum = 1.0,
							Increment = 1E-08,
							DecimalPlaces = 8,
							Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>
							{
								{
									a.co.낒낢(),
									null
								},
								{
									a.co.낒낶(),
									null
								}
							}, this.accountOperationHandler.FillAmount)
						}
					},
					UpdateHandler = new AccountOperationUpdateHandler(this.accountOperationHandler.Update),
					BuildConfirmationHandler = new AccountOperationConfirmationHandler(this.accountOperationHandler.BuildConfirmation),
					ExecuteHandler = new AccountOperationExecuteHandler(this.accountOperationHandler.Execute)
				}
			};
		}

		/// <summary>
		/// Fetches all open orders at high priority. An API error throws, while cancellation or a
		/// null list returns an empty list with the cache unchanged. Otherwise Context.Cache.Orders
		/// is replaced wholesale, keyed by the order id as a string, and ToDictionary throws if the
		/// exchange returns the same id twice.
		/// </summary>
		public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
		{
			List<MessageOpenOrder> list = new List<MessageOpenOrder>();
			BinanceError binanceError;
			IList<BinanceOrder> list2 = this.GetOpenOrders(BinanceRequestPriority.High, token, out binanceError);
			if (binanceError != null)
			{
				throw new InvalidOperationException(binanceError.ToString());
			}
			if (token.IsCancellationRequested || list2 == null)
			{
				return list;
			}
			base.Context.Cache.Orders = list2.ToDictionary((BinanceOrder r) => r.OrderId.ToString(), (BinanceOrder r) => r);
			foreach (BinanceOrder binanceOrder in list2)
			{
				MessageOpenOrder item = Factory.낒(binanceOrder);
				list.Add(item);
			}
			return list;
		}

		/// <summary>
		/// Overridable fetch of open orders with no symbol filter; CheckOrders and GetPendingOrders
		/// both depend on it returning every open order, because reconciliation treats anything
		/// missing as gone.
		/// </summary>
		private protected virtual IList<BinanceOrder> GetOpenOrders(BinanceRequestPriority priority, CancellationToken token, out BinanceError error)
		{
			return this.ApiClient.GetCurrentOpenOrdersAsync(null, null, priority, token).GetResult(out error);
		}

		public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters request)
		{
			return this.SendOrder(request);
		}

		/// <summary>
		/// Sends one order request and returns a result carrying the new order id, or the OCO list
		/// id for OCO orders. OCO requests need a client that implements IBinanceOcoClient. One
		/// order type is split into several requests when its quantity exceeds a per-symbol value.
		/// Each order returned by the exchange is pushed to the cache immediately under ordersLock,
		/// so the open-order message can arrive before the stream's own execution event.
		/// </summary>
		private TradingOperationResult SendOrder(OrderRequestParameters request)
		{
			BinanceError binanceError;
			string clientOrderId = null;
			if (request.OrderTypeId == a.co.낯())
			{
				IBinanceOcoClient ocoClient;
				if ((ocoClient = (this.ApiClient as IBinanceOcoClient)) == null)
				{
					return TradingOperationResult.CreateError(request.RequestId, a.co.넌냂());
				}
				BinanceNewOCOQueryParams newOcoOrderParameters = Factory.낒(request);
				BinanceOCO binanceOCO = ocoClient.NewOcoAsync(newOcoOrderParameters, BinanceRequestPriority.High, request.CancellationToken).GetResult(out binanceError);
				if (binanceOCO != null)
				{
					// For OCO the returned id is the list id, not an order id, and each order in
					// the list is pushed separately as open.
					clientOrderId = binanceOCO.OrderListId.ToString();
					if (binanceOCO.Orders != null)
					{
						lock (this.ordersLock)
						{
							foreach (BinanceOrder binanceOrder in binanceOCO.Orders)
							{
								this.PushOrder(binanceOrder, a.co.낭냀(), false);
							}
						}
					}
				}
			}
			else
			{
				BinanceSymbol binanceSymbol;
				if (request.OrderType.Id == a.co.낒넀() && base.Context.Cache.Symbols.TryGetValue(request.SymbolId, out binanceSymbol))
				{
					// Splits the request when this symbol value is a number below the quantity.
					// For Quantity 25 and num 10: num2 = 3 and num3 = 5, giving chunks 10, 10 and
					// 5. For Quantity 20: num2 = 3 and num3 = 0, so the third pass breaks and the
					// chunks are 10 and 10. Each chunk is at most num, so the recursive SendOrder
					// sends it directly without splitting again.
					double num = 낙.BinanceSymbolInfo.낣(binanceSymbol);
					if (!double.IsNaN(num) && num < request.Quantity)
					{
						int num2 = (int)(request.Quantity / num) + 1;
						double num3 = request.Quantity % num;
						TradingOperationResult tradingOperationResult = null;
						for (int i = 0; i < num2; i++)
						{
							if (i == num2 - 1 && num3 == 0.0)
							{
								break;
							}
							// Each chunk is a clone, so the caller's request keeps its original
							// quantity; the cast assumes the request is a
							// PlaceOrderRequestParameters.
							PlaceOrderRequestParameters placeOrderRequestParameters = (PlaceOrderRequestParameters)request.Clone();
							placeOrderRequestParameters.Quantity = ((i == num2 - 1) ? num3 : num);
							tradingOperationResult = this.SendOrder(placeOrderRequestParameters);
							// Stops at the first failed chunk and returns that failure; chunks
							// already sent stay on the exchange. On success the result is the last
							// chunk's, so only that order id is reported.
							if (tradingOperationResult.Status == TradingOperationResultStatus.Failure)
							{
								return tradingOperationResult;
							}
						}
						return tradingOperationResult;
					}
				}
				BinanceNewOrderQueryParams newOrderParameters = Factory.낿(request);
				BinanceOrder binanceOrder2 = this.ApiClient.NewOrderAsync(newOrderParameters, BinanceRequestPriority.High, request.CancellationToken).GetResult(out binanceError);
				if (binanceOrder2 != null)
				{
					clientOrderId = binanceOrder2.OrderId.ToString();
					lock (this.ordersLock)
					{
						this.PushOrder(binanceOrder2, a.co.낭냀(), false);
					}
				}
			}
			// binanceError comes from whichever branch ran; the error text appends the platform
			// symbol name between two fixed strings.
			if (binanceError != null)
			{
				string arg = $"{binanceError}{a.co.낒낰()}{request.Symbol.Name}{a.co.냯()}";
				return TradingOperationResult.CreateError(request.RequestId, arg);
			}
			return TradingOperationResult.CreateSuccess(request.RequestId, clientOrderId);
		}

		/// <summary>
		/// Implements modify as cancel then re-send, because the order must first be in the cache
		/// to get its exchange order type. If the cancel fails, nothing else happens. If the new
		/// order fails, the old order's price, trigger price, quantity and time in force are copied
		/// into the request and sent again. The first failure is still returned, but it carries the
		/// restored order's id when that re-send produced one.
		/// </summary>
		public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters request)
		{
			BinanceOrder binanceOrder;
			if (!base.Context.Cache.Orders.TryGetValue(request.OrderId, out binanceOrder))
			{
				return TradingOperationResult.CreateError(request.RequestId, a.co.넌낤() + request.OrderId);
			}
			BinanceCancelOrderQueryParams cancelOrderParams = Factory.낿(request);
			// The cancel call needs the cached order's exchange type, which the modify request
			// does not carry.
			cancelOrderParams.OrderType = binanceOrder.OrderType;
			BinanceError binanceError;
			BinanceOrder binanceOrder2 = this.ApiClient.CancelOrderAsync(cancelOrderParams, BinanceRequestPriority.High, request.CancellationToken).GetResult(out binanceError);
			if (binanceError != null)
			{
				string arg = $"{binanceError}{a.co.낒낰()}{request.Symbol.Name}{a.co.냯()}";
				return TradingOperationResult.CreateError(request.RequestId, arg);
			}
			// A cancel response without a symbol is not pushed, which avoids closing the order
			// from an incomplete response.
			if (binanceOrder2 != null && !string.IsNullOrEmpty(binanceOrder2.Symbol))
			{
				lock (this.ordersLock)
				{
					this.PushOrder(binanceOrder2, a.co.낭냣(), false);
				}
			}
			TradingOperationResult tradingOperationResult = this.SendOrder(request);
			if (tradingOperationResult.Status == TradingOperationResultStatus.Success)
			{
				return tradingOperationResult;
			}
			// These values come from the order as cached before the cancel, so the restore
			// re-creates the original order rather than the rejected modification.
			request.Price = (double)binanceOrder.Price;
			request.TriggerPrice = (double)binanceOrder.StopPrice;
			request.Quantity = (double)binanceOrder.OriginQuantity;
			request.TimeInForce = Factory.낭(binanceOrder.TimeInForce);
			TradingOperationResult tradingOperationResult2 = this.SendOrder(request);
			if (!string.IsNullOrEmpty(tradingOperationResult2.OrderId))
			{
				tradingOperationResult.SetOrderId(tradingOperationResult2.OrderId);
			}
			return tradingOperationResult;
		}

		/// <summary>
		/// Cancels one cached order; an id missing from the cache is rejected without any API call.
		/// A successful response with a symbol is pushed under ordersLock to close the order at
		/// once. The result carries the cancelled order's id, or null if the API returned no order.
		/// </summary>
		public override TradingOperationResult CancelOrder(CancelOrderRequestParameters request)
		{
			BinanceOrder binanceOrder;
			if (!base.Context.Cache.Orders.TryGetValue(request.OrderId, out binanceOrder))
			{
				return TradingOperationResult.CreateError(request.RequestId, a.co.넌낤() + request.OrderId);
			}
			BinanceCancelOrderQueryParams cancelOrderParams = Factory.낿(request);
			cancelOrderParams.OrderType = binanceOrder.OrderType;
			BinanceError binanceError;
			BinanceOrder binanceOrder2 = this.ApiClient.CancelOrderAsync(cancelOrderParams, BinanceRequestPriority.High, request.CancellationToken).GetResult(out binanceError);
			if (binanceError != null)
			{
				// Uses the cached order's symbol, because the cancel request's Symbol is not read
				// here.
				string arg = $"{binanceError}{a.co.낒낰()}{binanceOrder.Symbol}{a.co.냯()}";
				return TradingOperationResult.CreateError(request.RequestId, arg);
			}
			if (binanceOrder2 != null && !string.IsNullOrEmpty(binanceOrder2.Symbol))
			{
				lock (this.ordersLock)
				{
					this.PushOrder(binanceOrder2, a.co.낭냣(), false);
				}
			}
			return TradingOperationResult.CreateSuccess(request.RequestId, (binanceOrder2 != null) ? binanceOrder2.OrderId.ToString() : null);
		}

		/// <summary>
		/// Handles the two cancel-all request types and passes anything else to the base class. The
		/// per-symbol request forwards its order-id array, while the symbol-and-account request
		/// passes null ids; neither sets the isolation flag.
		/// </summary>
		public override void SendCustomRequest(RequestParameters parameters)
		{
			CancelAllOpenOrdersOnSymbolRequest cancelAllOpenOrdersOnSymbolRequest;
			if ((cancelAllOpenOrdersOnSymbolRequest = (parameters as CancelAllOpenOrdersOnSymbolRequest)) == null)
			{
				CancelAllOpenOrdersOnSymbolAndAccountRequest cancelAllOpenOrdersOnSymbolAndAccountRequest;
				if ((cancelAllOpenOrdersOnSymbolAndAccountRequest = (parameters as CancelAllOpenOrdersOnSymbolAndAccountRequest)) != null)
				{
					this.CancelOrders(cancelAllOpenOrdersOnSymbolAndAccountRequest.SymbolComplexIdentifier.SymbolId, null, null, parameters.CancellationToken);
					return;
				}
				base.SendCustomRequest(parameters);
				return;
			}
			else
			{
				this.CancelOrders(cancelAllOpenOrdersOnSymbolRequest.SymbolComplexIdentifier.SymbolId, cancelAllOpenOrdersOnSymbolRequest.OrderIdArray, null, parameters.CancellationToken);
				return;
			}
		}

		/// <summary>
		/// Cancels every open order on the symbol with one API call and leaves result handling to
		/// OnOrdersCanceled.
		/// </summary>
		private protected virtual void CancelOrders(string symbol, string[] orderIds, bool? isIsolated, CancellationToken token)
		{
			BinanceError binanceError;
			this.OnOrdersCanceled(symbol, this.ApiClient.CancelAllOrdersAsync(symbol, isIsolated, BinanceRequestPriority.High, token).GetResult(out binanceError), binanceError);
		}

		/// <summary>
		/// When the result lists orders, each is pushed with the cancelled status under a single
		/// ordersLock hold. Otherwise a refusal ticket is raised: from the API error if there is
		/// one, else from the result text when its Code is not 200. A null result with no error
		/// raises nothing.
		/// </summary>
		private protected void OnOrdersCanceled(string symbol, BinanceCancelAllOrdersResult result, BinanceError error)
		{
			if (result != null && result.Orders != null)
			{
				lock (this.ordersLock)
				{
					foreach (BinanceOrder binanceOrder in result.Orders)
					{
						this.PushOrder(binanceOrder, a.co.낭냣(), false);
					}
				}
				return;
			}
			string str = null;
			if (error != null)
			{
				str = error.ToString();
			}
			else if (result != null && result.Code != 200)
			{
				str = result.ToString();
			}
			if (!string.IsNullOrEmpty(str))
			{
				str = str + a.co.낒낰() + symbol + a.co.냯();
				base.PushMessage(MessageDealTicket.CreateRefuseDealTicket(str));
			}
		}

		/// <summary>
		/// Dispatches on the report type id, which must match the ids the platform assigns: 1
		/// orders, 2 trades, 3 deposits, 4 withdrawals, 5 income. Any other id yields null.
		/// </summary>
		public override Report GenerateReport(ReportRequestParameters request)
		{
			switch (request.ReportType.Id)
			{
			case 1:
				return this.GenerateOrdersHistoryReport(request);
			case 2:
				return this.GenerateTradesReport(request);
			case 3:
				return this.GenerateDepositsReport(request);
			case 4:
				return this.GenerateWithdrawalsReport(request);
			case 5:
				return this.GenerateIncomeReport(request);
			default:
				return null;
			}
		}

		/// <summary>
		/// Builds an order-history report for one cached symbol over the chosen range. Columns are
		/// declared first and every row adds cells in the same order, so the column list and the
		/// cell list must change together (16 each). Without a known symbol or with an unset date,
		/// the report has columns but no rows.
		/// </summary>
		private Report GenerateOrdersHistoryReport(ReportRequestParameters request)
		{
			Report report = new Report();
			report.AddColumn(a.co.낭냓(), ComparingType.DateTime);
			report.AddColumn(a.co.넌냭(), ComparingType.String);
			report.AddColumn(a.co.넌너(), ComparingType.Long);
			report.AddColumn(a.co.낒넋(), ComparingType.String);
			report.AddColumn(a.co.넌난(), ComparingType.String);
			report.AddColumn(a.co.넌냣(), ComparingType.String);
			report.AddColumn(a.co.넌넎(), ComparingType.Double);
			report.AddColumn(a.co.넌냤(), ComparingType.Double);
			report.AddColumn(a.co.넌냡(), ComparingType.Double);
			report.AddColumn(a.co.넌낙(), ComparingType.Double);
			report.AddColumn(a.co.넌낗(), ComparingType.Double);
			report.AddColumn(a.co.낒냻(), ComparingType.Double);
			report.AddColumn(a.co.넌냕(), ComparingType.String);
			report.AddColumn(a.co.넌냀(), ComparingType.DateTime);
			report.AddColumn(a.co.낒낧(), ComparingType.String);
			report.AddColumn(a.co.넌냞(), ComparingType.String);
			IList<SettingItem> settings = request.ReportType.Settings;
			CancellationToken cancellationToken = request.CancellationToken;
			string symbolId = settings.GetValue<Symbol>(new string[]
			{
				a.co.넌냭()
			})?.Id;
			DateTime value = settings.GetValue<DateTime>(new string[]
			{
				a.co.넌냼()
			});
			DateTime value2 = settings.GetValue<DateTime>(new string[]
			{
				a.co.넌넄()
			});
			BinanceSymbol binanceSymbol;
			if (!string.IsNullOrEmpty(symbolId) && base.Context.Cache.Symbols.TryGetValue(symbolId, out binanceSymbol) && value != default(DateTime) && value2 != default(DateTime))
			{
				// The paged loader issues GetAllOrders calls for successive time windows with at
				// most 1000 orders per request, and the page size passed to it matches that limit.
				낙.PagedHistoryLoader<BinanceOrder> operationBuilder = new 낙.PagedHistoryLoader<BinanceOrder>(base.Context, new 낙.HistoryRequest<BinanceOrder>((startTime, endTime, token) => this.ApiClient.GetAllOrdersAsync(new BinanceAccountTradesQueryParams
				{
					Symbol = symbolId,
					StartTime = new long?(startTime),
					EndTime = new long?(endTime),
					Limit = new int?(1000)
				}, BinanceRequestPriority.Normal, token)), 1000);
				foreach (BinanceOrder binanceOrder in operationBuilder.Load(new 낙.BinanceHistoryLoadingParameters
				{
					From = value,
					To = value2,
					Progress = request.Progress,
					CancellationToken = cancellationToken
				}).Cast<BinanceOrder>())
				{
					DateTime dateTime = binanceOrder.GetCreatedTime().AsUnixMillisecondsToDateTime();
					long? goodTillDate = binanceOrder.GoodTillDate;
					// A missing good-till date becomes default(DateTime) rather than null, so the
					// cell always holds a DateTime.
					DateTime value3 = (goodTillDate != null) ? goodTillDate.GetValueOrDefault().AsUnixMillisecondsToDateTime() : default(DateTime);
					if (binanceOrder.OrderType == a.co.낭낷())
					{
						// Stop price is zeroed for one order type before its row is built, so both
						// the stop-price cell and its formatting show zero.
						binanceOrder.StopPrice = decimal.Zero;
					}
					string clientOrderId;
					// The return value is ignored; clientOrderId is whatever the out parameter
					// holds after the attempt.
					낙.BinanceBrokerIdManager.Current.TryExtractOrderId(base.Context.VendorName, binanceOrder.ClientOrderId, out clientOrderId);
					ReportRow row = new ReportRow();
					row.AddCell(dateTime, new DateTimeFormattingDescription(dateTime));
					row.AddCell(낙.BinanceSymbolInfo.너(binanceSymbol), null);
					row.AddCell(binanceOrder.OrderId, null);
					row.AddCell(clientOrderId, null);
					row.AddCell(binanceOrder.Side, null);
					row.AddCell(Factory.넌(binanceOrder), null);
					row.AddCell((double)binanceOrder.Price, new PriceFormattingDescription((double)binanceOrder.Price, symbolId));
					row.AddCell((double)binanceOrder.StopPrice, new PriceFormattingDescription((double)binanceOrder.StopPrice, symbolId));
					row.AddCell((double)binanceOrder.OriginQuantity, new VolumeFormattingDescription((double)binanceOrder.OriginQuantity, symbolId));
					row.AddCell((double)binanceOrder.ExecutedQuantity, new VolumeFormattingDescription((double)binanceOrder.ExecutedQuantity, symbolId));
					row.AddCell((double)binanceOrder.AveragePrice, null);
					row.AddCell((double)binanceOrder.IcebergQuantity, new VolumeFormattingDescription((double)binanceOrder.IcebergQuantity, symbolId));
					row.AddCell(Factory.낭(binanceOrder.TimeInForce), null);
					row.AddCell(value3, new DateTimeFormattingDescription(value3));
					row.AddCell(Factory.낒(binanceOrder.Status), null);
					row.AddCell(binanceOrder.IsWorking, null);
					report.Rows.Add(row);
				}
			}
			return report;
		}

		/// <summary>
		/// Same shape as the orders report but over account trades: 12 columns matched by 12 cells
		/// per row, the same symbol and date preconditions, and the same 1000-per-page loader.
		/// </summary>
		private Report GenerateTradesReport(ReportRequestParameters request)
		{
			Report report = new Report();
			report.AddColumn(a.co.낭냓(), ComparingType.DateTime);
			report.AddColumn(a.co.낭냺(), ComparingType.Long);
			report.AddColumn(a.co.넌너(), ComparingType.Long);
			report.AddColumn(a.co.넌냭(), ComparingType.String);
			report.AddColumn(a.co.넌난(), ComparingType.String);
			report.AddColumn(a.co.넌넎(), ComparingType.Double);
			report.AddColumn(a.co.넌냮(), ComparingType.Double);
			report.AddColumn(a.co.넌냴(), ComparingType.Double);
			report.AddColumn(a.co.넌냖(), ComparingType.String);
			report.AddColumn(a.co.넌냄(), ComparingType.String);
			report.AddColumn(a.co.넌냋(), ComparingType.String);
			report.AddColumn(a.co.넌낟(), ComparingType.String);
			IList<SettingItem> settings = request.ReportType.Settings;
			CancellationToken cancellationToken = request.CancellationToken;
			string symbolId = settings.GetValue<Symbol>(new string[]
			{
				a.co.넌냭()
			})?.Id;
			DateTime value = settings.GetValue<DateTime>(new string[]
			{
				a.co.넌냼()
			});
			DateTime value2 = settings.GetValue<DateTime>(new string[]
			{
				a.co.넌넄()
			});
			BinanceSymbol binanceSymbol;
			if (!string.IsNullOrEmpty(symbolId) && base.Context.Cache.Symbols.TryGetValue(symbolId, out binanceSymbol) && value != default(DateTime) && value2 != default(DateTime))
			{
				낙.PagedHistoryLoader<BinanceAccountTrade> operationBuilder = new 낙.PagedHistoryLoader<BinanceAccountTrade>(base.Context, new 낙.HistoryRequest<BinanceAccountTrade>((startTime, endTime, token) => this.ApiClient.GetAccountTradesAsync(new BinanceAccountTradesQueryParams
				{
					Symbol = symbolId,
					StartTime = new long?(startTime),
					EndTime = new long?(endTime),
					Limit = new int?(1000)
				}, BinanceRequestPriority.Normal, token)), 1000);
				foreach (BinanceAccountTrade binanceAccountTrade in operationBuilder.Load(new 낙.BinanceHistoryLoadingParameters
				{
					From = value,
					To = value2,
					Progress = request.Progress,
					CancellationToken = cancellationToken
				}).Cast<BinanceAccountTrade>())
				{
					ReportRow row = new ReportRow();
					DateTime dateTime = binanceAccountTrade.Time.AsUnixMillisecondsToDateTime();
					row.AddCell(dateTime, new DateTimeFormattingDescription(dateTime));
					row.AddCell(binanceAccountTrade.Id, null);
					row.AddCell(binanceAccountTrade.OrderId, null);
					row.AddCell(낙.BinanceSymbolInfo.너(binanceSymbol), null);
					row.AddCell(binanceAccountTrade.Side, null);
					row.AddCell((double)binanceAccountTrade.Price, new PriceFormattingDescription((double)binanceAccountTrade.Price, symbolId));
					row.AddCell((double)binanceAccountTrade.Quantity, new VolumeFormattingDescription((double)binanceAccountTrade.Quantity, symbolId));
					// Realized PnL is formatted in one fixed asset, while commission is formatted
					// in the trade's own commission asset.
					row.AddCell((double)binanceAccountTrade.RealizedPnl, new AssetFormattingDescription(a.co.낒넍(), (double)binanceAccountTrade.RealizedPnl, true));
					row.AddCell((double)binanceAccountTrade.Commission, new AssetFormattingDescription(binanceAccountTrade.CommissionAsset, (double)binanceAccountTrade.Commission, true));
					row.AddCell(binanceAccountTrade.IsBuyer, null);
					row.AddCell(binanceAccountTrade.IsMaker, null);
					row.AddCell(binanceAccountTrade.IsBestMatch, null);
					report.Rows.Add(row);
				}
			}
			return report;
		}

		/// <summary>
		/// Deposit report for the chosen range, available only when the client implements
		/// IBinanceWalletHistoryClient. Dates are converted to Unix milliseconds for a single
		/// request with no paging. An API error raises a refusal ticket and returns the
		/// columns-only report.
		/// </summary>
		private Report GenerateDepositsReport(ReportRequestParameters request)
		{
			Report report = new Report();
			report.AddColumn(a.co.넌냆(), ComparingType.DateTime);
			report.AddColumn(a.co.낒낾(), ComparingType.Double);
			report.AddColumn(a.co.넌냘(), ComparingType.String);
			report.AddColumn(a.co.넌날(), ComparingType.String);
			report.AddColumn(a.co.넌남(), ComparingType.String);
			report.AddColumn(a.co.낒낧(), ComparingType.String);
			IBinanceWalletHistoryClient binanceWalletHistoryClient;
			if ((binanceWalletHistoryClient = (this.ApiClient as IBinanceWalletHistoryClient)) == null)
			{
				return report;
			}
			IList<SettingItem> settings = request.ReportType.Settings;
			CancellationToken cancellationToken = request.CancellationToken;
			DateTime value = settings.GetValue<DateTime>(new string[]
			{
				a.co.넌냼()
			});
			DateTime value2 = settings.GetValue<DateTime>(new string[]
			{
				a.co.넌넄()
			});
			if (value == default(DateTime) || value2 == default(DateTime))
			{
				return report;
			}
			long num = value.ToUnixMilliseconds();
			long num2 = value2.ToUnixMilliseconds();
			BinanceError binanceError;
			BinanceDeposit[] array = binanceWalletHistoryClient.GetDepositHistoryAsync(num, num2, BinanceRequestPriority.Normal, cancellationToken).GetResult(out binanceError);
			if (binanceError != null)
			{
				base.PushMessage(MessageDealTicket.CreateRefuseDealTicket(binanceError.ToString()));
				return report;
			}
			if (array == null || array.Length == 0)
			{
				return report;
			}
			foreach (BinanceDeposit binanceDeposit in array)
			{
				DateTime dateTime = binanceDeposit.InsertTime.AsUnixMillisecondsToDateTime();
				ReportRow row = new ReportRow();
				row.AddCell(dateTime, new DateTimeFormattingDescription(dateTime));
				// Amount is added as the raw value here, while the formatter receives it as a
				// double.
				row.AddCell(binanceDeposit.Amount, new AssetFormattingDescription(binanceDeposit.Coin, (double)binanceDeposit.Amount, false));
				row.AddCell(binanceDeposit.Coin, null);
				row.AddCell(binanceDeposit.Address, null);
				row.AddCell(binanceDeposit.TxId, null);
				row.AddCell(BinanceTradingVendorBase.GetDepositStatusName(binanceDeposit.Status), null);
				report.Rows.Add(row);
			}
			return report;
		}

		/// <summary>
		/// Withdrawal report built like the deposit report, with 10 columns and ten cells per row;
		/// the status code is mapped through GetWithdrawStatusName.
		/// </summary>
		private Report GenerateWithdrawalsReport(ReportRequestParameters request)
		{
			Report report = new Report();
			report.AddColumn(a.co.낭냺(), ComparingType.String);
			report.AddColumn(a.co.넌날(), ComparingType.String);
			report.AddColumn(a.co.낒낾(), ComparingType.Double);
			report.AddColumn(a.co.넌냘(), ComparingType.String);
			report.AddColumn(a.co.넌남(), ComparingType.String);
			report.AddColumn(a.co.넌낺(), ComparingType.DateTime);
			report.AddColumn(a.co.낒낧(), ComparingType.String);
			report.AddColumn(a.co.넌낚(), ComparingType.String);
			report.AddColumn(a.co.넌냸(), ComparingType.Double);
			report.AddColumn(a.co.냤(), ComparingType.String);
			IBinanceWalletHistoryClient binanceWalletHistoryClient;
			if ((binanceWalletHistoryClient = (this.ApiClient as IBinanceWalletHistoryClient)) == null)
			{
				return report;
			}
			IList<SettingItem> settings = request.ReportType.Settings;
			CancellationToken cancellationToken = request.CancellationToken;
			DateTime value = settings.GetValue<DateTime>(new string[]
			{
				a.co.넌냼()
			});
			DateTime value2 = settings.GetValue<DateTime>(new string[]
			{
				a.co.넌넄()
			});
			if (value == default(DateTime) || value2 == default(DateTime))
			{
				return report;
			}
			long num = value.ToUnixMilliseconds();
			long num2 = value2.ToUnixMilliseconds();
			BinanceError binanceError;
			BinanceWithdraw[] array = binanceWalletHistoryClient.GetWithdrawHistoryAsync(num, num2, BinanceRequestPriority.Normal, cancellationToken).GetResult(out binanceError);
			if (binanceError != null)
			{
				base.PushMessage(MessageDealTicket.CreateRefuseDealTicket(binanceError.ToString()));
				return report;
			}
			if (array == null || array.Length == 0)
			{
				return report;
			}
			foreach (BinanceWithdraw binanceWithdraw in array)
			{
				ReportRow row = new ReportRow();
				row.AddCell(binanceWithdraw.Id, null);
				row.AddCell(binanceWithdraw.Address, null);
				row.AddCell((double)binanceWithdraw.Amount, new AssetFormattingDescription(binanceWithdraw.Coin, (double)binanceWithdraw.Amount, false));
				row.AddCell(binanceWithdraw.Coin, null);
				row.AddCell(binanceWithdraw.TxId, null);
				row.AddCell(binanceWithdraw.ApplyTime, new DateTimeFormattingDescription(binanceWithdraw.ApplyTime));
				row.AddCell(BinanceTradingVendorBase.GetWithdrawStatusName(binanceWithdraw.Status), null);
				row.AddCell(binanceWithdraw.Network, null);
				row.AddCell((double)binanceWithdraw.TransactionFee, null);
				row.AddCell(binanceWithdraw.Info, null);
				report.Rows.Add(row);
			}
			return report;
		}

		/// <summary>
		/// Income report, available only when the client implements IBinanceFuturesTradingClient.
		/// It makes one request capped at 1000 entries for the range, with no paging, so a range
		/// holding more than that is cut short. Unlike the wallet reports, an API error returns the
		/// empty report without raising a ticket.
		/// </summary>
		private Report GenerateIncomeReport(ReportRequestParameters request)
		{
			Report report = new Report();
			report.AddColumn(a.co.낭냓(), ComparingType.DateTime);
			report.AddColumn(a.co.넌냣(), ComparingType.String);
			report.AddColumn(a.co.낒낾(), ComparingType.Double);
			report.AddColumn(a.co.넌냘(), ComparingType.String);
			report.AddColumn(a.co.넌냭(), ComparingType.String);
			report.AddColumn(a.co.냤(), ComparingType.String);
			report.AddColumn(a.co.넌낸(), ComparingType.String);
			report.AddColumn(a.co.넌낦(), ComparingType.String);
			IList<SettingItem> settings = request.ReportType.Settings;
			CancellationToken cancellationToken = request.CancellationToken;
			DateTime value = settings.GetValue<DateTime>(new string[]
			{
				a.co.넌냼()
			});
			DateTime value2 = settings.GetValue<DateTime>(new string[]
			{
				a.co.넌넄()
			});
			if (value == default(DateTime) || value2 == default(DateTime))
			{
				return report;
			}
			IBinanceFuturesTradingClient binanceFuturesTradingClient = this.ApiClient as IBinanceFuturesTradingClient;
			if (binanceFuturesTradingClient == null)
			{
				return report;
			}
			BinanceError binanceError;
			BinanceIncome[] array = binanceFuturesTradingClient.GetIncomeHistoryAsync(new BinanceIncomeHistoryQueryParams
			{
				StartTime = new long?(value.ToUnixMilliseconds()),
				EndTime = new long?(value2.ToUnixMilliseconds()),
				Limit = new int?(1000)
			}, BinanceRequestPriority.Normal, cancellationToken).GetResult(out binanceError);
			// A null or empty array yields an empty report.
			if (binanceError != null || array == null || array.Length == 0)
			{
				return report;
			}
			foreach (BinanceIncome binanceIncome in array)
			{
				DateTime dateTime = binanceIncome.Time.AsUnixMillisecondsToDateTime();
				ReportRow row = new ReportRow();
				row.AddCell(dateTime, new DateTimeFormattingDescription(dateTime));
				row.AddCell(binanceIncome.Type, null);
				row.AddCell(binanceIncome.Amount, null);
				row.AddCell(binanceIncome.Asset, null);
				row.AddCell(binanceIncome.Symbol, null);
				row.AddCell(binanceIncome.Info, null);
				row.AddCell(binanceIncome.TransactionId, null);
				row.AddCell(binanceIncome.TradeId, null);
				report.Rows.Add(row);
			}
			return report;
		}

		/// <summary>
		/// Processing is deferred to the buffered processor so the stream thread is not blocked,
		/// while the base handler still sees the message at once.
		/// </summary>
		public override void OnMessage(StreamMetadata stream, object message)
		{
			this.messageProcessor.Push(() => this.ProcessMessage(stream, message));
			base.OnMessage(stream, message);
		}

		/// <summary>
		/// Dispatches by message type. Account updates are applied only when their EventsRoute
		/// matches the configured route, and executions are filtered the same way in OnExecution.
		/// Balances and risk-level changes are not filtered, and other message types are ignored.
		/// </summary>
		private protected virtual void ProcessMessage(StreamMetadata stream, object message)
		{
			BinanceAccountUpdate binanceAccountUpdate;
			if ((binanceAccountUpdate = (message as BinanceAccountUpdate)) == null)
			{
				BinanceAccountBalance binanceAccountBalance;
				if ((binanceAccountBalance = (message as BinanceAccountBalance)) == null)
				{
					BinanceExecution binanceExecution;
					if ((binanceExecution = (message as BinanceExecution)) == null)
					{
						BinanceRiskLevelChange binanceRiskLevelChange;
						if ((binanceRiskLevelChange = (message as BinanceRiskLevelChange)) != null)
						{
							this.ProcessRiskLevelChange(binanceRiskLevelChange);
						}
						return;
					}
					// The trading log records the processor's buffer depth at each execution,
					// which shows how far processing lags behind the stream.
					Core.Instance.Loggers.Log($"{a.co.넌낽()}{a.co.넌냵()}{a.co.넌냚()}{this.messageProcessor.BufferDepth}", LoggingLevel.Trading, null);
					this.OnExecution(binanceExecution);
					return;
				}
				else
				{
					this.ProcessBalance(binanceAccountBalance);
				}
			}
			else if (base.Context.Settings.EventsRoute == binanceAccountUpdate.EventsRoute)
			{
				this.OnAccountUpdate(binanceAccountUpdate);
			}
		}

		/// <summary>
		/// Ignored until Connect has cached account info.
		/// </summary>
		private protected virtual void OnAccountUpdate(BinanceAccountUpdate update)
		{
			var accountInfo = base.Context.Cache.AccountInfo;
			if (accountInfo == null)
			{
				return;
			}
			accountInfo.UpdateBalances(update.Balances);
		}

		private void ProcessBalance(BinanceAccountBalance balance)
		{
			var accountInfo = base.Context.Cache.AccountInfo;
			if (accountInfo == null)
			{
				return;
			}
			accountInfo.UpdateBalance(balance);
		}

		private void ProcessRiskLevelChange(BinanceRiskLevelChange change)
		{
			// Risk-level changes reach the user as a refusal deal ticket whose message joins the
			// risk level and UniMmr.
			string title = loc._(a.co.넌냇(), null, a.co.넌넁());
			string message = change.RiskLevel + a.co.넌넏() + change.UniMmr;
			base.PushMessage(MessageDealTicket.CreateRefuseDealTicket(title, message));
		}

		/// <summary>
		/// Executions from another route are dropped so only this vendor's route updates the shared
		/// order cache; the execution type is used as the status passed to PushOrder.
		/// </summary>
		private protected virtual void OnExecution(BinanceExecution execution)
		{
			if (base.Context.Settings.EventsRoute != execution.EventsRoute)
			{
				return;
			}
			lock (this.ordersLock)
			{
				this.PushOrder(execution, execution.ExecutionType, false);
			}
		}

		/// <summary>
		/// Turns an order or execution plus a status into cache changes and platform messages;
		/// callers hold ordersLock. An empty status falls back to the order's own Status. The
		/// status picks a branch: opening adds the order to the cache, one of four closing statuses
		/// removes it with a close message, another status removes it with only a history message,
		/// and trade executions emit a trade. isSilent suppresses the history message in the
		/// closing branch.
		/// </summary>
		private protected void PushOrder(BinanceOrder order, string status, bool isSilent = false)
		{
			IDebugLogger debugLogger = base.Context.Logger;
			if (debugLogger != null)
			{
				debugLogger.Log($"{a.co.넌냧()}{a.co.넌냪()}{a.co.넌냟()}{order}{a.co.넌넑()}{status}");
			}
			MessageOpenOrder messageOpenOrder = null;
			MessageCloseOrder messageCloseOrder = null;
			MessageOrderHistory messageOrderHistory = null;
			MessageTrade messageTrade = null;
			string key = order.OrderId.ToString();
			if (string.IsNullOrEmpty(status))
			{
				status = order.Status;
			}
			string lastStatus;
			if (status == a.co.낭냀())
			{
				// An open event is dropped when the order's last recorded status is anything other
				// than the open status or a.co.넌낵(). This stops an open event arriving after a
				// fill or cancel from re-adding a closed order. The check only works while
				// RemoveStaleOrderStatuses has not yet pruned the entry.
				if (this.lastOrderStatuses.TryGetValue(key, out lastStatus) && lastStatus != a.co.낭냀() && lastStatus != a.co.넌낵())
				{
					return;
				}
				messageOpenOrder = Factory.낒(order);
				// For this order type the open-order message is forced to Opened regardless of
				// what the mapping produced.
				if (order.OrderType == a.co.낭낰())
				{
					messageOpenOrder.Status = OrderStatus.Opened;
				}
				// A history entry is produced only for the first open of an order; later open
				// events for a cached order just refresh the cache entry.
				if (!base.Context.Cache.Orders.ContainsKey(key))
				{
					messageOrderHistory = new MessageOrderHistory(messageOpenOrder);
				}
				base.Context.Cache.Orders[key] = order;
			}
			else if (status == a.co.낭낗() || status == a.co.낭냣() || status == a.co.낭냡() || status == a.co.낭낙())
			{
				messageOpenOrder = Factory.낒(order);
				messageCloseOrder = Factory.낿(order);
				// Close and open messages are emitted even when the order was not cached, but
				// history is added only for a cached order that is not silent, and only that order
				// is removed.
				if (base.Context.Cache.Orders.TryGetValue(key, out _))
				{
					if (!isSilent)
					{
						messageOrderHistory = Factory.낭(order);
					}
					base.Context.Cache.Orders.Remove(key);
				}
			}
			else if (status == a.co.낭냤())
			{
				if (base.Context.Cache.Orders.TryGetValue(key, out _))
				{
					messageOrderHistory = Factory.낭(order);
					base.Context.Cache.Orders.Remove(key);
				}
			}
			else if (status == a.co.낒낞())
			{
				// A trade status only has an effect for executions. A fully filled execution
				// status closes and removes the order, a partial one refreshes the cache entry,
				// and any other status leaves the cache untouched.
				BinanceExecution binanceExecution = order as BinanceExecution;
				if (binanceExecution != null)
				{
					messageTrade = Factory.낿(binanceExecution);
					messageOpenOrder = Factory.낒(binanceExecution);
					messageOrderHistory = Factory.낭((BinanceOrder)binanceExecution);
					if (((BinanceOrder)binanceExecution).Status == a.co.낭냕())
					{
						messageCloseOrder = Factory.낿((BinanceOrder)binanceExecution);
						base.Context.Cache.Orders.Remove(key);
					}
					else if (((BinanceOrder)binanceExecution).Status == a.co.낭냞())
					{
						base.Context.Cache.Orders[key] = binanceExecution;
					}
				}
			}
			// Records the order's own Status, not the status argument, which is what the
			// open-event guard above compares against.
			this.lastOrderStatuses.AddOrUpdate(key, order.Status, (k, v) => order.Status);
			// Called for every push, even when no history message exists, so it still toggles the
			// recent-event set for this order and status.
			bool isNewEvent = this.IsNewOrderEvent(order.OrderId.ToString(), status);
			if (messageOpenOrder != null)
			{
				IDebugLogger debugLogger2 = base.Context.Logger;
				if (debugLogger2 != null)
				{
					debugLogger2.Log(a.co.넌났() + messageOpenOrder.Format());
				}
				base.PushMessage(messageOpenOrder);
			}
			if (messageCloseOrder != null)
			{
				IDebugLogger debugLogger3 = base.Context.Logger;
				if (debugLogger3 != null)
				{
					debugLogger3.Log(a.co.넌낡() + messageCloseOrder.OrderId);
				}
				// Closed ids are kept in 낙.VendorCache.ClosedOrders so CheckOrders does not
				// re-open an order the exchange still lists briefly after it closed.
				낙.VendorCache.ClosedOrders.Add(messageCloseOrder.OrderId);
				base.PushMessage(messageCloseOrder);
			}
			// History is sent only when IsNewOrderEvent accepted the pair, so an identical order
			// id and status pushed twice within five minutes yields one history entry.
			if (messageOrderHistory != null && isNewEvent)
			{
				base.PushMessage(messageOrderHistory);
			}
			if (messageTrade != null)
			{
				IDebugLogger debugLogger4 = base.Context.Logger;
				if (debugLogger4 != null)
				{
					debugLogger4.Log($"{a.co.넌냧()}{messageTrade}");
				}
				base.PushMessage(messageTrade);
			}
		}

		/// <summary>
		/// Runs every five minutes and marks the vendor disconnected when the stream cannot
		/// reconnect.
		/// </summary>
		private void CheckAccountStream(CancellationToken token)
		{
			BinanceError binanceError;
			this.AccountStreamProcessor.Connect(token, out binanceError);
			if (binanceError != null)
			{
				this.MarkDisconnected();
			}
		}

		/// <summary>
		/// Runs every minute under orderEventsLock; events older than five minutes are removed so
		/// the same order and status can again count as new. Exceptions are logged so the repeater
		/// keeps running.
		/// </summary>
		private void RemoveExpiredOrderEvents(CancellationToken token)
		{
			try
			{
				lock (this.orderEventsLock)
				{
					// The expired events are copied to a list first because a HashSet cannot be
					// modified while it is being enumerated.
					foreach (OrderEvent item in (from o in this.recentOrderEvents
					where o.IsExpired()
					select o).ToList<OrderEvent>())
					{
						this.recentOrderEvents.Remove(item);
					}
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, null, LoggingLevel.System, null);
			}
		}

		/// <summary>
		/// Drops recorded statuses for orders no longer in Context.Cache.Orders;
		/// ConcurrentDictionary allows collecting keys while other threads write. After removal
		/// PushOrder has no prior status to compare for those orders.
		/// </summary>
		private void RemoveStaleOrderStatuses(CancellationToken token)
		{
			try
			{
				List<string> list = new List<string>();
				foreach (KeyValuePair<string, string> keyValuePair in this.lastOrderStatuses)
				{
					if (!base.Context.Cache.Orders.ContainsKey(keyValuePair.Key))
					{
						list.Add(keyValuePair.Key);
					}
				}
				foreach (string key in list)
				{
					string text;
					this.lastOrderStatuses.TryRemove(key, out text);
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, null, LoggingLevel.System, null);
			}
		}

		/// <summary>
		/// Reconciles the cache with the exchange's open orders. Ids open on the exchange but not
		/// cached are pushed as open, unless already recorded as closed. Cached ids missing from
		/// the exchange are queried one by one. A query error, a null answer or a still-open status
		/// leaves the cached order alone. Any other answer emits an open-order message and closes
		/// the order with history; an exception closes it silently.
		/// </summary>
		private void CheckOrders(CancellationToken token)
		{
			// Log prefix including the thread id, so overlapping runs can be told apart in the
			// debug log.
			string str = $"{a.co.넌낲()}{Environment.CurrentManagedThreadId}{a.co.낒낥()}";
			IDebugLogger logger = base.Context.Logger;
			try
			{
				if (logger != null)
				{
					logger.Log(str + a.co.넌낕());
				}
				BinanceError binanceError;
				IList<BinanceOrder> source = this.GetOpenOrders(BinanceRequestPriority.Normal, token, out binanceError);
				Dictionary<string, BinanceOrder> dictionary = (source != null) ? source.ToDictionary((BinanceOrder o) => o.OrderId.ToString(), (BinanceOrder o) => o) : null;
				if (logger != null)
				{
					logger.Log($"{str}{a.co.넌낢()}{dictionary?.Count}");
				}
				// A failed fetch returns null and ends the run, because an empty comparison would
				// make every cached order look missing.
				if (dictionary == null)
				{
					return;
				}
				// Order: set differences are taken once, before any push, so orders added or
				// closed while the job runs are handled on the next run.
				string[] array = dictionary.Keys.Except(base.Context.Cache.Orders.Keys).ToArray<string>();
				string[] array2 = base.Context.Cache.Orders.Keys.Except(dictionary.Keys).ToArray<string>();
				if (array.Any<string>())
				{
					lock (this.ordersLock)
					{
						if (logger != null)
						{
							logger.Log($"{str}{a.co.냽()}{array.Length}{a.co.넌낶()}{string.Join(a.co.냑(), array)}");
						}
						foreach (string text in array)
						{
							try
							{
								BinanceOrder binanceOrder;
								if (낙.VendorCache.ClosedOrders.Contains(text) || !dictionary.TryGetValue(text, out binanceOrder))
								{
									continue;
								}
								this.PushOrder(binanceOrder, a.co.낭냀(), false);
							}
							catch (Exception value)
							{
								if (logger != null)
								{
									logger.Log(str + a.co.넌낾() + value.GetFullMessageRecursive());
								}
							}
						}
					}
				}
				if (array2.Any<string>())
				{
					if (logger != null)
					{
						logger.Log($"{str}{a.co.냽()}{array2.Length}{a.co.넌낓()}{string.Join(a.co.냑(), array2)}");
					}
					foreach (string key in array2)
					{
						BinanceOrder binanceOrder2;
						if (base.Context.Cache.Orders.TryGetValue(key, out binanceOrder2))
						{
							if (logger != null)
							{
								logger.Log($"{str}{a.co.넌낻()}{binanceOrder2}");
							}
							// Starts silent; it becomes non-silent only when the query shows the
							// order is no longer open. A query that throws therefore removes the
							// order from the cache without a history message.
							bool isSilent = true;
							try
							{
								BinanceError queryError;
								BinanceOrder binanceOrder3 = this.ApiClient.QueryOrder(new BinanceOrderQueryParams
								{
									Symbol = binanceOrder2.Symbol,
									OrderId = new long?(binanceOrder2.OrderId),
									IsIsolated = binanceOrder2.IsIsolated,
									OrderType = binanceOrder2.OrderType
								}, BinanceRequestPriority.High, token).GetResult(out queryError);
								if (queryError != null)
								{
									if (logger != null)
									{
										logger.Log($"{str}{a.co.넌냐()}{queryError}");
									}
									// continue skips the PushOrder below, so a failed query leaves
									// the order cached for the next run.
									continue;
								}
								if (binanceOrder3 == null)
								{
									if (logger != null)
									{
										logger.Log(str + a.co.넌냝());
									}
									continue;
								}
								if (logger != null)
								{
									logger.Log($"{str}{a.co.넌냜()}{binanceOrder3}");
								}
								string status = binanceOrder3.Status;
								if (status == a.co.낭냀() || status == a.co.넌낵() || status == a.co.낭냞())
								{
									if (logger != null)
									{
										logger.Log($"{str}{a.co.넌냻()}{binanceOrder3}");
									}
									continue;
								}
								binanceOrder2 = binanceOrder3;
								// The queried order replaces the cached copy, so the final
								// open-order message and the close carry the exchange's final
								// fields.
								base.PushMessage(Factory.낒(binanceOrder2));
								isSilent = false;
							}
							catch (Exception value2)
							{
								if (logger != null)
								{
									logger.Log(str + a.co.넌냁() + value2.GetFullMessageRecursive());
								}
							}
							lock (this.ordersLock)
							{
								this.PushOrder(binanceOrder2, a.co.낭냣(), isSilent);
							}
						}
					}
				}
			}
			finally
			{
				if (logger != null)
				{
					logger.Log(str + a.co.넌냱());
				}
			}
		}

		/// <summary>
		/// Feeds every ticker whose symbol is cached into the cross-rate table as a base/quote
		/// price; unknown symbols are skipped, and nothing happens when the price source yields no
		/// data.
		/// </summary>
		private protected void UpdateCrossRates(CancellationToken token)
		{
			BinanceSymbolPriceTicker[] prices;
			if (!base.Context.Cache.SymbolPriceSource.TryGetData(out prices, token))
			{
				return;
			}
			foreach (BinanceSymbolPriceTicker binanceSymbolPriceTicker in prices)
			{
				BinanceSymbol bSymbol;
				if (base.Context.Cache.Symbols.TryGetValue(binanceSymbolPriceTicker.Symbol, out bSymbol))
				{
					base.Context.Cache.CrossRate.ProcessPrice(bSymbol.BaseAsset, bSymbol.QuoteAsset, (double)binanceSymbolPriceTicker.Price);
				}
			}
		}

		/// <summary>
		/// Link action for the amount setting; non-double items are ignored.
		/// </summary>
		private protected static void SetAmountToMaximum(object item)
		{
			SettingItemDouble settingItemDouble = item as SettingItemDouble;
			if (settingItemDouble == null)
			{
				return;
			}
			settingItemDouble.Value = settingItemDouble.Maximum;
		}

		/// <summary>
		/// Decides whether an order-id and status pair should produce a history message. Two
		/// statuses are always new. Otherwise the set works as a toggle: the first occurrence is
		/// stored and returns true, and an identical second occurrence removes the entry and
		/// returns false. A third occurrence within five minutes therefore counts as new again.
		/// </summary>
		private bool IsNewOrderEvent(string orderId, string status)
		{
			if (status == a.co.넌냠() || status == a.co.낒낞())
			{
				return true;
			}
			OrderEvent value = new OrderEvent(orderId, status);
			lock (this.orderEventsLock)
			{
				if (this.recentOrderEvents.Contains(value))
				{
					this.recentOrderEvents.Remove(value);
					return false;
				}
				this.recentOrderEvents.Add(value);
				return true;
			}
		}

		/// <summary>
		/// Maps an exchange rate-limit interval string to one of three base periods; period is left
		/// at Tick when the mapping fails.
		/// </summary>
		internal static bool TryGetBasePeriod(string interval, out BasePeriod period)
		{
			period = BasePeriod.Tick;
			if (interval == a.co.넌낔())
			{
				period = BasePeriod.Second;
				return true;
			}
			if (interval == a.co.넌냩())
			{
				period = BasePeriod.Minute;
				return true;
			}
			if (interval == a.co.넌냗())
			{
				period = BasePeriod.Day;
				return true;
			}
			Core.Instance.Loggers.Log(a.co.넌냿() + interval + a.co.냯(), LoggingLevel.Trading, null);
			return false;
		}

		/// <summary>
		/// Maps two deposit status codes to display names and passes any other code through
		/// unchanged.
		/// </summary>
		internal static string GetDepositStatusName(string status)
		{
			string result;
			if (!(status == a.co.넌낫()))
			{
				if (status == a.co.넌넊())
				{
					result = a.co.넌냒();
				}
				else
				{
					result = status;
				}
			}
			else
			{
				result = a.co.넌냃();
			}
			return result;
		}

		/// <summary>
		/// Maps withdrawal status codes "0" to "6" to display names; codes "3" and the second
		/// deposit code share one name. Any other code is shown as received.
		/// </summary>
		internal static string GetWithdrawStatusName(string status)
		{
			string result;
			switch (status)
			{
			case "5":
				result = a.co.넌넇();
				break;
			case "3":
				result = a.co.넌냒();
				break;
			case "1":
				result = a.co.넌냾();
				break;
			case "6":
				result = a.co.넌낖();
				break;
			case "0":
				result = a.co.넌넃();
				break;
			case "4":
				result = a.co.넌냔();
				break;
			case "2":
				result = a.co.넌냦();
				break;
			default:
				result = status;
				break;
			}
			return result;
		}

		/// <summary>
		/// Null unless Connect created it, and GetAccountOperations checks for that null.
		/// </summary>
		private 낙.WalletTransferOperation accountOperationHandler;

		/// <summary>
		/// Recent order-id and status pairs used by IsNewOrderEvent; guarded by orderEventsLock and
		/// pruned every minute.
		/// </summary>
		private readonly HashSet<OrderEvent> recentOrderEvents;

		private readonly object orderEventsLock;

		/// <summary>
		/// Held around every PushOrder call so cache updates and messages for one order are not
		/// interleaved between the stream, REST responses and CheckOrders.
		/// </summary>
		private readonly object ordersLock;

		/// <summary>
		/// Last Status seen for each order id, written by PushOrder and pruned by
		/// RemoveStaleOrderStatuses.
		/// </summary>
		private readonly ConcurrentDictionary<string, string> lastOrderStatuses;

		private readonly ActionBufferedProcessor messageProcessor;

		/// <summary>
		/// Set key for recent order events. Equality and hashing use only the order id and status,
		/// so a freshly created event finds an older stored one, while createdUtc only drives
		/// expiry.
		/// </summary>
		private readonly struct OrderEvent : IEquatable<OrderEvent>
		{
			public OrderEvent(string orderId, string status)
			{
				this.createdUtc = Core.Instance.TimeUtils.DateTimeUtcNow;
				this.orderId = orderId;
				this.status = status;
			}

			public bool IsExpired()
			{
				// Uses the platform clock, the same source as the constructor, so age is measured
				// consistently.
				return Core.Instance.TimeUtils.DateTimeUtcNow - this.createdUtc > OrderEvent.Lifetime;
			}

			public bool Equals(OrderEvent other)
			{
				return string.Equals(this.orderId, other.orderId, StringComparison.InvariantCulture) && string.Equals(this.status, other.status, StringComparison.InvariantCulture);
			}

			public override bool Equals(object obj)
			{
				if (obj is OrderEvent)
				{
					OrderEvent other = (OrderEvent)obj;
					return this.Equals(other);
				}
				return false;
			}

			/// <summary>
			/// Hashes with the same invariant-culture comparer that Equals uses, so equal events
			/// always hash alike.
			/// </summary>
			public override int GetHashCode()
			{
				HashCode hashCode = default(HashCode);
				hashCode.Add(this.orderId, StringComparer.InvariantCulture);
				hashCode.Add(this.status, StringComparer.InvariantCulture);
				return hashCode.ToHashCode();
			}

			private readonly DateTime createdUtc;

			private readonly string orderId;

			private readonly string status;

			/// <summary>
			/// Events expire after five minutes, which bounds how long the toggle in
			/// IsNewOrderEvent suppresses a repeat.
			/// </summary>
			private static readonly TimeSpan Lifetime = TimeSpan.FromMinutes(5.0);
		}
	}
}
