/*
 * Turns a socket connector into blocking request/response calls and push-event notifications for a
 * protocol built on ProtoOA messages. Each request takes a fresh id from a process-wide counter
 * and registers a ResponseWaiter under that id. The message is then sent, and the calling thread
 * blocks until the receive handler stores the reply carrying the same id on that waiter. The
 * waiters dictionary is the state shared between request threads and the receive handler, and it
 * is only touched under one lock. Connect must run before any request because it creates the
 * connector and starts a five-second heartbeat; Disconnect stops the heartbeat and drops the
 * connector.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using miriNex.ProtoFiles;

namespace miriNexV20Vendor
{
	internal sealed class miriNexClient
	{
		/// <summary>
		/// Supplies the host and port that Connect passes to the connector.
		/// </summary>
		private readonly miriNexServerConnectionSettings connectionSettings;
		private readonly string clientId;
		/// <summary>
		/// Null until Connect runs and again after Disconnect. OnHeartBeat guards against null, but
		/// SendRequest and IsSessionActive do not, so they need a live connection.
		/// </summary>
		private miriNexConnector connector;
		/// <summary>
		/// Static, so ids are unique across every client instance in the process rather than per
		/// connection. The first id handed out is "1".
		/// </summary>
		private static long clientMsgIdCounter = 0;
		/// <summary>
		/// Pending requests keyed by their clientMsgId string. Connector_DataReceived removes an
		/// entry as soon as its reply arrives, so each id is matched at most once.
		/// </summary>
		private readonly Dictionary<string, ResponseWaiter> waiters;
		/// <summary>
		/// Serialises access to waiters between request threads and the receive handler.
		/// </summary>
		private readonly object loker;
		private Timer heartBeatTimer;

		/// <summary>
		/// Push events are raised from Connector_DataReceived after any waiter with a matching id
		/// has been resolved. A reply to a request can therefore both complete its waiter and raise
		/// one of these events.
		/// </summary>
		public event Action<ProtoOASpotEvent> OnSpot;
		public event Action<ProtoOADepthEvent> OnDepth;
		public event Action<ProtoOAExecutionEvent> OnExcecution;
		public event Action<ProtoOAOrderErrorEvent> OnOrderError;
		public event Action<ProtoOATrailingSLChangedEvent> OnTrailingChanged;
		internal bool isLive { get; private set; }
		/// <summary>
		/// Reads through the connector, so this is only valid between Connect and Disconnect.
		/// </summary>
		public bool IsSessionActive => connector.IsSessionActive;
		/// <summary>
		/// Overwritten by every SendRequest. It holds the time from sending the most recent request
		/// to its wait ending, including server processing, not a bare network ping.
		/// </summary>
		public TimeSpan RoundTripTime { get; private set; }

		internal miriNexClient(string clientId, bool isLive, miriNexServerConnectionSettings serverSettings)
		{
			this.clientId = clientId;
			this.isLive = isLive;
			this.connectionSettings = serverSettings;
			this.waiters = new Dictionary<string, ResponseWaiter>();
			loker = new object();
		}

		/// <summary>
		/// Timer callback. The null-conditional call makes any tick that runs after Disconnect a
		/// no-op. Heartbeats are sent without a waiter, so their replies match nothing and fall
		/// through to event dispatch.
		/// </summary>
		private void OnHeartBeat(object state)
		{
			connector?.SendMessage(ProtoFactory.CreateHeartBeatRequest(this.GetClientMsgId()));
		}

		/// <summary>
		/// The handler is attached before connecting so no early message is missed. A due time of 0
		/// sends the first heartbeat at once, then every 5000 ms.
		/// </summary>
		internal void Connect(CancellationToken token)
		{
			this.connector = new miriNexConnector();
			this.connector.DataReceived += Connector_DataReceived;
			this.connector.Connect(this.connectionSettings.Host, this.connectionSettings.Port);
			this.heartBeatTimer = new Timer(this.OnHeartBeat, null, 0, 5000);
		}

		internal void Disconnect()
		{
			if (heartBeatTimer != null)
			{
				// Setting both due time and period to -1 (infinite) stops further ticks before the
				// timer is disposed.
				heartBeatTimer.Change(-1, -1);
				heartBeatTimer.Dispose();
			}

			if (connector != null)
			{
				// Detaching the handler before disconnecting keeps any late data from reaching
				// waiters or raising events.
				this.connector.DataReceived -= Connector_DataReceived;
				connector.Disconnect();
				connector = null;
			}
		}

		/// <summary>
		/// A null or empty token throws ArgumentException before an id is consumed or anything is
		/// sent. The result is true only when a reply arrives and passes the error check. After a
		/// timeout it is false and protoErrorRes is null.
		/// </summary>
		internal bool AuthorizeAccount(ProtoOACtidTraderAccount accountId, string accessToken, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			protoErrorRes = null;

			if (string.IsNullOrEmpty(accessToken))
			{
				throw new ArgumentException("access token is bad");
			}

			var accountAuthorizationReq = ProtoFactory.CreateAccountAuthorizationRequest(accessToken, (long)accountId.ctidTraderAccountId,  this.GetClientMsgId());
			var res = this.ExecuteRequest(accountAuthorizationReq, token, out protoErrorRes);
			return res != null;
		}

		internal bool UnauthorizeAccount(long ctidTraderAccountId, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var accountUnauthorizationReq = ProtoFactory.CreateAccountUnauthorizationRequest(ctidTraderAccountId,  this.GetClientMsgId());
			return this.ExecuteRequest(accountUnauthorizationReq, token, out protoErrorRes) != null;
		}

		/// <summary>
		/// The clientId parameter shadows the field of the same name, and the request is built from
		/// the argument, not the field.
		/// </summary>
		internal bool AuthorizeApp(string clientId, string clientSecret, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var authorizationAppRequest = ProtoFactory.CreateAppAuthorizationRequest(clientId, clientSecret,  this.GetClientMsgId());
			var priceRes = this.ExecuteRequest(authorizationAppRequest, token, out protoErrorRes);
			return priceRes != null;
		}

		/// <summary>
		/// Success or failure is reported only through protoErrorRes. On a timeout both the return
		/// path and protoErrorRes stay silent.
		/// </summary>
		internal void SubscribeSpots(long ctidTraderAccountId, long symbolId, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var subscribeSpotsRequest = ProtoFactory.CreateSubscribeSpotsRequest(ctidTraderAccountId, symbolId,  this.GetClientMsgId());
			var response = this.ExecuteRequest(subscribeSpotsRequest, token, out protoErrorRes);
			if (response == null)
				return;

			var subscribeSpotsResponse = ProtoFactory.Deserialize<ProtoOASubscribeSpotsRes>(response.Payload);

		}

		internal void SubscribeLevel2(long ctidTraderAccountId, long symbolId, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var subscribeLevel2Request = ProtoFactory.CreateSubscribeLevel2Request(ctidTraderAccountId, symbolId,  this.GetClientMsgId());
			var response = this.ExecuteRequest(subscribeLevel2Request, token, out protoErrorRes);
			if (response == null)
				return;

			var subscribeDepthQuotesResponse = ProtoFactory.Deserialize<ProtoOASubscribeDepthQuotesRes>(response.Payload);
		}

		/// <summary>
		/// The reply is not examined, so protoErrorRes is the caller's only signal of failure.
		/// </summary>
		internal void SubscribeLiveDayBar(long ctidTraderAccountId, long symbolId, ProtoOATrendbarPeriod d1, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var subscribeLiveDayBarRequest = ProtoFactory.CreateSubscribeLiveDayBarRequest(ctidTraderAccountId, symbolId, d1,  this.GetClientMsgId());
			var response = this.ExecuteRequest(subscribeLiveDayBarRequest, token, out protoErrorRes);
		}

		internal void UnsubscribeLiveDayBar(long ctidTraderAccountId, long symbolId, ProtoOATrendbarPeriod d1, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var unsubscribeLiveDayBarRequest = ProtoFactory.CreateUnsubscribeLiveDayBarRequest(ctidTraderAccountId, symbolId, d1,  this.GetClientMsgId());
			var response = this.ExecuteRequest(unsubscribeLiveDayBarRequest, token, out protoErrorRes);
		}

		internal void UnsubscribeSpots(long ctidTraderAccountId, long symbolId, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var unsubscribeSpotsRequest = ProtoFactory.CreateUnsubscribeSpotsRequest(ctidTraderAccountId, symbolId,  this.GetClientMsgId());
			var response = this.ExecuteRequest(unsubscribeSpotsRequest, token, out protoErrorRes);
			if (response == null)
				return;
			var unsubscribeSpotsResponse = ProtoFactory.Deserialize<ProtoOAUnsubscribeSpotsRes>(response.Payload);
		}

		internal void UnsubscribeLevel2(long ctidTraderAccountId, long symbolId, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var unsubscribeDepthQuotesRequest = ProtoFactory.CreateUnsubscribeLevel2Request(ctidTraderAccountId, symbolId,  this.GetClientMsgId());
			var response = this.ExecuteRequest(unsubscribeDepthQuotesRequest, token, out protoErrorRes);
			if (response == null)
				return;
			var unsubscribeDepthQuotesResponse = ProtoFactory.Deserialize<ProtoOAUnsubscribeDepthQuotesRes>(response.Payload);
		}

		/// <summary>
		/// Returns null when the request fails or times out, so callers must tell null apart from
		/// an empty list.
		/// </summary>
		internal IList<ProtoOALightSymbol> GetLightSymbolsList(long ctidTraderAccountId, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var lightSymbolListReq = ProtoFactory.CreateLightSymbolsListRequest(ctidTraderAccountId,  this.GetClientMsgId());
			var response = this.ExecuteRequest(lightSymbolListReq, token, out protoErrorRes);

			if (response == null)
				return null;

			var lightSymbolListResponse = ProtoFactory.Deserialize<ProtoOASymbolsListRes>(response.Payload);
			return lightSymbolListResponse.Symbols;
		}

		internal IList<ProtoOAAssetClass> GetAssetClasses(
			long ctidTraderAccountId, 
			CancellationToken token, 
			out ProtoOAErrorRes protoErrorRes)
		{
			var request = ProtoFactory.CreateAssetClassesRequest(
				ctidTraderAccountId, 
				this.GetClientMsgId());

			var response = this.ExecuteRequest(request, token, out protoErrorRes);

			if (response == null)
				return null;

			var classesListResponse = ProtoFactory.Deserialize<ProtoOAAssetClassListRes>(response.Payload);
			return classesListResponse.assetClasses;
		}

		internal IList<ProtoOAAsset> GetAssets(long accountId, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var assetsRequest = ProtoFactory.CreateAssetsRequest(accountId, this.GetClientMsgId());

			var response = this.ExecuteRequest(assetsRequest, token, out protoErrorRes);

			if (response == null)
				return null;

			var assetsResponse = ProtoFactory.Deserialize<ProtoOAAssetListRes>(response.Payload);
			return assetsResponse.Assets;
		}

		/// <summary>
		/// Only each light symbol's symbolId is sent. A null lightSymbols makes Select throw
		/// ArgumentNullException before any request goes out.
		/// </summary>
		internal IList<ProtoOASymbol> GetFullSymbols(long ctidTraderAccountId, IList<ProtoOALightSymbol> lightSymbols, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{

			var fullSymbolsRequest = ProtoFactory.CreateFullSymbolsRequest(ctidTraderAccountId, lightSymbols.Select(ls => ls.symbolId), this.GetClientMsgId());
			var response = this.ExecuteRequest(fullSymbolsRequest, token, out protoErrorRes);

			if (response == null)
				return null;

			var fullSymbolsResponse = ProtoFactory.Deserialize<ProtoOASymbolByIdRes>(response.Payload);
			return fullSymbolsResponse.Symbols;
		}

		/// <summary>
		/// Both timestamps are passed to the request unchanged.
		/// </summary>
		internal IList<ProtoOATrendbar> GetBarHistory(long ctidTraderAccountId, long symbolId, ProtoOATrendbarPeriod protoOATrendbarPeriod, long fromTimeStamp, long toTimeStamp, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var barHistoryRequest = ProtoFactory.CreateLoadBarHistoryRequest(ctidTraderAccountId, symbolId, protoOATrendbarPeriod, fromTimeStamp, toTimeStamp,  this.GetClientMsgId());

			var response = this.ExecuteRequest(barHistoryRequest, token, out protoErrorRes);

			if (response == null)
				return null;

			var fullSymbolsResponse = ProtoFactory.Deserialize<ProtoOAGetTrendbarsRes>(response.Payload);
			return fullSymbolsResponse.Trendbars;
		}

		internal IList<ProtoOASymbolCategory> GetCategories(long defaultAccountId, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var categoriesRequest = ProtoFactory.GetSymbolCategoriesRequest(defaultAccountId, this.GetClientMsgId());
			var response = this.ExecuteRequest(categoriesRequest, token, out protoErrorRes);
			if (response == null)
				return null;

			var symbolCategoriesResponse = ProtoFactory.Deserialize<ProtoOASymbolCategoryListRes>(response.Payload);
			return symbolCategoriesResponse.symbolCategories;
		}

		/// <summary>
		/// Unlike the other queries, a failure returns two empty lists instead of null. An account
		/// with nothing open looks the same to the caller unless protoErrorRes is checked.
		/// </summary>
		internal (IList<ProtoOAPosition> positions, IList<ProtoOAOrder> orders) GetCurrentPositionsOrdersList(long ctidTraderAccountId, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var reconcileRequest = ProtoFactory.CreateReconcileRequest(ctidTraderAccountId,  this.GetClientMsgId());
			var response = this.ExecuteRequest(reconcileRequest, token, out protoErrorRes);

			if (response == null)
				return (new List<ProtoOAPosition>(), new List<ProtoOAOrder>());

			var reconcileResponse = ProtoFactory.Deserialize<ProtoOAReconcileRes>(response.Payload);
			return (reconcileResponse.Positions, reconcileResponse.Orders);
		}

		/// <summary>
		/// Returns the whole deserialized response rather than one list taken from it.
		/// </summary>
		internal ProtoOAGetTickDataRes GetTickHistory(long ctidTraderAccountId, long symbolId, ProtoOAQuoteType type, long fromTimeStamp, long toTimeStamp, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var tickHistoryRequest = ProtoFactory.CreateLoadTickHistoryRequest(ctidTraderAccountId, symbolId, type, fromTimeStamp, toTimeStamp,  this.GetClientMsgId());

			var response = this.ExecuteRequest(tickHistoryRequest, token, out protoErrorRes);

			if (response == null)
				return null;

			return ProtoFactory.Deserialize<ProtoOAGetTickDataRes>(response.Payload);
		}

		internal IList<ProtoOACtidTraderAccount> GetAlowedAccountIDs(string accessToken, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var accountListReq = ProtoFactory.CreateAccountIDsRequest(accessToken,  this.GetClientMsgId());

			var response = this.ExecuteRequest(accountListReq, token, out protoErrorRes);

			if (response == null)
				return null;

			var accountListResponse = ProtoFactory.Deserialize<ProtoOAGetAccountListByAccessTokenRes>(response.Payload);
			return accountListResponse.ctidTraderAccounts;
		}

		/// <summary>
		/// Takes no token, so the wait cannot be cancelled by the caller. FirstOrDefault returns
		/// the first conversion symbol, or null when the list is empty, just as on failure.
		/// </summary>
		internal ProtoOALightSymbol GetConversionSymbol(long defaultAccountId, long quottingAssetID, long depositAssetId, out ProtoOAErrorRes protoErrorRes)
		{
			var conversionSymbolReq = ProtoFactory.CreateSymbolsForConversionRequest(defaultAccountId, quottingAssetID, depositAssetId,  this.GetClientMsgId());

			var response = this.ExecuteRequest(conversionSymbolReq, CancellationToken.None, out protoErrorRes);

			if (response == null)
				return null;

			var symbolsForConversionResponse = ProtoFactory.Deserialize<ProtoOASymbolsForConversionRes>(response.Payload);
			return symbolsForConversionResponse.Symbols.FirstOrDefault();
		}

		internal ProtoOATrader GetTraderAccountInfo(ProtoOACtidTraderAccount miriNexAccountId, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var traderAccountReq = ProtoFactory.CreateTraderAccountInfoRequest((long)miriNexAccountId.ctidTraderAccountId,  this.GetClientMsgId());
			var response = this.ExecuteRequest(traderAccountReq, token, out protoErrorRes);

			if (response == null)
				return null;

			var traderAccountResponse = ProtoFactory.Deserialize<ProtoOATraderRes>(response.Payload);
			return traderAccountResponse.Trader;
		}

		internal ProtoOADealListRes GetDealsHistory(long ctidTraderAccountId, long fromTimeStamp, long toTimeStamp, CancellationToken token, out ProtoOAErrorRes protoErrorRes)
		{
			var reyestBuilder = ProtoFactory.CreateGetDealsHistoryRequest(ctidTraderAccountId, fromTimeStamp, toTimeStamp,  this.GetClientMsgId());

			var dealsResponse = ExecuteRequest(reyestBuilder, token, out protoErrorRes);

			if (dealsResponse == null)
				return null;

			return ProtoFactory.Deserialize<ProtoOADealListRes>(dealsResponse.Payload);
		}

		/// <summary>
		/// Casting volume to long truncates toward zero: 2.9 becomes 2 and 0.5 becomes 0.
		/// </summary>
		internal ProtoOAExecutionEvent ClosePosition(long ctidTraderAccountId, long positionId, double volume, CancellationToken token, out string errorMessage)
		{
			var request = ProtoFactory.CreateClosePositionRequest(ctidTraderAccountId, positionId, (long)volume,  this.GetClientMsgId());

			var response = ExecuteRequest(request, token, out var orderErrorResponse, out var protoErrorRes);


			// The generic error's description is preferred, then the order error's. The message is
			// null when neither is set. The two-error ExecuteRequest clears protoErrorRes and
			// returns right after a failed order-error check, so an order error leaves
			// protoErrorRes null and its own description reaches the caller.
			errorMessage = protoErrorRes?.Description ?? orderErrorResponse?.Description;

			if (response == null)
				return null;

			return ProtoFactory.Deserialize<ProtoOAExecutionEvent>(response.Payload);
		}

		/// <summary>
		/// Stop loss and take profit go to the request as doubles; unlike ClosePosition's volume,
		/// they are not cast to long.
		/// </summary>
		internal ProtoOAExecutionEvent ModifyPositionSLTP(long ctidTraderAccountId, long positionId, double stopLoss, double takeProfit, CancellationToken token, out string errorMessage)
		{
			var reyestBuilder = ProtoFactory.CreateAmendPositionSLTPRequest(ctidTraderAccountId, positionId, stopLoss, takeProfit,  this.GetClientMsgId());

			var response = this.ExecuteRequest(reyestBuilder, CancellationToken.None, out var orderErrorResponse, out var protoErrorRes);

			errorMessage = protoErrorRes?.Description ?? orderErrorResponse?.Description;

			if (response == null)
				return null;

			return ProtoFactory.Deserialize<ProtoOAExecutionEvent>(response.Payload);
		}

		internal ProtoOAExecutionEvent CancelOrder(long ctidTraderAccountId, long orderId, CancellationToken token, out string errorMessage)
		{
			var request = ProtoFactory.CreateCancelOrderRequest(ctidTraderAccountId, orderId,  this.GetClientMsgId());

			var response = this.ExecuteRequest(request, CancellationToken.None, out var orderErrorResponse, out var protoErrorRes);

			errorMessage = protoErrorRes?.Description ?? orderErrorResponse?.Description;

			if (response == null)
				return null;

			return ProtoFactory.Deserialize<ProtoOAExecutionEvent>(response.Payload);
		}

		/// <summary>
		/// The caller builds the request body. Its own payloadType becomes the message type, and
		/// this method only adds a new client message id.
		/// </summary>
		internal ProtoOAExecutionEvent PlaceOrder(ProtoOANewOrderReq requestBuilder, CancellationToken cancellationToken, out string errorMessage)
		{
			var message = ProtoFactory.CreateMessage((uint)requestBuilder.payloadType, requestBuilder,  this.GetClientMsgId());


			var response = this.ExecuteRequest(message, CancellationToken.None, out var orderErrorResponse, out var protoErrorRes);
			errorMessage = protoErrorRes?.Description ?? orderErrorResponse?.Description;

			if (response == null)
				return null;

			return ProtoFactory.Deserialize<ProtoOAExecutionEvent>(response.Payload);
		}

		/// <summary>
		/// Same wrapping as PlaceOrder, and errorMessage follows the same rule as in ClosePosition.
		/// </summary>
		internal ProtoOAExecutionEvent ModifyOrder(ProtoOAAmendOrderReq requestBuilder, CancellationToken token, out string errorMessage)
		{
			var message = ProtoFactory.CreateMessage((uint)requestBuilder.payloadType, requestBuilder,  this.GetClientMsgId());


			var response = this.ExecuteRequest(message, CancellationToken.None, out var orderErrorResponse, out var protoErrorRes);

			errorMessage = protoErrorRes?.Description ?? orderErrorResponse?.Description;

			if (response == null)
				return null;

			return ProtoFactory.Deserialize<ProtoOAExecutionEvent>(response.Payload);
		}

		/// <summary>
		/// Returns the reply only when the waiter's error check passes. A TimeoutException raised
		/// while checking becomes a null result with a null protoErrorRes, so the caller sees
		/// neither a reply nor an error.
		/// </summary>
		internal ProtoMessage ExecuteRequest(ProtoMessage protoRequest, CancellationToken cancellationToken, out ProtoOAErrorRes protoErrorRes)
		{
			var waiter = this.SendRequest(protoRequest, cancellationToken, true);
			try
			{
				if (!waiter.CheckResponse(out protoErrorRes))
					return null;
			}
			catch (TimeoutException)
			{
				protoErrorRes = null;
				return null;
			}


			return waiter.Response;
		}

		/// <summary>
		/// Used by the order operations. The order-error check runs before the generic error check,
		/// and both must pass before the reply is returned. This overload has no catch, so
		/// exceptions from the waiter reach the caller.
		/// </summary>
		internal ProtoMessage ExecuteRequest(ProtoMessage protoRequest, CancellationToken cancellationToken, 
			out ProtoOAOrderErrorEvent protoOrderErrorRes, 
			out ProtoOAErrorRes protoErrorRes)
		{
			// Cleared first so that an early return after a failed order-error check still assigns
			// the out parameter.
			protoErrorRes = null;

			var waiter = this.SendRequest(protoRequest, cancellationToken, true);
			if (!waiter.CheckResponse(out protoOrderErrorRes))
				return null;

			if (!waiter.CheckResponse(out protoErrorRes))
				return null;

			return waiter.Response;
		}


		/// <summary>
		/// The waiter is registered before the message is sent, so a reply that arrives before Wait
		/// starts still finds its entry.
		/// </summary>
		private ResponseWaiter SendRequest(ProtoMessage protoRequest, CancellationToken cancellationToken, bool recalculateRTT = true)
		{
			var waiter = RegisterNewWaiter(protoRequest.clientMsgId);
			var stopwatch = recalculateRTT ? new System.Diagnostics.Stopwatch() : null;
			stopwatch?.Start();

			// Relies on Connect having created the connector.
			connector.SendMessage(protoRequest);
			// Blocks the calling thread until the waiter is released or the token is cancelled.
			// The stopwatch keeps running through this wait.
			waiter.Wait(cancellationToken);

			if (stopwatch != null)
			{
				stopwatch.Stop();
				this.RoundTripTime = stopwatch.Elapsed;
			}

			return waiter;
		}

		private ResponseWaiter RegisterNewWaiter(string messageId)
		{
			// Created outside the lock; only the dictionary write needs protection.
			var waiter = new ResponseWaiter();
			lock (loker)
			{
				if (!waiters.ContainsKey(this.clientId))
				{
					waiters[messageId] = waiter;
				}
			}
			return waiter;
		}

		/// <summary>
		/// Interlocked gives concurrent callers distinct values. The id is the counter's decimal
		/// string, so the 41st call in the process returns "41".
		/// </summary>
		private string GetClientMsgId()
		{
			return Interlocked.Increment(ref clientMsgIdCounter).ToString();
		}

		private void Connector_DataReceived(ProtoMessage message)
		{
			// The lock covers only matching and removal. Event handlers below run outside it, so a
			// handler that starts a new request does not contend with this lock.
			lock (loker)
			{
				// Messages without a clientMsgId skip matching; the null check also keeps
				// Dictionary.ContainsKey from throwing on a null key. Unmatched ids are simply
				// ignored here.
				if (message.clientMsgId != null && waiters.ContainsKey(message.clientMsgId))
				{
					// The reply is stored on the waiter before the entry is removed, so the
					// waiting request can read it from Response.
					waiters[message.clientMsgId].Response = message;
					waiters.Remove(message.clientMsgId);
				}
			}

			// Following the protobuf-net ShouldSerialize convention, a false result means there is
			// no payload. Such messages end here, after any waiter has already been resolved.
			if (!message.ShouldSerializePayload())
				return;

			// The enum values are cast to uint to compare with the raw payloadType. Types not
			// listed, including replies already matched above, raise no event.
			switch (message.payloadType)
			{
				case (uint)ProtoOAPayloadType.SpotEvent:
					// The empty property pattern skips a null deserialization result, so handlers
					// never receive null.
					if (ProtoFactory.Deserialize<ProtoOASpotEvent>(message.Payload) is { } spotEvent)
					{
						OnSpot?.Invoke(spotEvent);
					}
					break;
				case (uint)ProtoOAPayloadType.ExecutionEvent:
					if (ProtoFactory.Deserialize<ProtoOAExecutionEvent>(message.Payload) is { } executionEvent)
					{
						this.OnExcecution?.Invoke(executionEvent);
					}
					break;
				case (uint)ProtoOAPayloadType.OrderErrorEvent:
					if (ProtoFactory.Deserialize<ProtoOAOrderErrorEvent>(message.Payload) is { } orderErrorEvent)
					{
						this.OnOrderError?.Invoke(orderErrorEvent);
					}
					break;
				case (uint)ProtoOAPayloadType.DepthEvent:
					if (ProtoFactory.Deserialize<ProtoOADepthEvent>(message.Payload) is { } depthEvent)
					{
						this.OnDepth?.Invoke(depthEvent);
					}
					break;
				case (uint)ProtoOAPayloadType.TrailingSlChanged:
					// Same null-skipping pattern as the other cases, written without braces.
					if (ProtoFactory.Deserialize<ProtoOATrailingSLChangedEvent>(message.Payload) is { } trlEvent)
						this.OnTrailingChanged?.Invoke(trlEvent);
					break;
			}
		}
	}
}
