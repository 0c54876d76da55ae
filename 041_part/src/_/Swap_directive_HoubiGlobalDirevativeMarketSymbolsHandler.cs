/*
 * Connects a futures vendor and its REST client to the swap derivative market endpoints. 낣낚
 * fetches leverage data through its 낣낺 client and writes it onto the cached symbols in 냻너. It
 * matches entries by Symbol, so every cached entry sharing a symbol name gets the same update. 낣낺
 * builds each request as a POST URL stamped with the platform's current UTC time and sends it
 * through inherited 낒/낿 helpers. Paged queries hand a page-fetching lambda (page size 50) to an
 * inherited pager on the thread pool and wrap the items, error and rate limits into one result.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using HuobiGlobalFullVendor;
using System.Threading.Tasks;
using System.Threading;

namespace 낣
{
    /// <summary>
    /// Vendor layer over 낣낺. The overrides below look up, and fan out over, 냻너.Values by Symbol
    /// string rather than by object identity.
    /// </summary>
    class 낣낚 : 낰.FuturesVendor
    {
        /// <summary>
        /// The same instance handed to the base constructor, kept here under its concrete type for
        /// the leverage-list call in 낒.
        /// </summary>
        private readonly 낣낺 marketClient;

        public 낣낚(낣낺 client) : base(client) 
        {
            marketClient = client;
        }



        /// <summary>
        /// Pulls the leverage list and copies each item's AvailableLevelRates onto every cached
        /// symbol whose Symbol equals item.냐냘. Items without a matching symbol are ignored. On a
        /// non-empty error it returns early, so previously assigned rates stay as they were. Each
        /// item scans all cached values, so the cost grows with items times symbols.
        /// </summary>
        protected override void 낒(CancellationToken token)
        {
            var response = marketClient.냎(token, out var error);
            if (!string.IsNullOrEmpty(error))
            {
                return;
            }
            foreach (var item in response)
            {
                foreach (var symbol in 냻너.Values.Where(s => s.Symbol == item.냐냘))
                {
                    symbol.AvailableLeverageRates = item.AvailableLevelRates;
                }
            }
        }

        /// <summary>
        /// Finds the first cached entry with the info's Symbol and forwards info.Leverage to the
        /// overload below; if none matches, nothing is applied. Taking only the first entry loses
        /// nothing, because that overload expands back to every entry with the same name.
        /// </summary>
        protected override void 낿(낰.낰넂 info, bool apply = true)
        {
            var symbol = 냻너.Values.FirstOrDefault(item => item.Symbol == info.Symbol);
            if (symbol != null)
            {
                낿(symbol, info.Leverage, apply);
            }
        }

        /// <summary>
        /// Calls the base implementation once for each cached entry whose Symbol equals
        /// target.Symbol, not for target itself. A target object absent from the cache still
        /// updates same-named entries, and with no match the base is never called.
        /// </summary>
        protected override void 낿(낣냃 target, int value, bool apply = true)
        {
            foreach (var symbol in 냻너.Values.Where(item => item.Symbol == target.Symbol))
            {
                base.낿(symbol, value, apply);
            }
        }

        /// <summary>
        /// Appends the contract_code constant to the name unchanged. An empty name therefore yields
        /// just the constant.
        /// </summary>
        protected override string 넌(string name)
        {
            return name + Constants.HuobiGlobalDirevativeSwap.SwapMarketData.contract_code;
        }

        /// <summary>
        /// Returns one entry per distinct Symbol: the first that enumeration of 냻너.Values yields
        /// for each name. FirstOrDefault never returns null here because GroupBy produces no empty
        /// groups.
        /// </summary>
        protected override System.Collections.Generic.IList<낣냃> 넌()
        {
            return 냻너.Values.GroupBy(s => s.Symbol).Select(g => g.FirstOrDefault()).ToList();
        }
    }

    /// <summary>
    /// REST client whose methods each pass the endpoint constant, POST and the current UTC time
    /// from the platform's TimeUtils to 냝냹.Build, then send through an inherited generic helper
    /// that deserializes into the requested type.
    /// </summary>
    internal class 낣낺 : 낰.FuturesRestClient
    {
        public 낣낺(낣냜 client) : base(client)
        {

        }

        /// <summary>
        /// Request without a body; the result comes back as an array and any failure text through
        /// error.
        /// </summary>
        internal override 낰.낰넂[] 넌(CancellationToken token, out string error)
        {
            var url = 냝냹.Build(HttpMethod.Post, Constants.Common.CommonInquiry.Get_open_interest_information(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow);
            return 낒<낰.낰넂[]>(url, token, out error);
        }

        internal override 낰.낰냙[] 냶(CancellationToken token, out string error)
        {
            var url = 냝냹.Build(HttpMethod.Post, Constants.Common.CommonInquiry.Get_liquidation_orders(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow);
            return 낒<낰.낰냙[]>(url, token, out error);
        }

        /// <summary>
        /// Feeds 낣낚.낒, which treats a non-empty error as "skip the update".
        /// </summary>
        internal override 낰.낰냏[] 냎(CancellationToken token, out string error)
        {
            var url = 냝냹.Build(HttpMethod.Post, Constants.Common.CommonInquiry.Get_the_total_leverage(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow);
            return 낒<낰.낰냏[]>(url, token, out error);
        }

        /// <summary>
        /// Sends the symbol name and leverRate as a parameter dictionary; the response type and
        /// error come from the inherited 낿 helper.
        /// </summary>
        internal override 낰.낰냌 낿(낣냃 symbol, int leverRate, CancellationToken token, out string error)
        {
            var parameters = new Dictionary<string, object>
            {
                [Constants.Common.symbol] = symbol.Symbol,
                [Constants.Common.leverRate] = leverRate
            };
            var url = 냝냹.Build(HttpMethod.Post, Constants.HuobiGlobalDirevativeSwap.HuobiGlobalDirevativeCommonInquiry.set_swap_cross_order_margin_mode(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냌>(url, parameters, token, out error);
        }


        /// <summary>
        /// Builds one page request. Unlike the single-shot calls it has no out error: the returned
        /// 낣넑 wrapper carries the outcome to the pager.
        /// </summary>
        protected 낣넑<낰.낰냊<낰.낰넀>> GetTradeRecordsPage(낣냃 symbol, short pageIndex, short pageSize, CancellationToken token)
        {
            var parameters = new Dictionary<string, object>
            {
                [Constants.Common.pageSize] = pageSize,
                [Constants.Common.symbol] = symbol.Symbol,
                [Constants.Common.pageIndex] = pageIndex
            };

            var url = 냝냹.Build(HttpMethod.Post, Constants.HuobiGlobalDirevativeSwap.HuobiGlobalDirevativeCommonInquiry.get_swap_trade_records(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냊<낰.낰넀>>(url, parameters, token);
        }

        /// <summary>
        /// Runs the whole paging loop inside Task.Run. The pager supplies each pageIndex, and the
        /// lambda fixes the page size at 50. The token is not passed to Task.Run, so cancellation
        /// is observed only by the pager and the page requests.
        /// </summary>
        internal override Task<낰.낰낯<낰.낰넀[]>> 낿(낣냃 symbol, CancellationToken token)
        {
            return Task.Run(() =>
            {
                // The pager's out error and limits go straight into the result, so callers read
                // failure from Error rather than from an exception at this level.
                var items = 낿<낰.낰넀, 낰.낰냊<낰.낰넀>>((pageIndex) => { return GetTradeRecordsPage(symbol, pageIndex, (short)50, token); }, token, out string error, out HuobiRateLimits limits);
                var result = new 낰.낰낯<낰.낰넀[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
                return result;
            });
        }

        /// <summary>
        /// Same page shape as the trade-records query, but for orders on the get_swap_order
        /// endpoint.
        /// </summary>
        protected 낣넑<낰.낰냊<낰.낰넉>> GetOrdersPage(낣냃 symbol, short pageIndex, short pageSize, CancellationToken token)
        {
            var parameters = new Dictionary<string, object>
            {
                [Constants.Common.pageSize] = pageSize,
                [Constants.Common.symbol] = symbol.Symbol,
                [Constants.Common.pageIndex] = pageIndex
            };

            var url = 냝냹.Build(HttpMethod.Post, Constants.HuobiGlobalDirevativeSwap.HuobiGlobalDirevativeCommonInquiry.get_swap_order(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냊<낰.낰넉>>(url, parameters, token);
        }

        /// <summary>
        /// Order counterpart of the trade-records pager above, using the same fixed 50-item pages.
        /// </summary>
        internal override Task<낰.낰낯<낰.낰넉[]>> 낒(낣냃 symbol, CancellationToken token)
        {
            return Task.Run(() =>
            {
                var items = 낿<낰.낰넉, 낰.낰냊<낰.낰넉>>((pageIndex) => { return GetOrdersPage(symbol, pageIndex, (short)50, token); }, token, out string error, out HuobiRateLimits limits);
                var result = new 낰.낰낯<낰.낰넉[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
                return result;
            });
        }

        /// <summary>
        /// Adds tradeType and createDate to the usual paging keys. The enum is sent as its int
        /// value, so renumbering the enum changes what the server receives.
        /// </summary>
        protected 낣넑<낰.낰냛<낣냮>> GetHistoricalOrdersPage(낣냃 symbol, HuobiGlobalFullVendor.API.HoubiGlobalDirevativeTradeTransactionType tradeType, int createDate, short pageIndex, short pageSize, CancellationToken token)
        {
            var parameters = new Dictionary<string, object>
            {
                [Constants.Common.pageSize] = pageSize,
                [Constants.Common.tradeType] = (int)tradeType,
                [Constants.Common.createDate] = createDate,
                [Constants.Common.symbol] = symbol.Symbol,
                [Constants.Common.pageIndex] = pageIndex
            };

            var url = 냝냹.Build(HttpMethod.Post, Constants.Common.CommonInquiry.Get_historical_orders(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냛<낣냮>>(url, parameters, token);
        }

        internal override Task<낰.낰낯<낣냮[]>> 낿(낣냃 symbol, HuobiGlobalFullVendor.API.HoubiGlobalDirevativeTradeTransactionType tradeType, int createDate, CancellationToken token)
        {
            return Task.Run(() =>
            {
                // Historical orders are paged into 낰.낰냛 pages, unlike the 낰.낰냊 pages used by the
                // other pagers.
                var items = 낿<낣냮, 낰.낰냛<낣냮>>((pageIndex) => { return GetHistoricalOrdersPage(symbol, tradeType, createDate, pageIndex, (short)50, token); }, token, out string error, out HuobiRateLimits limits);
                var result = new 낰.낰낯<낣냮[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
                return result;
            });
        }

        /// <summary>
        /// Fixes tradeType at 0 and adds two entries whose keys, and one value, come from a.az
        /// methods; the endpoint itself also comes from a.az.
        /// </summary>
        protected 낣넑<낰.낰냊<낰.낰넀>> GetTradesByDatePage(낣냃 symbol, int createDate, short pageIndex, short pageSize, CancellationToken token)
        {
            var parameters = new Dictionary<string, object>
            {
                [Constants.Common.pageSize] = pageSize,
                [Constants.Common.tradeType] = 0,
                [a.az.낭넁()] = 0,
                [a.az.낭넏()] = a.az.낭냧(),
                [Constants.Common.createDate] = createDate,
                [Constants.Common.symbol] = symbol.Symbol,
                [Constants.Common.pageIndex] = pageIndex
            };

            var url = 냝냹.Build(HttpMethod.Post, a.az.낭냍(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냊<낰.낰넀>>(url, parameters, token);
        }

        internal override Task<낰.낰낯<낰.낰넀[]>> 낿(낣냃 symbol, int createDate, CancellationToken token)
        {
            return Task.Run(() =>
            {
                var items = 낿<낰.낰넀, 낰.낰냊<낰.낰넀>>((pageIndex) => { return GetTradesByDatePage(symbol, createDate, pageIndex, (short)50, token); }, token, out string error, out HuobiRateLimits limits);
                var result = new 낰.낰낯<낰.낰넀[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
                return result;
            });
        }

        /// <summary>
        /// Like the trade-by-date page, but with only one extra a.az entry and a different a.az
        /// endpoint.
        /// </summary>
        protected 낣넑<낰.낰냊<낰.낰넉>> GetOrdersByDatePage(낣냃 symbol, int createDate, short pageIndex, short pageSize, CancellationToken token)
        {
            var parameters = new Dictionary<string, object>
            {
                [Constants.Common.pageSize] = pageSize,
                [Constants.Common.tradeType] = 0,
                [a.az.낭넏()] = a.az.낭넑(),
                [Constants.Common.createDate] = createDate,
                [Constants.Common.symbol] = symbol.Symbol,
                [Constants.Common.pageIndex] = pageIndex
            };

            var url = 냝냹.Build(HttpMethod.Post, a.az.낭냉(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냊<낰.낰넉>>(url, parameters, token);
        }

        /// <summary>
        /// Date-filtered order pager; createDate is captured once and reused for every page.
        /// </summary>
        internal override Task<낰.낰낯<낰.낰넉[]>> 낒(낣냃 symbol, int createDate, CancellationToken token)
        {
            return Task.Run(() =>
            {
                var items = 낿<낰.낰넉, 낰.낰냊<낰.낰넉>>((pageIndex) => { return GetOrdersByDatePage(symbol, createDate, pageIndex, (short)50, token); }, token, out string error, out HuobiRateLimits limits);
                var result = new 낰.낰낯<낰.낰넉[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
                return result;
            });
        }

        /// <summary>
        /// This method and the two 낭/낒 overloads below post the caller's 낰.낰냢 request object
        /// directly instead of a dictionary. The three differ only in the endpoint constant.
        /// </summary>
        internal override 낰.낰나 낿(낰.낰냢 request, CancellationToken token, out string error)
        {
            var url = 냝냹.Build(HttpMethod.Post, Constants.Common.CommonInquiry.Get_switch_the_lever_ratio_range_of_swap_cross_contracts(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰나>(url, request, token, out error);
        }

        /// <summary>
        /// Looks up one trade by its Symbol and OrderId.
        /// </summary>
        internal override 낰.낰냑 낿(낰.낰넀 trade, CancellationToken token, out string error)
        {
            var parameters = new Dictionary<string, object>
            {
                [Constants.Common.symbol] = trade.Symbol,
                [Constants.Common.orderId] = trade.OrderId
            };

            var url = 냝냹.Build(HttpMethod.Post, Constants.HuobiGlobalDirevativeSwap.HuobiGlobalDirevativeCommonInquiry.get_swap_trade(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냑>(url, parameters, token, out error);
        }

        internal override 낰.낰나 낭(낰.낰냢 request, CancellationToken token, out string error)
        {
            var url = 냝냹.Build(HttpMethod.Post, Constants.Common.CommonInquiry.Get_switch_the_delever_ratio_range_of_swap_cross_contracts(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰나>(url, request, token, out error);
        }

        /// <summary>
        /// Same Symbol/OrderId lookup as the trade overload, but sent to the order-detail endpoint.
        /// </summary>
        internal override 낰.낰냑 낿(낰.낰넉 order, CancellationToken token, out string error)
        {
            var parameters = new Dictionary<string, object>
            {
                [Constants.Common.symbol] = order.Symbol,
                [Constants.Common.orderId] = order.OrderId
            };

            var url = 냝냹.Build(HttpMethod.Post, Constants.HuobiGlobalDirevativeSwap.HuobiGlobalDirevativeCommonInquiry.get_swap_order_detail(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냑>(url, parameters, token, out error);
        }

        internal override 낰.낰나 낒(낰.낰냢 request, CancellationToken token, out string error)
        {
            var url = 냝냹.Build(HttpMethod.Post, Constants.Common.CommonInquiry.Get_switch_the_margin_offset_rate_range_of_swap_cross_contracts(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰나>(url, request, token, out error);
        }
    }

}
