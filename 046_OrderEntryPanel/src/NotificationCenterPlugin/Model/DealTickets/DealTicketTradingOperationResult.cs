/*
 * Builds a notification ticket for the outcome of a trading request. The constructor marks it
 * rejected or executed from the result status. It then tests the request's runtime type to pick a
 * header, a description and a list of labelled detail items. A click action opens a detail view
 * with the header and those items. The symbol and account getters read from the stored request and
 * fall back to platform lookups by id.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using Application = TradingPlatform.PresentationLayer.Plugins.Application;

namespace NotificationCenterPlugin.Model.DealTickets;

internal sealed class DealTicketTradingOperationResult : DealTicket, IConnectionBindedObject, ICurrentSymbol, ICurrentAccount
{
	private readonly TradingRequestParameters request;

	private readonly TradingOperationResult result;

	public DealTicketTradingOperationResult(TradingRequestParameters request, TradingOperationResult result)
	{
		this.request = request;
		this.result = result;
		// Any status other than Success counts as rejected. The 'refused'/'accepted' headers below
		// read this value, so it must be set before the branches.
		base.Type = ((result.Status != TradingOperationResultStatus.Success) ? DealTicketType.TradingRequestRejected : DealTicketType.TradingRequestExecuted);
		List<DealTicketItem> items;
		// The type tests run in a fixed order, and the first match decides the ticket. Requests
		// that match none of them fall through to the innermost generic branch.
		if (!(request is ClosePositionRequestParameters closePositionRequest))
		{
			if (!(request is CancelOrderRequestParameters cancelOrderRequest))
			{
				if (!(request is ModifyOrderRequestParameters modifyOrderRequest))
				{
					if (!(request is OrderRequestParameters { } orderRequest))
					{
						base.Header = $"{request.Type} result";
						base.Description = result.Message;
						// Without a message, the description gives the request id and status, and
						// adds the order id only when the result has one. For example, request 5
						// with order id A1 gives 'Trading request #5 is <status>. With order id
						// A1'.
						if (string.IsNullOrEmpty(result.Message))
						{
							if (string.IsNullOrEmpty(result.OrderId))
							{
								base.Description = $"Trading request #{request.RequestId} is {result.Status}";
							}
							else
							{
								base.Description = $"Trading request #{request.RequestId} is {result.Status}. With order id {result.OrderId}";
							}
						}
						else
						{
							base.Description = result.Message;
						}
						items = new List<DealTicketItem>();
					}
					else
					{
						base.Header = "Place order request " + ((base.Type == DealTicketType.TradingRequestRejected) ? "refused" : "accepted");
						if (string.IsNullOrEmpty(result.Message))
						{
							// With no message, the description shows the result's order id, or
							// 'N/A' when that id is null or empty.
							base.Description = "Order id: " + (string.IsNullOrEmpty(result.OrderId) ? "N/A" : result.OrderId);
						}
						else
						{
							base.Description = result.Message;
						}
						items = new List<DealTicketItem>(3)
						{
							new DealTicketItem("Request ID", orderRequest.RequestId),
							new DealTicketItem("Status", result.Status),
							new DealTicketItem("Order ID", result.OrderId)
						};
						// A Message item is added only when the message is non-empty, so this
						// ticket has three items or four.
						if (!string.IsNullOrEmpty(result.Message))
						{
							items.Add(new DealTicketItem("Message", result.Message));
						}
					}
				}
				else
				{
					base.Header = "Modify order request " + ((base.Type == DealTicketType.TradingRequestRejected) ? "refused" : "accepted");
					base.Description = "Order ID: " + modifyOrderRequest.OrderId;
					items = new List<DealTicketItem>(3)
					{
						new DealTicketItem("Request ID", modifyOrderRequest.RequestId),
						new DealTicketItem("Order ID", modifyOrderRequest.OrderId),
						new DealTicketItem("Status", result.Status)
					};
				}
			}
			else
			{
				base.Header = "Cancel order request " + ((base.Type == DealTicketType.TradingRequestRejected) ? "refused" : "accepted");
				base.Description = "Order ID: " + cancelOrderRequest.OrderId;
				items = new List<DealTicketItem>(3)
				{
					new DealTicketItem("Request ID", cancelOrderRequest.RequestId),
					new DealTicketItem("Order ID", cancelOrderRequest.OrderId),
					new DealTicketItem("Status", result.Status)
				};
			}
		}
		else
		{
			base.Header = "Close position request " + ((base.Type == DealTicketType.TradingRequestRejected) ? "refused" : "accepted");
			// The position id and close quantity come from the request, not the result. The
			// quantity is formatted by the position's symbol.
			base.Description = "Position ID: " + closePositionRequest.Position.Id;
			items = new List<DealTicketItem>(4)
			{
				new DealTicketItem("Request ID", closePositionRequest.RequestId),
				new DealTicketItem("Position ID", closePositionRequest.Position.Id),
				new DealTicketItem("Close quantity", closePositionRequest.Position.Symbol.FormatQuantity(closePositionRequest.CloseQuantity)),
				new DealTicketItem("Status", result.Status)
			};
		}
		// The delegate keeps the items list built above. Header is read when the action runs, not
		// when the delegate is created.
		base.CustomAction = delegate
		{
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "DealTicketDetailInfoPlugin",
				Parameters = new PluginParameters("PARAMETER", base.Header).Add("PARAMETER2", items)
			});
		};
	}

	/// <summary>
	/// Binds the ticket to the connection the request was sent through.
	/// </summary>
	string IConnectionBindedObject.ConnectionId => request.ConnectionId;

	Symbol? ICurrentSymbol.CurrentSymbol
	{
		get
		{
			if (!(request is OrderRequestParameters orderRequest))
			{
				return null;
			}
			// A Symbol already on the request wins; otherwise it is looked up by SymbolId on the
			// request's connection. Requests that are not order requests have no symbol.
			return orderRequest.Symbol ?? Core.Instance.GetSymbol(new GetSymbolRequestParameters
			{
				SymbolId = orderRequest.SymbolId
			}, orderRequest.ConnectionId);
		}
		// The setter is empty, so assigned values are discarded and the getter always derives the
		// symbol from the request.
		set
		{
		}
	}

	Account? ICurrentAccount.CurrentAccount
	{
		get
		{
			if (!(request is OrderRequestParameters orderRequest))
			{
				return null;
			}
			// Uses the request's Account if set. Otherwise it searches that connection's accounts
			// by AccountId, giving null when the connection lookup gives null or no id matches.
			return orderRequest.Account ?? Core.Instance.Connections[orderRequest.ConnectionId]?.BusinessObjects.Accounts.FirstOrDefault((Account a) => a.Id == orderRequest.AccountId);
		}
		set
		{
		}
	}
}
