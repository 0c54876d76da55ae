/*
 * Fetches the user's trading accounts from the server by sending one accounts request and blocking
 * until the matching report arrives or the wait ends. The request is tracked through a
 * ResponseWaiter held in requestsCache under a fresh request id, and removed again after the wait.
 * The report's brokerage, sales-series and account tree is flattened into one MessageAccount per
 * account id. The result replaces messageAccountCache, and the method can also set
 * cachedFromAllowedFCMId.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Metrics;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Json;
using System.Net.WebSockets;
using System.Threading;
using TradingAccount2;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using WebAPI2;

namespace QUAREVIAVendor
{
    public sealed partial class QUAREVIAVendor : Vendor
    {
        /// <summary>
        /// Returns an empty list, leaving messageAccountCache untouched, when the wait gives no
        /// response; otherwise it returns the freshly built accounts.
        /// </summary>
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            // Interlocked.Increment gives each concurrent request its own id, even when several
            // threads call this at once.
            var accountGettingWaiter = new ResponseWaiter<AccountsReport>(Interlocked.Increment(ref this.requestId));
            // The waiter is stored under its id before the message is sent, so the entry already
            // exists by the time the request goes out.
            this.requestsCache[accountGettingWaiter.RequestId] = accountGettingWaiter;
            var clientMessage = new ClientMsg();
            // The request id is cast to uint for the wire message; the waiter keeps the int form
            // used as the cache key.
            clientMessage.InformationRequests.Add(new InformationRequest
            {
                Id = (uint)accountGettingWaiter.RequestId,
                AccountsRequest = new AccountsRequest(),
            });

            this.SendMessage(clientMessage);

            // Blocks the calling thread for up to 30 seconds, or less if the token is cancelled.
            var waitResult = accountGettingWaiter.WaitForResponse(TimeSpan.FromSeconds(30), token);
            // Removed whatever the wait returned, so timed-out or cancelled requests do not stay
            // in requestsCache.
            this.requestsCache.TryRemove(accountGettingWaiter.RequestId, out _);

            if (!waitResult)
            {
                return new List<MessageAccount>();
            }

            // Keyed by the numeric account id. If the same id appears under two brokerages or
            // sales series, the later entry overwrites the earlier one, along with its brokerage
            // and series details.
            var accountsCache = new Dictionary<int, MessageAccount>();

            foreach (var brokerage in accountGettingWaiter.Response.Brokerages)
            {
                foreach (var seriesOfSales in brokerage.SalesSeries)
                {
                    foreach (var account in seriesOfSales.Accounts)
                    {
                        // Every account is reported with hedge netting. The additional info items
                        // are all typed as strings, so booleans such as IsViewOnly appear as
                        // "True" or "False".
                        accountsCache[account.AccountId] = new MessageAccount
                        {
                            AccountId = account.AccountId.ToString(),
                            AccountName = account.Name,
                            NettingType = NettingType.Hedge,
                            AccountAdditionalInfo = new List<AdditionalInfoItem>
                            {
                                new AdditionalInfoItem
                                {
                                    // SortIndex values run from 1010 to 1070 in steps of 10, which
                                    // fixes the display order of these fields within
                                    // KEY_INFO_GROUP.
                                    GroupInfo = KEY_INFO_GROUP,
                                    Id = "FCM id",
                                    NameKey = loc.key("FCM id"),
                                    ToolTipKey = loc.key("Brokerage firm ID in QUAREVIA trade routing system."),
                                    DataType = ComparingType.String,
                                    Value = brokerage.Id,
                                    SortIndex = 1010,
                                },
                                new AdditionalInfoItem
                                {
                                    GroupInfo = KEY_INFO_GROUP,
                                    Id = "FCM name",
                                    NameKey = loc.key("FCM name"),
                                    ToolTipKey = loc.key("Brokerage firm name."),
                                    DataType = ComparingType.String,
                                    Value = brokerage.Name,
                                    SortIndex = 1020,
                                },
                                new AdditionalInfoItem
                                {
                                    GroupInfo = KEY_INFO_GROUP,
                                    Id = "FCM account id",
                                    NameKey = loc.key("FCM account id"),
                                    ToolTipKey = loc.key("Account ID in Brokerage Firm."),
                                    DataType = ComparingType.String,
                                    Value = account.BrokerageAccountId,
                                    SortIndex = 1030,
                                },
                                new AdditionalInfoItem
                                {
                                    GroupInfo = KEY_INFO_GROUP,
                                    Id = "View only",
                                    NameKey = loc.key("View only"),
                                    ToolTipKey = loc.key("True if user can only monitor this account without trading."),
                                    DataType = ComparingType.String,
                                    Value = account.IsViewOnly.ToString(),
                                    SortIndex = 1040,
                                },
                                new AdditionalInfoItem
                                {
                                    GroupInfo = KEY_INFO_GROUP,
                                    Id = "SalesSeriesName",
                                    NameKey = loc.key("Sales series name"),
                                    DataType = ComparingType.String,
                                    Value = seriesOfSales.Name,
                                    SortIndex = 1050,
                                },
                                new AdditionalInfoItem
                                {
                                    GroupInfo = KEY_INFO_GROUP,
                                    Id = "SalesSeriesNumber",
                                    NameKey = loc.key("Sales series number"),
                                    ToolTipKey = loc.key("Sales series number in QUAREVIA trade routing system."),
                                    DataType = ComparingType.String,
                                    Value = seriesOfSales.Number,
                                    SortIndex = 1060,
                                },
                                new AdditionalInfoItem
                                {
                                    GroupInfo = KEY_INFO_GROUP,
                                    Id = "IsGroupMember",
                                    NameKey = loc.key("Group account member"),
                                    ToolTipKey = loc.key("True if it is a group account member"),
                                    DataType = ComparingType.String,
                                    Value = account.IsGroupMember.ToString(),
                                    SortIndex = 1070,
                                },
                            },
                        };
                    }

                    // This check sits inside the sales-series loop, so it runs once per sales
                    // series. A listed brokerage with no sales series never sets the flag.
                    if (brokerage.Id is 294 or 407 or 4995)
                    {
                        // The flag is only ever set to true here and never cleared in this method,
                        // so it stays true after any earlier call has set it.
                        this.cachedFromAllowedFCMId = true;
                    }
                }
            }

            // Replaces the previous cache wholesale instead of merging. Accounts missing from this
            // report therefore drop out of the cache.
            this.messageAccountCache = new ReadOnlyDictionary<int, MessageAccount>(accountsCache);
            // Returns a new list copied from the cached values, so callers can change the list
            // without altering messageAccountCache.
            return this.messageAccountCache.Values.ToList();
        }
    }
}
