/*
 * Wraps a client built from an API key, secret and passphrase that fetches symbol details,
 * accounts, single orders, order lists and histories, and fill history, and places orders. Each
 * fetch reports the result's FormattedMessage through an out parameter. The list and history
 * methods pass 낿 a lambda that builds the path for one page with a page size of 500, and the
 * lambda keeps the latest message. On the subscription side, 낒 sends three requests and
 * SubscribeSymbol adds a per-symbol private topic. The message override routes each recognized
 * topic's payload to one of five events.
 */
using System;
using System.Threading;
using TradingPlatform.BusinessLayer;
using 냬;
using Newtonsoft.Json.Linq;

namespace 납;

/// <summary>
/// The key, secret, passphrase and requests object are handed unchanged to the 납넏 base.
/// </summary>
internal class KuCoinPrivateClient(string apiKey, string apiSecret, string passphrase, 냬낓 requests) : 납넏(apiKey, apiSecret, passphrase, requests)
{
    internal event 냬냩 OrderUpdated;

    internal event 냬냗 AdvancedOrderUpdated;

    internal event 냬냿 MarginUpdated;

    internal event 냬낶 AccountUpdated;

    internal event 냬낾 PositionUpdated;

    internal 냬낧 GetSymbolDetails(string symbolId, CancellationToken cancellationToken, out string message)
    {
        ApiResult<냬낧> result = 낭<냬낧>(냒냏.RestAPI + a.ai.낒나() + symbolId, cancellationToken);
        message = result.FormattedMessage;
        // A missing Data yields a fresh 냬낧 instead of null, so callers never receive null; the
        // reason for a failure is left in message.
        return result.Data ?? new 냬낧();
    }

    internal Order[] GetOrderHistory(CancellationToken cancellationToken,
        out string message)
    {
        const int pageSize = 500;
        var lastMessage = string.Empty;

        // Each call of this lambda builds the path for the page number it is given and returns
        // that page's data, which may be null; lastMessage is overwritten on every call, so only
        // the message from the last page requested is reported.
        var orders = 낿<Order>(currentPage =>
        {
            // A call on 냒냢.OrderHistory with the token precedes each page request; the fills
            // history does the same with 냒냢.FillsHistory.
            냒냢.OrderHistory.낿(cancellationToken);

            var apiPath = 냒냏.RestAPI + a.ai.낭냣() +
                          a.ai.낭냤() + currentPage +
                          a.ai.낭냡() + pageSize;

            var tuple = 낭<Page<Order>>(apiPath, cancellationToken);
            lastMessage = tuple.FormattedMessage;
            return tuple.Data;
        }, pageSize, cancellationToken);

        message = lastMessage;
        return orders;
    }

    internal Order[] GetOrderHistory(DateTime since,
        DateTime until,
        CancellationToken cancellationToken,
        out string message)
    {
        const int pageSize = 500;
        var lastMessage = string.Empty;

        var orders = 낿<Order>(currentPage =>
        {
            // since and until are converted to Unix milliseconds before being added to the path.
            var apiPath = 냒냏.RestAPI + a.ai.낭냕() +
                          a.ai.낭냤() + currentPage +
                          a.ai.낭냀() + since.ToUnixMilliseconds() +
                          a.ai.낭냞() + until.ToUnixMilliseconds() +
                          a.ai.낭냤() + currentPage +
                          a.ai.낭냡() + pageSize;

            var tuple = 낭<Page<Order>>(apiPath, cancellationToken);
            lastMessage = tuple.FormattedMessage;
            return tuple.Data;
        }, pageSize, cancellationToken);

        message = lastMessage;
        return orders;
    }

    internal Order[] GetOrders(CancellationToken cancellationToken,
        out string message)
    {
        const int pageSize = 500;
        var lastMessage = string.Empty;

        var orders = 낿<Order>(currentPage =>
        {
            var apiPath = 냒냏.RestAPI + a.ai.낭넄() +
                          a.ai.낭냮() + currentPage +
                          a.ai.낭냡() + pageSize;

            var tuple = 낭<Page<Order>>(apiPath, cancellationToken);
            lastMessage = tuple.FormattedMessage;
            return tuple.Data;
        }, pageSize, cancellationToken);

        message = lastMessage;
        return orders;
    }

    internal 냬넅[] GetAccounts(CancellationToken cancellationToken, out string message)
    {
        var tuple = 낭<냬넅[]>(냒냏.RestAPI + a.ai.낒넍(), cancellationToken);
        message = tuple.FormattedMessage;
        // Null data becomes an empty array, so callers can iterate without a null check.
        return tuple.Data ?? Array.Empty<냬넅>();
    }

    internal Order GetOrder(string orderId,
        CancellationToken cancellationToken, out string message)
    {
        var result = 낭<Order>(냒냏.RestAPI + a.ai.넅() + orderId, cancellationToken);
        message = result.FormattedMessage;
        // Unlike the other single lookups, Data is returned as is and is null when nothing was
        // produced.
        return result.Data;
    }

    internal Fill[] GetFillsHistory(DateTime since,
        DateTime until,
        CancellationToken cancellationToken,
        out string message)
    {
        const int pageSize = 500;
        var lastMessage = string.Empty;

        var fills = 낿<Fill>(currentPage =>
        {
            냒냢.FillsHistory.낿(cancellationToken);

            var apiPath = 냒냏.RestAPI + a.ai.낭냼() +
                          a.ai.낭냴() + since.ToUnixMilliseconds() +
                          a.ai.낭냞() + until.ToUnixMilliseconds() +
                          a.ai.낭냤() + currentPage +
                          a.ai.낭냡() + pageSize;

            var tuple = 낭<Page<Fill>>(apiPath, cancellationToken);
            lastMessage = tuple.FormattedMessage;
            return tuple.Data;
        }, pageSize, cancellationToken);

        message = lastMessage;
        return fills;
    }

    internal PlaceOrderResponse PlaceOrder(납냕 newLimitOrderRequest,
        CancellationToken cancellationToken)
    {
        // 냒냏.BrokerInfo is passed along with the request object.
        var tuple = 낿<PlaceOrderResponse>(냒냏.RestAPI + a.ai.낒냓(), newLimitOrderRequest,
            cancellationToken, 냒냏.BrokerInfo);

        // Failure does not throw here: the message and code are copied into the response, and
        // OrderId stays null when Data is null.
        return new PlaceOrderResponse
        {
            ErrorMessage = tuple.FormattedMessage,
            ErrorCode =  tuple.Code,
            OrderId = tuple.Data?.OrderId
        };
    }

    protected override void 낒()
    {
        // Three subscription requests are sent in a fixed order, each built with the flag true.
        낿(낿(true, a.ai.낒냅()));
        낿(낿(true, a.ai.낒낞()));
        낿(낿(true, a.ai.낒낮()));
    }

    internal void SubscribeSymbol(FundingContract request)
    {
        // The request is marked private and batch-capable, and the symbol is added to it before it
        // is sent.
        var subscribeRequest = new 납납(true)
        {
            BaseTopic = a.ai.낭낿(),
            PrivateChannel = true,
            IsBatchSupported = true
        };
        subscribeRequest.낿(request.SymbolId);
        낿(subscribeRequest);
    }

    protected override void 낿(string responseString,
        string topic,
        JObject json)
    {
        // Every branch reads the same token of json into a branch-specific type; if the token is
        // absent or converts to null no event fires, and a topic matching none of the five
        // branches is ignored.
        if (topic == a.ai.낭낒())
        {
            var orderInfo = json.SelectToken(a.ai.낞())?.ToObject<납낟>();
            if (orderInfo != null)
            {
                // The null-conditional invoke skips the call when no handler is attached.
                OrderUpdated?.Invoke(orderInfo);
                return;
            }
        }
        else if (topic == a.ai.낭낭())
        {
			var orderInfo = json.SelectToken(a.ai.낞())?.ToObject<납낟>();
			if (orderInfo != null)
			{
				AdvancedOrderUpdated?.Invoke(orderInfo);
				return;
			}
		}
		else if (topic == a.ai.낭냶()) 
        {
            var accountInfo = json.SelectToken(a.ai.낞())?.ToObject<납냚>();
            if (accountInfo != null)
            {
                AccountUpdated?.Invoke(accountInfo);
                return;
            }
        }
        else if (topic == a.ai.낭냎()) 
        {
            // This topic's payload is read as StopOrderInfo and raised through PositionUpdated.
            var accountInfo = json.SelectToken(a.ai.낞())?.ToObject<StopOrderInfo>();
            if (accountInfo != null)
            {
                PositionUpdated?.Invoke(accountInfo);
                return;
            }
        }
		else if (topic == a.ai.낭낰()) 
        {
            var accountInfo = json.SelectToken(a.ai.낞())?.ToObject<납낺>();
            if (accountInfo != null)
            {
                MarginUpdated?.Invoke(accountInfo);
                return;
            }
        }
	}
}
