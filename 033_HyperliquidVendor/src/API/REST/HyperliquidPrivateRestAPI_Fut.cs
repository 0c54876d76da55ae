/*
 * Keeps a live picture of a Hyperliquid perpetual-futures account (open orders, positions, margin
 * summaries and balances) and places, cancels and re-levers orders. Initialize subscribes to the
 * user's socket channels and then seeds the shared dictionaries from REST info snapshots.
 * OnSocketMessage then applies each push to those dictionaries and raises the matching events.
 * Order pushes, order placement and cancellation all run under _ordersBusyObjectFut, so a push for
 * an order waits until the REST call that created it has finished its bookkeeping. A timer counter
 * triggers a balance refresh after live fills arrive or every 30 ticks.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using HyperliquidVendor.API.REST.Responses;
using HyperliquidVendor.API;

namespace HyperliquidVendor.API.REST
{
	/// <summary>
	/// Main API client for interacting Hyperliquid Rest API
	/// </summary>
	internal class HyperliquidPrivateRestAPI_Fut : HyperliquidPrivateRestAPI
	{
		private const string ExchangeRequestType = "exchange";
		/// <summary>
		/// Timer ticks since the last balance refresh; OnTimerElapsed resets it to 0 on each
		/// refresh.
		/// </summary>
		private int orderCount;
		/// <summary>
		/// Set when a non-snapshot fill push arrives and cleared by the next timer tick, which
		/// refreshes balances.
		/// </summary>
		private bool tradesReceived;

		#region Constants
		public const int DefaultOrdersLimit = 2000;
		#endregion
		#region Properties

		/// <summary>
		/// Known live orders keyed by Oid; entries leave on a Canceled, Filled or Rejected push.
		/// </summary>
		public readonly ConcurrentDictionary<long, HyperliquidOrder> OrdersFutures;
		/// <summary>
		/// Orders first seen on the open-orders channel with an id not in OrdersFutures; an
		/// exercise event with the same Oid moves them into OrdersFutures.
		/// </summary>
		private readonly ConcurrentDictionary<long, HyperliquidOrder> _cancelllingOrdersFutures;
		/// <summary>
		/// Open positions keyed by symbol name, replaced wholesale on each positions push.
		/// </summary>
		public readonly ConcurrentDictionary<string, HyperliquidPosition> PositionsFutures;

		public HyperliquidAccountMarginSummary AccountMarginSummary { get; set; }

		public HyperliquidAccountMarginSummary AccountCrossMarginSummary { get; set; }

		/// <summary>
		/// Shared lock for order placement, cancellation and order-related socket handling.
		/// </summary>
		private readonly object _ordersBusyObjectFut;
		#endregion

		#region Events (Orders, Balances, Positions, Trades etc.)
		public event SymbolLeverageUpdateHandler OnSymbolLeverageUpdate;

		public event OrderUpdateHandler OnOrderUpdate;

		public event PositionUpdateHandler OnPositionUpdate;

		public event MarginSummaryUpdateHandler OnMarginSummaryUpdate;

		public event BalanceUpdateHandler OnBalanceUpdate;

		public event TradeHandler OnTrade;
		#endregion

		#region Ctor/Initialization

		public HyperliquidPrivateRestAPI_Fut(HyperliquidAPICredentials credentials) : base(credentials)
		{
			OrdersFutures = new ConcurrentDictionary<long, HyperliquidOrder>();
			_cancelllingOrdersFutures = new ConcurrentDictionary<long, HyperliquidOrder>();
			PositionsFutures = new ConcurrentDictionary<string, HyperliquidPosition>();
			_ordersBusyObjectFut = new object();
		}

		/// <summary>
		/// Initializes the client, subscribes to the user channels and loads open orders, margin and positions.
		/// </summary>
		/// <returns></returns>
		public override bool Initialize(IProgress<string> progress, CancellationToken cancellationToken, out string? error)
		{
			// If the base setup fails, no channel is subscribed and nothing is loaded.
			if(base.Initialize(progress, cancellationToken, out error) == false)
				return false;
            // Subscribing before the snapshot loads means pushes may already be written while they
            // run; the TryAdd calls below leave any such entry in place.
            Subscribe(new HyperliquidSubscription(Exchange.WssExercise, Config.User), true);
            Subscribe(new HyperliquidSubscription(Exchange.WssOpenOrders, Config.User), true);
            Subscribe(new HyperliquidSubscription(Exchange.WssPositions, Config.User), true);
            Subscribe(new HyperliquidSubscription(Exchange.WssUserFill, Config.User), true);

            // Any error aborts initialization before the margin summary and positions are loaded.
            var openOrders = AllOpenOrders(cancellationToken, out error);

			if(string.IsNullOrEmpty(error) == false)
				return false;

			foreach(var ord in openOrders)
				OrdersFutures.TryAdd(ord.Oid, ord);

			var marginSummary = GetUserMarginSummary(cancellationToken, out error);
			if(string.IsNullOrEmpty(error) == false)
				return false;

			AccountMarginSummary = marginSummary.MarginSummary;
			AccountCrossMarginSummary = marginSummary.CrossMarginSummary;
			
			// TryAdd keeps the first position on a duplicate symbol name.
			foreach(var pos in marginSummary.AssetPositions)
				PositionsFutures.TryAdd(pos.Position.SymbolName, pos.Position);

			return true;
		}
		#endregion

		#region REST data requests/responses

		internal HyperliquidBalance[] GetBalances(CancellationToken cancellationToken, out string? message)
		{
			var request = new HyperliquidUserPerpStablecoinInfoRequest(Config.User);
			rateLimiter.Wait(request.RateWeight, cancellationToken);
			var response = SendRequest<HyperliquidUserPerpStablecoinInfo>(Config.RestEndpoint + Exchange.InfoEndpoint, request, cancellationToken);
			message = response.Message;

			// A missing payload gives an empty array; callers detect failure through message, not
			// through the array.
			if(response.Data == null || response.Data.Balances == null)
				return new HyperliquidBalance[0];
			else
				return response.Data.Balances;
		}

		/// <summary>
		/// Returns information about a user's futures account, including positions and margin usage.
		/// </summary>
		/// <param name="cancellationToken"></param>
		/// <param name="message"></param>
		/// <returns></returns>
		internal HyperliquidUserPerpsAccountInfo GetUserMarginSummary(CancellationToken cancellationToken, out string? message)
		{
			var request = new HyperliquidUserPerpsAccountInfoRequest(Config.User);
			rateLimiter.Wait(request.RateWeight, cancellationToken);
			var response = SendRequest<HyperliquidUserPerpsAccountInfo>(Config.RestEndpoint + Exchange.InfoEndpoint, request, cancellationToken);
			message = response.Message;
			// Data may be null when message carries an error, so callers must check message first.
			return response.Data;
		}

		/// <summary>
		/// Returns open orders for user
		/// </summary>
		/// <param name="cancellationToken"></param>
		/// <param name="message"></param>
		/// <returns>The open orders of the user.</returns>
		HyperliquidOrder[] AllOpenOrders(CancellationToken cancellationToken, out string? message)
		{
			var request = new HyperliquidOpenOrdersRequest(Config.User);
			rateLimiter.Wait(request.RateWeight, cancellationToken);
			var response = SendRequest<HyperliquidOrder[]>(Config.RestEndpoint + Exchange.InfoEndpoint, request, cancellationToken);
			message = response.Message;

			if(response.Data == null)
				return new HyperliquidOrder[0];

			// The limiter is charged a second time once the result size is known, with
			// IncrementCount set by integer division: 45 orders gives 2, 19 gives 0.
			request.IncrementCount = response.Data.Length / 20;
			rateLimiter.Wait(request.RateWeight, cancellationToken);

			return response.Data;
		}

		public HyperliquidOrder[] GetFrontendOpenOrders(CancellationToken cancellationToken, out string? message)
		{
			var openOrders = new List<HyperliquidOrder>();
			var request = new FrontendOpenOrdersRequest(Config.User);
			rateLimiter.Wait(request.RateWeight, cancellationToken);
			var response = SendRequest<HyperliquidFrontendOpenOrder[]>(Config.RestEndpoint + Exchange.InfoEndpoint, request, cancellationToken);
			message = response.Message;

			if(response.Data == null)
				return new HyperliquidOrder[0];

			// Each frontend entry is unwrapped to its Order, so only that part reaches the caller.
			foreach(var openorder in response.Data)
				openOrders.Add(openorder.Order);

            request.IncrementCount = openOrders.Count / 20;
			rateLimiter.Wait(request.RateWeight, cancellationToken);

			return openOrders.ToArray();
		}

		/// <summary>
		/// Returns the user's fills in the given time range.
		/// </summary>
		/// <param name="cancellationToken"></param>
		/// <param name="message"></param>
		/// <returns></returns>
		public HyperliquidFill[] GetUserFillsByTime(DateTime start, DateTime end, CancellationToken cancellationToken, out string? message)
		{
			// new DateTimeOffset(DateTime) treats Unspecified and Local kinds as local time, so
			// the Kind of start and end changes the millisecond bounds sent.
			var request = new HyperliquidUserFillsByTimeRequest(Config.User, new DateTimeOffset(start).ToUnixTimeMilliseconds(), new DateTimeOffset(end).ToUnixTimeMilliseconds());
			rateLimiter.Wait(request.RateWeight, cancellationToken);
			var response = SendRequest<HyperliquidFill[]>(Config.RestEndpoint + Exchange.InfoEndpoint, request, cancellationToken);
            // Any non-empty message is treated as failure and yields an empty array; on success
            // message is null.
            if(response == null || string.IsNullOrEmpty(response.Message) == false)
            {
                message = response?.Message;
                return new HyperliquidFill[0];
            }
            else
                message = null;

            request.IncrementCount = response.Data.Length / 20;
			rateLimiter.Wait(request.RateWeight, cancellationToken);
			return response.Data;
		}

		#endregion

		#region Actions

		internal string? PostNewOrder(int assetIndex, string? orderType, bool isBuy, string price, string size, string clientOrderId, string tif, bool reduceOnly, CancellationToken cancellationToken, out string? error)
		{
			// Market orders are sent with the limit type, so the caller's price is what bounds the
			// fill.
			var orderType2 = orderType == Exchange.Market ? Exchange.Limit : orderType;

			var request = new HyperliquidPlaceOrderRequest(Config.SecretKey, assetIndex, orderType2, isBuy, price, size, clientOrderId, tif, Exchange.Default, reduceOnly);

            rateLimiter.Wait(request.RateWeight, cancellationToken);
            // Holding the lock across the send and the bookkeeping makes an open-orders push for
            // this id wait, so it then finds the id in OrdersFutures and updates it instead of
            // parking it in _cancelllingOrdersFutures.
            lock(_ordersBusyObjectFut)
			{
				var response = SendRequest<HyperliquidExchangeResponse>(Config.RestEndpoint + Exchange.ExchangeEndpoint, request, cancellationToken);
				if(response == null || response.Data == null)
				{
					error = Exchange.ResponseError;
					return null;
				}

				if(response.Data.IsSuccess == true)
				{
					error = null;

					if(orderType == Exchange.Market)
					{
						// For market orders the success message is parsed as the order id; a
						// non-numeric message makes long.Parse throw inside the lock.
						var id = long.Parse(response.Data.Message);

						if(OrdersFutures.TryGetValue(id, out var order) == false)
							OrdersFutures[id] = order = new HyperliquidOrder()
							{
								Oid = id
							};

						order.Tif = tif;
						order.OrderType = Exchange.Market;
					}

					// Every successful placement returns the message text with error set to null.
					return response.Data.Message;
				}

				// On rejection the exchange's own message becomes the error.
				error = response.Data.Message;
				return null;
            }
        }

        internal void CancelOrder(long orderId, int assetIndex, CancellationToken cancellationToken, out string? error)
		{
			// Only reports the result; the order leaves OrdersFutures when the open-orders push
			// reports it Canceled.
			var request = new HyperliquidCancelOrderRequest(Config.SecretKey, orderId, assetIndex);

			lock(_ordersBusyObjectFut)
			{
				rateLimiter.Wait(request.RateWeight, cancellationToken);
				var response = SendRequest<HyperliquidExchangeResponse>(Config.RestEndpoint + Exchange.ExchangeEndpoint, request, cancellationToken);

				error = null;

				if(response == null || response.Data == null)
					error = Exchange.CancelOrderResponseError;
				else if(response.Data.IsSuccess == false)
					error = response.Data.Message;
			}
		}

		internal string? GetLeverage(string symbolName, out string? error, CancellationToken cancellationToken)
		{
			// An unknown symbol fails before any request is sent.
			if(SymbolProvider.TryGetSymbol(symbolName, out var symbol) == false)
			{
				error = Exchange.ProviderErrorSymbol;
				return null;
			}

			var request = new HyperliquidUserAssetMarginRequest();
			rateLimiter.Wait(request.RateWeight, cancellationToken);
			var response = SendRequest<Dictionary<string, string>>(Config.RestEndpoint + Exchange.InfoEndpoint, request, cancellationToken);

			if(response == null || response.Data == null)
			{
				error = Exchange.CancelOrderResponseError;
				return null;
			}

			// The response dictionary is keyed by symbol.Name, and its string value is returned as
			// is.
			if(response.Data.TryGetValue(symbol.Name, out var leverage) == false)
			{
				error = Exchange.NotContainsKey;
				return null;
			}

			error = null;
			return leverage;
		}

		/// <summary>
		/// Failures go to onError rather than a return value; a null onError drops them.
		/// </summary>
		internal void UpdateLeverage(string symbolName, int? leverage, string type, CancellationToken cancellationToken, Action<string>? onError)
		{
			if(SymbolProvider.TryGetSymbol(symbolName, out var symbol) == false)
			{
				onError?.Invoke(Exchange.ProviderErrorSymbol);
				return;
			}

			// A missing type or leverage falls back to the symbol's current LeverageInfo, so
			// calling with both omitted resends the stored setting.
			if(string.IsNullOrEmpty(type))
				type = symbol.LeverageInfo.Type;

			if(leverage.HasValue == false)
				leverage = symbol.LeverageInfo.Value;

			// Lower-casing makes "Cross" and "CROSS" match; any other type is sent as not cross.
			var isCross = type.ToLower() == Exchange.Cross;
			var request = new HyperliquidUpdateLeverageRequest(Config.SecretKey, symbol.Index, leverage.Value, isCross);
			rateLimiter.Wait(request.RateWeight, cancellationToken);
			var response = SendRequest<HyperliquidExchangeResponse>(Config.RestEndpoint + Exchange.ExchangeEndpoint, request, cancellationToken);

			if(response == null || response.Data == null)
			{
				onError?.Invoke(Exchange.ResponseError2);
				return;
			}

			// After any non-null response the leverage is read back, and that value, not the
			// requested one, is stored on the symbol and announced.
			var lvr = GetLeverageInfo(symbol.Name, cancellationToken, out var err);

			if(string.IsNullOrEmpty(err) == false)
			{
				onError?.Invoke(err);
				return;
			}

			symbol.LeverageInfo = lvr;
			OnSymbolLeverageUpdate?.Invoke(symbol);
		}
		#endregion

		#region Private auxiliary methods
		protected override void OnSocketMessage(JToken data, string channel)
		{
			// The base handler runs first for every channel; the cases below add futures-specific
			// state.
			base.OnSocketMessage(data, channel);
			switch(channel)
			{
				case Exchange.WssExercise:
					// Only events whose Oid is parked in _cancelllingOrdersFutures are handled
					// here: the parked order is updated, moved into OrdersFutures and announced;
					// all other ids are ignored.
					var orderEvents = data.ToObject<HyperliquidOrderEvents>();

					lock(_ordersBusyObjectFut)
					{
						foreach(var item in orderEvents.Orders)
							if(_cancelllingOrdersFutures.TryRemove(item.Oid, out var pending) == true)
							{
								pending.Update(item);
								OrdersFutures[pending.Oid] = pending;
								OnOrderUpdate?.Invoke(pending.SymbolName, pending);
							}
					}
					break;
				case Exchange.WssOpenOrders:
					var orders = data.ToObject<HyperliquidOrderUpdate[]>();

					lock(_ordersBusyObjectFut)
					{
						foreach(var ord in orders)
						{
							// A rejection is reported through the OrdersFutures copy if there is
							// one, else the parked copy; if neither exists, control falls through
							// and the order is parked below.
							if(ord.Status == Exchange.Rejected)
							{
								OrdersFutures.TryRemove(ord.OrderInfo.Id, out var order2);
								_cancelllingOrdersFutures.TryRemove(ord.OrderInfo.Id, out var order3);

								if(order2 != null)
								{
									order2.Update(ord);
									OnOrderUpdate?.Invoke(order2.SymbolName, order2);
									continue;
								}

								if (order3 != null)
								{
									order3.Update(ord);
									OnOrderUpdate?.Invoke(order3.SymbolName, order3);
									continue;
								}
							}

							// An unknown id is parked silently with no event; a known id is
							// updated, dropped from both maps on Canceled or Filled, and announced
							// with its final state.
							if(!OrdersFutures.TryGetValue(ord.OrderInfo.Id, out var update))
								_cancelllingOrdersFutures[ord.OrderInfo.Id] = update = new HyperliquidOrder(ord);
							else
							{
								update.Update(ord);
								if (ord.Status == Exchange.Canceled || ord.Status == Exchange.Filled)
                                {
                                    OrdersFutures.TryRemove(ord.OrderInfo.Id, out var removed);
                                    _cancelllingOrdersFutures.TryRemove(ord.OrderInfo.Id, out removed);
                                }
                                OnOrderUpdate?.Invoke(update.SymbolName, update);
                            }
						}
					}
					break;

				case Exchange.WssPositions:
                    var accountInfo = data.ToObject<HyperliquidPerpsAccountInfo>();
					// Stored positions missing from the push are flagged closed and announced.
					// E.g. stored BTC and ETH with a push holding only ETH: BTC fires closed, ETH
					// fires once stale then once with new data, and BTC is removed below.
					foreach(var pos in PositionsFutures)
					{
						pos.Value.IsClosed = !accountInfo.AccountInfo.AssetPositions.Any(x => x.Position.SymbolName == pos.Key);
						OnPositionUpdate?.Invoke(pos.Value);
					}

					foreach(var pos in accountInfo.AccountInfo.AssetPositions)
					{
						pos.Position.IsClosed = false;
						PositionsFutures[pos.Position.SymbolName] = pos.Position;
						OnPositionUpdate?.Invoke(pos.Position);
					}

					// Runs after the replacement loop, so only positions absent from the push are
					// still flagged closed.
					var toRemove = PositionsFutures.Where(x => x.Value.IsClosed).Select(x => x.Key);

					foreach(var key in toRemove)
						PositionsFutures.TryRemove(key, out var p);

					AccountMarginSummary = accountInfo.AccountInfo.MarginSummary;
					AccountCrossMarginSummary = accountInfo.AccountInfo.CrossMarginSummary;

					OnMarginSummaryUpdate?.Invoke(accountInfo.AccountInfo.MarginSummary, accountInfo.AccountInfo.CrossMarginSummary);
					break;
				case Exchange.WssUserFill:
					var trades = data.ToObject<HyperliquidUserFills>();
					// Snapshot pushes are skipped so earlier fills are not raised again; a null
					// flag counts as live.
					if (trades.IsSnapshot == null || trades.IsSnapshot == false)
					{
						foreach (var trade in trades.Trades)
							OnTrade?.Invoke(trade);
						tradesReceived = true;
					}
					break;
			}
		}
		protected override void OnTimerElapsed(object o)
		{
			orderCount++;
			// Without fills the refresh happens on every 30th tick; a live fill brings it forward
			// to the next tick, and either way the counter restarts.
			if (tradesReceived || orderCount >= 30)
			{
                // The refresh runs on the thread pool and is not awaited, so the tick returns at
                // once.
                Task.Run(RefreshBalances);
                orderCount = 0;
				if (tradesReceived)
					tradesReceived = false;
			} 
		}

		private void RefreshBalances(CancellationToken cancellationToken)
		{
			// A fetch error is dropped silently with no event; a missing payload with no message
			// still raises the event with an empty array.
			var balances = GetBalances(cancellationToken, out var err);
			if(string.IsNullOrEmpty(err) == false)
				return;

			OnBalanceUpdate?.Invoke(balances);
		}
		/// <summary>
		/// Parameterless overload so the method group fits Task.Run's Action.
		/// </summary>
		private void RefreshBalances()
		{
			RefreshBalances(CancellationToken.None);
        }
        #endregion
    }
}
