/*
 * Builds a notification ticket for a trading request at the moment it is sent, before any result
 * exists. The constructor tests the request's runtime type to fill the header, the description and
 * an ordered list of detail items. A click action hands the header and those items to a detail
 * view. The symbol and account getters read from the stored request and fall back to platform
 * lookups by id.
 */
extern alias Host;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using Application = Host::TradingPlatform.PresentationLayer.Application;

namespace NotificationCenterPlugin.Model.DealTickets;

internal sealed class DealTicketTradingRequestParameters : DealTicket, IConnectionBindedObject, ICurrentSymbol, ICurrentAccount
{
	private readonly TradingRequestParameters request;

	private readonly List<DealTicketItem> items;

	public DealTicketTradingRequestParameters(TradingRequestParameters request)
	{
		this.request = request;
		// Every ticket built here is marked as sent, whatever the request kind.
		base.Type = DealTicketType.TradingRequestSent;
		if (request is ClosePositionRequestParameters closePositionRequest)
		{
			base.Header = "Close position request sent";
			base.Description = $"Position ID: {closePositionRequest.Position.Id} Close quantity: {closePositionRequest.Position.Symbol.FormatQuantity(closePositionRequest.CloseQuantity)}";
			items = new List<DealTicketItem>(3)
			{
				new DealTicketItem("Request ID", request.RequestId),
				new DealTicketItem("Position ID", closePositionRequest.Position.Id),
				new DealTicketItem("Close quantity", closePositionRequest.Position.Symbol.FormatQuantity(closePositionRequest.CloseQuantity))
			};
		}
		else if (request is CancelOrderRequestParameters cancelOrderRequest)
		{
			base.Header = "Cancel order request sent";
			base.Description = "Order ID: " + cancelOrderRequest.OrderId;
			items = new List<DealTicketItem>(2)
			{
				new DealTicketItem("Order ID", cancelOrderRequest.OrderId),
				new DealTicketItem("Request ID", cancelOrderRequest.RequestId)
			};
		}
		else if (request is ModifyOrderRequestParameters modify)
		{
			base.Header = "Modify order request sent";
			base.Description = "Order ID: " + modify.OrderId;
			// Items specific to the order type are sorted by SortIndex. If the order type or its
			// items are null, an empty list is used so the inserts below still work.
			items = modify.OrderType?.GetDealTicketItems(modify)?.OrderBy((DealTicketItem i) => i.SortIndex).ToList() ?? new List<DealTicketItem>();
			// Each Insert at index 0 pushes earlier entries down, so the final list starts with
			// Request ID, then Order ID, then the sorted items.
			items.Insert(0, new DealTicketItem("Order ID", modify.OrderId));
			items.Insert(0, new DealTicketItem("Request ID", modify.RequestId));
		}
		else if (this.request is OrderRequestParameters order)
		{
			base.Header = "Place order request sent";
			// Price and trigger price are added only when they are not NaN, each after a space.
			// When both are NaN, the text ends at the symbol.
			base.Description = $"{order.Side} {order.Symbol.FormatQuantity(order.Quantity)} {order.OrderType.Name} {order.Symbol}{(double.IsNaN(order.Price) ? string.Empty : (" " + order.Symbol.FormatPrice(order.Price)))}{(double.IsNaN(order.TriggerPrice) ? string.Empty : (" " + order.Symbol.FormatPrice(order.TriggerPrice)))}";
			items = order.OrderType?.GetDealTicketItems(order)?.OrderBy((DealTicketItem i) => i.SortIndex).ToList() ?? new List<DealTicketItem>();
			// Place-order tickets lead with Request ID only, because no order id exists yet at
			// send time.
			items.Insert(0, new DealTicketItem("Request ID", order.RequestId));
		}
		else if (this.request != null)
		{
			base.Header = request.Type.ToString();
			// Other request kinds use their type as the header and the request's own message as
			// the description, with no items.
			base.Description = this.request.Message;
			items = new List<DealTicketItem>();
		}
		else
		{
			base.Header = request.Type.ToString();
			base.Description = string.Empty;
			items = new List<DealTicketItem>();
		}
		// The delegate keeps the items list. Header is read when the action runs.
		base.CustomAction = delegate
		{
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "DealTicketDetailInfoPlugin",
				Parameters = new PluginParameters("PARAMETER", base.Header).Add("PARAMETER2", items)
			});
		};
	}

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
			// request's connection.
			return orderRequest.Symbol ?? Core.Instance.GetSymbol(new GetSymbolRequestParameters
			{
				SymbolId = orderRequest.SymbolId
			}, orderRequest.ConnectionId);
		}
		// Assignments are discarded; the value is always derived from the request.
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
			// Uses the request's Account, else finds the account with a matching AccountId on that
			// connection. The result is null if nothing is found.
			return orderRequest.Account ?? Core.Instance.Connections[orderRequest.ConnectionId]?.BusinessObjects.Accounts.FirstOrDefault((Account a) => a.Id == orderRequest.AccountId);
		}
		set
		{
		}
	}
}
