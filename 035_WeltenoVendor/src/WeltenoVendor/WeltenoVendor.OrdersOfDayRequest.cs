/*
 * Fetches one day's historical orders for an account by sending a replay request and blocking for
 * up to three minutes until the matching response arrives. Also declares SubscribtionInfo, which
 * pairs a context object with subscription flags.
 */
namespace WeltenoVendor
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Net.Http;
    using System.Security.Cryptography;
    using System.Text.Json;
    using System.Threading;

    using com.prideren.rapi;

    using Duende.IdentityModel.OidcClient;


    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.BusinessLayer.Utils.Tooltips;


    public sealed partial class WeltenoVendor : Vendor
    {
        private sealed partial class OrdersOfDayRequest
        {
            internal IEnumerable<LineInfo> RequestOrders(DateTime curDate)
            {
                var waiter = new ResponseWaiter<OrderReplayInfo>(Interlocked.Increment(ref vendor.requestId));
                // The waiter is registered under its new id before the request is sent, so a
                // response that arrives quickly can still be matched to it.
                vendor.responcesCache[waiter.RequestId] = waiter;
                vendor.oEngine.replayHistoricalOrders(rAccount, curDate.ToString(R_DATE_FORMAT), waiter.RequestId);
                waiter.WaitForResponse(TimeSpan.FromMinutes(3), cancellationToken);
                _ = vendor.responcesCache.TryRemove(waiter.RequestId, out var _);
                // If no response was stored, Response is null and an empty array is returned
                // instead of null.
                return waiter.Response?.Orders ?? Array.Empty<LineInfo>();
            }
        }
    }

    public class SubscribtionInfo
    {
        public object Context { get; set; }
        public SubscriptionFlags SubscriptionFlags { get; set; }
    }
}
