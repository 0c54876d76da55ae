/*
 * Wraps a WebSocket JSON-RPC connection that parses incoming messages on a buffered processor and
 * throttles outgoing requests. A request either goes out at once, merges into one request per
 * method in requestsPending, or waits in requestsShortage. A one-second timer, started by Open and
 * stopped by Close, drains both collections under locker_request. Queued requests are sent only
 * after Open succeeds.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SuperSocket.ClientEngine;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using WebSocket4Net;

namespace TradingPlatform.VendorAPI.Deribit
{
	internal class WebSocketConnection
	{
		public event Action<JContainer> Message;
		public event Action<JRpcRequest> DebugMessage;
		/// <summary>
		/// Per-tick send limit, shared by pending and queued requests; it defaults to 5.
		/// </summary>
		public int MaxRequestPerSecond { get; internal set; }
		public WebSocketState State => webSocket.State;

		public WebSocketConnection(string url)
		{
			MaxRequestPerSecond = 5;
			webSocket = new WebSocket(url, sslProtocols: System.Security.Authentication.SslProtocols.Tls | System.Security.Authentication.SslProtocols.Tls11 | System.Security.Authentication.SslProtocols.Tls12);

			webSocket.MessageReceived += WebSocket_MessageReceived;
			webSocket.Error += WebSocket_Error;

			bufferedProcessor = new ActionBufferedProcessor();
			requestsPending = new Dictionary<string, JRpcRequest>();
			requestsShortage = new List<JRpcRequest>();
			timerRequests = new Timer(TimerRequestsCallback, null, Timeout.Infinite, Timeout.Infinite);
		}

		/// <summary>
		/// Polls every 100 ms until the socket opens, the token is cancelled, or 5 seconds pass.
		/// The processor and timer start only when the state is Open; otherwise the method returns
		/// false.
		/// </summary>
		internal bool Open(CancellationToken token)
		{
			webSocket.Open();
			var is_timeout = new CancellationTokenSource(5 * 1000);
			while (!token.IsCancellationRequested && !is_timeout.IsCancellationRequested && webSocket.State != WebSocketState.Open)
				Thread.Sleep(100);

			var isConnected = webSocket.State == WebSocketState.Open;
			if (isConnected) {
				bufferedProcessor.Start();
				timerRequests.Change(TimeSpan.Zero, TimeSpan.FromSeconds(1));
			}

			return isConnected;
		}

		internal void Close()
		{
			// The timer is halted before the socket closes, so no tick sends on a closing socket.
			timerRequests.Change(Timeout.Infinite, Timeout.Infinite);
			bufferedProcessor.Stop();
			webSocket.MessageReceived -= WebSocket_MessageReceived;
			webSocket.Error -= WebSocket_Error;
			webSocket.Close();
		}

		private void WebSocket_Error(object sender, ErrorEventArgs e)
		{
			Core.Instance.Loggers.Log($"{ToString()} WebSocket error: " + e.Exception.Message, LoggingLevel.System);
		}

		private void WebSocket_MessageReceived(object sender, MessageReceivedEventArgs e)
		{
			try {
				// Parsing runs inside the pushed action, so this catch covers only Push. Handlers
				// see messages in the processor's queue order.
				bufferedProcessor?.Push(() => Message?.Invoke(Newtonsoft.Json.JsonConvert.DeserializeObject<JContainer>(e.Message)));
			} catch (Exception ex) {
				Core.Instance.Loggers.Log($"{ToString()} WebSocket message recieved error: " + ex.Message, LoggingLevel.System);
			}
		}

		/// <summary>
		/// Pending merged requests go first, then queued ones, with both sharing one counter. With
		/// a limit of 5, three pending and four queued requests send all three pending and two
		/// queued, leaving two for the next tick.
		/// </summary>
		private void TimerRequestsCallback(object state)
		{
			var count = 0;
			lock (locker_request) {
				if (requestsPending.Count > 0) {
					// Iterates over a copy so items can be removed inside the loop.
					foreach (var r in requestsPending.Values.ToList()) {
						if (count == MaxRequestPerSecond) break;
						count++;
						UnsafeSendRequest(r);
						requestsPending.Remove(r.Method);
					}
				}

				if (requestsShortage.Count > 0) {
					foreach (var r in requestsShortage.ToList()) {
						if (count == MaxRequestPerSecond) return;
						count++;
						UnsafeSendRequest(r);
						requestsShortage.Remove(r);
					}
				}
			}
		}

		internal void SendRequest(JRpcRequest request)
		{
			// Requests routed as immediate skip the lock, the throttle and DebugMessage.
			if (RequestRouting.SendsImmediately(request)) {
				webSocket.Send(Newtonsoft.Json.JsonConvert.SerializeObject(request));
				return;
			}

			lock (locker_request) {
				// Batched requests merge into one request per method. All other requests are
				// appended to requestsShortage and sent in arrival order.
				if (RequestRouting.IsBatched(request)) {
					// A request for one of the two dtm channels first cancels items already
					// waiting in the opposite channel's pending request, where both values are
					// lists. For example, pending [A, B] and incoming [B, C] leave [A] and [C]. A
					// key whose list empties this way is dropped.
					if ((Deribit.JRpcMethods.api_private_method_quote_dtm == request.Method || Deribit.JRpcMethods.api_private_method_ticker_dtm == request.Method)) {
						var unsubscribe_method = Deribit.JRpcMethods.api_private_method_quote_dtm == request.Method ? Deribit.JRpcMethods.api_private_method_ticker_dtm : Deribit.JRpcMethods.api_private_method_quote_dtm;
						if (requestsPending.TryGetValue(unsubscribe_method, out var unsubscribe)) {
							foreach (var p in request.Params.ToList())
								if (unsubscribe.Params.TryGetValue(p.Key, out var currentParams)) {
									if (currentParams is IList<object> currentParamsList && p.Value is IList<object> newParamsList) {
										foreach (var c in newParamsList.ToList()) {
											if (currentParamsList.Contains(c)) {
												currentParamsList.Remove(c);
												newParamsList.Remove(c);
											}
										}

										if (currentParamsList.Count == 0)
											unsubscribe.Params.Remove(p.Key);
										if (newParamsList.Count == 0)
											request.Params.Remove(p.Key);
									}
								}
						}
					}
					// Nothing remains to send after cancellation.
					if (request.Params.Count == 0) {
						return;
					}

					if (!requestsPending.TryGetValue(request.Method, out var current)) {
						current = new JRpcRequest() { Method = request.Method };
						requestsPending[request.Method] = current;
					}

					if (request.Params != null) {
						var currentParams = current.Params ?? new Dictionary<string, object>();
						foreach (var kv in request.Params) {
							// Array values are appended to the merged list, so repeated items
							// accumulate. A scalar value overwrites the earlier one, and a null
							// scalar leaves it unchanged.
							if (kv.Value is IEnumerable<object> arr) {
								if (!currentParams.ContainsKey(kv.Key))
									currentParams[kv.Key] = new List<object>();
								((List<object>)currentParams[kv.Key]).AddRange(arr);

							} else {
								var p = kv.Value;
								if (p != null)
									currentParams[kv.Key] = p;
							}
						}
						current.Params = currentParams;
					}
				} else
					requestsShortage.Add(request);
			}
		}

		private void UnsafeSendRequest(JRpcRequest request)
		{
			DebugMessage?.Invoke(request);
			webSocket.Send(Newtonsoft.Json.JsonConvert.SerializeObject(request));
		}

		private readonly WebSocket webSocket;
		private readonly ActionBufferedProcessor bufferedProcessor;
		/// <summary>
		/// Holds one merged request per method name, keyed by Method.
		/// </summary>
		private readonly Dictionary<string, JRpcRequest> requestsPending;
		private List<JRpcRequest> requestsShortage;
		private readonly Timer timerRequests;
		private readonly object locker_request = new();
	}
}
