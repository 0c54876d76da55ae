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
        private sealed partial class cl
        {
            /// <summary>
            /// Asks for the account's orders on the given date and blocks for up to three minutes
            /// waiting for the reply.
            /// </summary>
            internal IEnumerable<LineInfo> axt(DateTime curDate)
            {
                var waiter = new ResponseWaiter<OrderReplayInfo>((Interlocked.Increment(ref axr.requestId)));
                // Registered before the request is sent, so a reply that arrives quickly still
                // finds its waiter.
                axr.responcesCache[waiter.RequestId] = waiter;
                axr.oEngine.replayHistoricalOrders(rAccount, curDate.ToString(R_DATE_FORMAT), waiter.RequestId);
                waiter.WaitForResponse(TimeSpan.FromMinutes(3), cancellationToken);
                // Removed whether the wait succeeded or not, so a timed-out waiter does not stay
                // in the cache.
                _ = axr.responcesCache.TryRemove(waiter.RequestId, out var _);
                // A timeout or an empty reply gives an empty sequence, never null.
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
