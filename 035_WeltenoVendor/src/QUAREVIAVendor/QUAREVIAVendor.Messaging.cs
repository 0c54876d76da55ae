/*
 * Builds protobuf ClientMsg requests for order history, OCO linking, cancel-all and flatten
 * actions, serializes them onto the WebSocket, and routes each incoming ServerMsg frame to
 * handlers and pending waiters. Requests that expect an answer register a ResponseWaiter in
 * requestsCache under an id taken from the shared requestId counter before sending, so a reply
 * that arrives quickly can still be matched. ProcessServerMessage fills or finishes those waiters
 * from order, position, pong, reject and subscription messages, and passes live updates to the
 * Process* handlers. Send and receive failures are caught and logged, so no exception from them
 * reaches callers.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Duende.IdentityModel.OidcClient;
using ProtoBuf.Meta;
using SuperSocket.ClientEngine;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using Metadata2;
using MarketData2;
using Order2;
using UserSession2;
using WebAPI2;
using WebSocket4Net;
using Historical2;
using TradeRouting2;
using OrderStatus = Order2.OrderStatus;

namespace QUAREVIAVendor
{
	public sealed partial class QUAREVIAVendor : Vendor
	{
		/// <summary>
		/// Asks the server for historical orders between the report's From and To settings and
		/// flattens every trade of each matching transaction status into one report row.
		/// </summary>
		private Report GenerateOrdersHistoryReport(ReportRequestParameters reportRequestParameters)
		{
			var report = new Report();

			var fromTime = (DateTime)reportRequestParameters.ReportType.Settings.GetItemByName("From").Value;
			var toTime = (DateTime)reportRequestParameters.ReportType.Settings.GetItemByName("To").Value;

			// The waiter's list starts empty; the Response list it holds is what gets read once
			// the wait ends.
			var quareviaOrders = new ResponseWaiter<List<HistoricalOrdersReport>>(Interlocked.Increment(ref requestId))
			{
				Response = []
			};
			// Registered before the request is sent so that reply messages arriving at once can be
			// matched to this id.
			requestsCache[quareviaOrders.RequestId] = quareviaOrders;

			var clientMsg = new ClientMsg();
			clientMsg.InformationRequests.Add(new InformationRequest
			{
				Id = (uint)quareviaOrders.RequestId,
				HistoricalOrdersRequest = new HistoricalOrdersRequest
				{
					FromDate = (long)(fromTime - baseTime).TotalMilliseconds,
					ToDate = (long)(toTime - baseTime).TotalMilliseconds
				}
			});
			SendMessage(clientMsg);

			// Blocks the calling thread for up to two minutes, or until the request's cancellation
			// token fires.
			var hasRedponce = quareviaOrders.WaitForResponse(TimeSpan.FromMinutes(2), reportRequestParameters.CancellationToken);

			// Removed whether or not an answer came, so replies that arrive late find no waiter.
			_ = requestsCache.TryRemove(quareviaOrders.RequestId, out _);

			// Without an answer the report is returned with no columns or rows.
			if (!hasRedponce)
				return report;

			// The cells added to each row below must follow the same order as these thirteen
			// columns.
			report.AddColumn("Symbol", ComparingType.String);
			report.AddColumn("Action", ComparingType.String);
			report.AddColumn("Quantity", ComparingType.Number);
			report.AddColumn("Price", ComparingType.Number);
			report.AddColumn("Time", ComparingType.DateTime);
			report.AddColumn("ID", ComparingType.String);
			report.AddColumn("E/X", ComparingType.String);
			report.AddColumn("Position", ComparingType.String);
			report.AddColumn("Order ID", ComparingType.String);
			report.AddColumn("Name", ComparingType.String);
			report.AddColumn("Commission", ComparingType.Number);
			report.AddColumn("Rate", ComparingType.Comparable);
			report.AddColumn("Account", ComparingType.String);

			foreach (var msg in quareviaOrders.Response)
			{
				foreach (var orderStatus in msg.OrderStatuses)
				{
					// Orders whose contract id has no cached metadata are left out, because their
					// symbol and price scale are needed.
					if (!contractsMetadataCacheByContractId.TryGetValue(orderStatus.Order.ContractId, out var contractMetadata))
					{
						continue;
					}

					foreach (var txStatus in orderStatus.TransactionStatuses)
					{
						// Only transaction statuses with status code 11 contribute rows.
						if (txStatus.Status != 11)
							continue;

						foreach (var trade in txStatus.Trades)
						{
							var row = new ReportRow();

							row.AddCell(contractMetadata.ContractSymbol);

							// Any side value other than the buy code is shown as Sell.
							row.AddCell(orderStatus.Order.side == (uint)WebAPI2.Common.SideCode.SideCodeBuy ? Side.Buy : Side.Sell);

							row.AddCell(QUAREVIATypeConvertors.ToDouble(trade.Qty));
							// The wire price is an integer scaled by the contract; for example
							// ScaledPrice 12345 with a CorrectPriceScale of 0.01 gives 123.45.
							row.AddCell(trade.ScaledPrice * contractMetadata.CorrectPriceScale);
							// A trade without a timestamp gets the default DateTime value.
							row.AddCell(trade.TradeUtcTimestamp ?? new DateTime());
							row.AddCell(trade.TradeId);

							// Automatic open/close is reported as closing, and any value outside
							// the three known ones as Possible.
							var openClose = (Order2.Order.OpenCloseInstruction)trade.OpenCloseEffect switch
							{
								Order2.Order.OpenCloseInstruction.OpenCloseInstructionOpen => PositionImpactType.OpeningInstruction,
								Order2.Order.OpenCloseInstruction.OpenCloseInstructionClose or
								Order2.Order.OpenCloseInstruction.OpenCloseInstructionAutomatic =>  PositionImpactType.ClosingInstruction,
								_ => PositionImpactType.Possible,
							};
							row.AddCell(openClose);

							// The Position column is left empty.
							row.AddCell(string.Empty);

							row.AddCell(orderStatus.ChainOrderId);

							bool isClose = orderStatus.Order.open_close_instruction switch
							{
								(int)Order2.Order.OpenCloseInstruction.OpenCloseInstructionOpen => false,
								(int)Order2.Order.OpenCloseInstruction.OpenCloseInstructionClose or
								(int)Order2.Order.OpenCloseInstruction.OpenCloseInstructionAutomatic => false,
								_ => false,
							};
							row.AddCell(isClose ? "Close" : string.Empty);

							// A transaction without fill commission data reports 0.
							row.AddCell(txStatus.FillCommission?.commission ?? 0);

							// The Rate column is filled with 0.
							row.AddCell(0);

							row.AddCell(orderStatus.AccountId);

							report.Rows.Add(row);
						}
					}
				}
			}

			return report;
		}

		/// <summary>
		/// Handles four kinds of custom request; any other parameter type is ignored and nothing is
		/// sent.
		/// </summary>
		public override void SendCustomRequest(RequestParameters parameters)
		{
			if (parameters is LinkOCORequestParameters linkOCOParams)
			{
				// A new GUID gives the compound order a client id that is unique per link request.
				CompoundOrder compoundOrder = new()
				{
					ClCompoundId = Guid.NewGuid().ToString(),
					type = (uint)WebAPI2.Common.OrderSetTypeCode.OrderSetTypeCodeOCO
				};

				foreach (var order in linkOCOParams.OrdersToLink)
				{
					// If any order to link has no cached client-side ids, the method returns and
					// nothing is sent, even for orders already added.
					if (!orderClientIdsCache.TryGetValue(order.Id, out var info))
					{
						return;
					}

					// An order carrying take-profit or stop-loss items stops the whole link and
					// shows a refuse message to the user.
					if (order.TakeProfitItems.Any() || order.StopLossItems.Any())
					{
						var errMsg = "Link as OCO: linking into OCO group is not allowed for orders with SL/TP. Order id: " + order.Id + ".";

						this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(errMsg));

						return;
					}

					compoundOrder.CompoundOrderEntries.Add(new CompoundOrderEntry
					{
						UseOrder = new UseOrder
						{
							AccountId = int.Parse(order.Account.Id),
							OrderId = info.OrderId
						}
					});
				}

				// No waiter is registered for this request, so its outcome is seen only through
				// later order status or reject messages.
				var request = new OrderRequest
				{
					RequestId = (uint)Interlocked.Increment(ref requestId),
					NewCompoundOrder = new NewCompoundOrder
					{
						CompoundOrder = compoundOrder
					}
				};

				var msg = new ClientMsg();
				msg.OrderRequests.Add(request);

				SendMessage(msg);
			}
			else if (parameters is CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolAndAccountRequest cancelAllOrdersOnSymbolAndAcountRequest)
			{
				// This lookup goes by the platform symbol id, unlike the contract-id cache used by
				// the orders history report.
				if (!contractsMetadataCache.TryGetValue(cancelAllOrdersOnSymbolAndAcountRequest.SymbolComplexIdentifier.SymbolId, out var contractMetadata))
				{
					Core.Instance.Loggers.Log("CancelAllOpenOrdersOnSymbolAndAccountRequest error: No symbol found", LoggingLevel.Error);
					return;
				}

				var cancelAll = new CancelAllOrders
				{
					WhenUtcTimestamp = Core.Instance.TimeUtils.DateTimeUtcNow
				};
				// The filter narrows cancellation to one account and one contract.
				cancelAll.AccountOrderFilters.Add(new AccountOrderFilter
				{
					AccountId = int.Parse(cancelAllOrdersOnSymbolAndAcountRequest.AccountComplexIdentifier.AccountId),
					ContractId = contractMetadata.ContractId
				});

				var request = new OrderRequest
				{
					RequestId = (uint)Interlocked.Increment(ref requestId),
					CancelAllOrders = cancelAll
				};

				var msg = new ClientMsg();
				msg.OrderRequests.Add(request);

				SendMessage(msg);
			}
			else if (parameters is CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnAccountRequest cancelAllOrdersOnAccountRequest)
			{
				var cancelAll = new CancelAllOrders
				{
					WhenUtcTimestamp = Core.Instance.TimeUtils.DateTimeUtcNow
				};
				// This filter holds only the account id, with no ContractId as in the
				// symbol-and-account case.
				cancelAll.AccountOrderFilters.Add(new AccountOrderFilter()
				{
					AccountId = int.Parse(cancelAllOrdersOnAccountRequest.AccountComplexIdentifier.AccountId)
				});

				var request = new OrderRequest
				{
					RequestId = (uint)Interlocked.Increment(ref requestId),
					CancelAllOrders = cancelAll
				};

				var msg = new ClientMsg();
				msg.OrderRequests.Add(request);

				SendMessage(msg);
			}
			else if (parameters is CancelAllOpenOrdersRequests.FlattenAccountRequest flattenRequest)
			{
				// Flattening sends GoFlat for the one account in the request.
				var request = new OrderRequest
				{
					RequestId = (uint)Interlocked.Increment(ref requestId),
					GoFlat = new GoFlat
					{
						AccountIds = [int.Parse(flattenRequest.AccountComplexIdentifier.AccountId)],
						WhenUtcTimestamp = Core.Instance.TimeUtils.DateTimeUtcNow
					}
				};

				var msg = new ClientMsg();
				msg.OrderRequests.Add(request);

				SendMessage(msg);
			}
		}

		/// <summary>
		/// Ws data received
		/// </summary>
		/// <param name="sender">The sender.</param>
		/// <param name="e">Data parameter.</param>
		private void WebSocketStream_DataReceived(object sender, DataReceivedEventArgs e)
		{
			try
			{
				using var stream = new MemoryStream(e.Data);

				// Each frame is deserialized as one whole ServerMsg.
				var msg = (ServerMsg)this.protoSerializer.Deserialize(stream, null, typeof(ServerMsg));

				this.ProcessServerMessage(msg);
			}
			catch (Exception exception)
			{
				// Errors are logged here rather than rethrown into the socket's event handler.
				Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error);
			}
		}

		private void WebSocketStream_Error(object sender, SuperSocket.ClientEngine.ErrorEventArgs e)
		{
			Core.Instance.Loggers.Log(e.Exception, null, LoggingLevel.Error);
		}

		/// <summary>
		/// Serializes a ClientMsg with the protobuf serializer and writes the bytes to the
		/// WebSocket as a single send.
		/// </summary>
		private void SendMessage(ClientMsg msg)
		{
			try
			{
				byte[] data;
				using (var stream = new MemoryStream())
				{
					this.protoSerializer.Serialize(stream, msg);
					data = stream.ToArray();
				}

				// An empty payload is logged and not sent.
				if (data == null || data.Length == 0)
				{
					Core.Instance.Loggers.Log(msg.GetType().Name + " serialization error", LoggingLevel.Error);
					return;
				}

				this.webSocketStream.Send(data, 0, data.Length);
			}
			catch (Exception exception)
			{
				// Send failures are only logged, so a caller waiting on a reply just waits until
				// its timeout.
				Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error);
			}
		}

		/// <summary>
		/// Checks every section of a server message in a fixed order; one message may carry several
		/// sections, and each present one is handled.
		/// </summary>
		private void ProcessServerMessage(ServerMsg serverMsg)
		{
			if (serverMsg.LogonResult != null) 
				this.lastLogonResult = serverMsg.LogonResult;

			if (serverMsg.LoggedOff != null)
			{
				// Logoff codes not listed below are reported as an unknown reason.
				string reason = serverMsg.LoggedOff.logoff_reason switch
				{
					(int)LoggedOff.LogoffReason.LogoffReasonByRequest => "User is logged off by client request.",
					(int)LoggedOff.LogoffReason.LogoffReasonRedirected => "User is redirected to another URL.",
					(int)LoggedOff.LogoffReason.LogoffReasonForced => "System logged off the user because of some server side reason.",
					(int)LoggedOff.LogoffReason.LogoffReasonReassigned => "System logged off the user because this session was re-assigned to another connection that took it over by 'restore session' operation.",
					_ => "Unknown reason.",
				};

				Core.Instance.Loggers.Log("QUAREVIA Logged off. " + reason + " " + serverMsg.LoggedOff.TextMessage, LoggingLevel.System);
			}

			if (serverMsg.Ping != null)
				this.ProcessPing(serverMsg.Ping);

			// The pong token carries the request id as text; the out variable shadows the
			// requestId field for the rest of this method.
			if (serverMsg.Pong != null && int.TryParse(serverMsg.Pong.Token, out int requestId) && requestsCache.TryGetValue(requestId, out var requestWaiter))
			{
				// Only a waiter that expects a Pong takes the response; a waiter of another type
				// under the same id is left untouched.
				if (requestWaiter is ResponseWaiter<Pong> quareviaResponceWaiter)
				{
					quareviaResponceWaiter.Response = serverMsg.Pong;
					requestWaiter.isFinish = true;
				}
			}

			if (serverMsg.InformationReports is { Count: > 0 })
				foreach (var report in serverMsg.InformationReports)
					this.ProcessInfoReport(report);

			if (serverMsg.AccountSummaryStatuses != null)
				foreach (var report in serverMsg.AccountSummaryStatuses)
					this.ProcessAccountSummaryStatus(report);

			if (serverMsg.OptionCalculationReports != null)
				this.ProcessOptionsCalculationReports(serverMsg.OptionCalculationReports);

			foreach (var report in serverMsg.MarketDataSubscriptionStatuses)
				this.ProcessMarketDataSubscriptionStatus(report);

			if (serverMsg.RealTimeMarketDatas != null)
				foreach (var msg in serverMsg.RealTimeMarketDatas)
					this.ProcessRealTimeMarketData(msg);

			foreach (var report in serverMsg.TimeAndSalesReports)
				this.ProcessTimeAndSalesReport(report);

			foreach (var report in serverMsg.TimeBarReports)
				this.ProcessTimeBarReport(report);

			foreach (var report in serverMsg.OrderStatuses)
			{
				// Snapshot statuses are appended to every list waiter named in SubscriptionIds;
				// those waiters are finished later by a trade snapshot completion.
				if (report.IsSnapshot)
				{
					foreach (var id in report.SubscriptionIds)
					{
						if (requestsCache.TryGetValue(id, out var requestCallback))
						{
							if (requestCallback is ResponseWaiter<List<OrderStatus>> dataCallback)
							{
								dataCallback.Response.Add(report);
							}
						}
					}
				}
				else
				{
					// Live statuses more than one minute older than the current UTC time are
					// logged and skipped; a status with no timestamp is always processed.
					if (report.StatusUtcTimestamp != null && Core.Instance.TimeUtils.DateTimeUtcNow - report.StatusUtcTimestamp > TimeSpan.FromMinutes(1))
					{
						Core.Instance.Loggers.Log($"QUAREVIA. OrderStatus message was skipped. Order Status time: {report.StatusUtcTimestamp} Now (utc):{DateTime.UtcNow}", LoggingLevel.System);
					}
					else
					{
						this.ProcessOrderStatus(report);
					}
				}

				// Whether snapshot or live, a status whose client order id matches a pending
				// placement completes it with the chain order id.
				if (this.placeOrderRequestsCache.TryGetValue(report.Order.ClOrderId, out var requestCallback1)
				    && requestCallback1 != null)
				{
					requestCallback1.Response = report.ChainOrderId;
					requestCallback1.isFinish = true;
				}
			}

			foreach (var rejectOrder in serverMsg.OrderRequestRejects)
			{
				// Each reject is shown to the user as a refuse message.
				var message = MessageDealTicket.CreateRefuseDealTicket(rejectOrder.Details.text);

				this.PushMessage(message);

				// Only a waiter that expects a string is finished, and its Response is left as it
				// was.
				if (this.requestsCache.TryGetValue(rejectOrder.RequestId, out var requestCallback) && requestCallback is ResponseWaiter<string> dataCallback)
				{
					dataCallback.isFinish = true;
				}
			}

			foreach (var report in serverMsg.PositionStatuses)
			{
				if (report.IsSnapshot)
				{
					foreach (var id in report.SubscriptionIds)
					{
						if (this.requestsCache.TryGetValue(id, out var requestCallback))
						{
							if (requestCallback is ResponseWaiter<List<PositionStatus>> dataCallback)
								dataCallback.Response.Add(report);
						}
					}
				}
				else
				{
					this.ProcessPositionStatus(report);
				}
			}

			// Completion ends the wait for snapshot waiters filled by the order and position
			// status loops above.
			foreach (var report in serverMsg.TradeSnapshotCompletions)
			{
				if (this.requestsCache.TryGetValue(report.SubscriptionId, out var requestCallback))
				{
					requestCallback.isFinish = true;
				}
			}

			foreach (var report in serverMsg.TradeSubscriptionStatuses)
			{
				// Failure codes finish the matching waiter so its caller stops waiting; success
				// needs no action, and any other code is ignored.
				switch ((TradeSubscriptionStatus.StatusCode)report.status_code)
				{
					case TradeSubscriptionStatus.StatusCode.StatusCodeFailure
						or TradeSubscriptionStatus.StatusCode.StatusCodeDisconnected
						or TradeSubscriptionStatus.StatusCode.StatusCodeSubscriptionLimitViolation
						or TradeSubscriptionStatus.StatusCode.StatusCodeContributorRequired
						or TradeSubscriptionStatus.StatusCode.StatusCodeSubscriptionRateLimitViolation:
					{
						Core.Instance.Loggers.Log($"Report fail: status - {(TradeSubscriptionStatus.StatusCode)report.status_code} message: {report.Details.text}", LoggingLevel.Error);

						if (this.requestsCache.TryGetValue(report.Id, out var requestCallback))
						{
							requestCallback.isFinish = true;
						}

						break;
					}
					case TradeSubscriptionStatus.StatusCode.StatusCodeSuccess:
						// Nothing.
						break;
				}
			}

			// Each user message is both logged and shown to the user as a refuse message.
			foreach (var msg in serverMsg.UserMessages)
			{
				Core.Instance.Loggers.Log(msg.Text, LoggingLevel.System);

				this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(msg.Text));
			}

			// The same subscription statuses handled earlier are checked again here so that
			// failures are logged and shown to the user.
			foreach (var report in serverMsg.MarketDataSubscriptionStatuses)
			{
				switch ((MarketDataSubscriptionStatus.StatusCode)report.status_code)
				{
					case MarketDataSubscriptionStatus.StatusCode.StatusCodeDisconnected
						or MarketDataSubscriptionStatus.StatusCode.StatusCodeFailure
						or MarketDataSubscriptionStatus.StatusCode.StatusCodeInvalidParams
						or MarketDataSubscriptionStatus.StatusCode.StatusCodeAccessDenied
						or MarketDataSubscriptionStatus.StatusCode.StatusCodeDeleted
						or MarketDataSubscriptionStatus.StatusCode.StatusCodeSubscriptionLimitViolation
						or MarketDataSubscriptionStatus.StatusCode.StatusCodeContributorRequired
						or MarketDataSubscriptionStatus.StatusCode.StatusCodeSubscriptionRateLimitViolation
						or MarketDataSubscriptionStatus.StatusCode.StatusCodeNotSupported:
					{
						Core.Instance.Loggers.Log($"Report fail: status - {(MarketDataSubscriptionStatus.StatusCode)report.status_code} message: {report.Details.text}", LoggingLevel.Error);

						this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(report.Details.text));

						break;
					}
					case MarketDataSubscriptionStatus.StatusCode.StatusCodeSuccess:
						// Nothing to do.
						break;
				}
			}
		}
	}
}
