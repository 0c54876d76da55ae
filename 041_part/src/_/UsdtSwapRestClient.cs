/*
 * Builds POST request addresses and hands them, with a parameter dictionary or a request object,
 * to inherited generic helpers that return typed results and report failure through an out error
 * string. Most operations come in pairs: an override of a base member and an internal sibling that
 * differs only in the a.az path key passed to the builder. List queries are split in two. A
 * protected fetcher requests one page by index and size. A Task-returning wrapper runs on the
 * thread pool, fixes the page size at 50, and gives the fetcher to an inherited pager that returns
 * items, error and rate limits together. Two methods join the results of two requests and drop
 * both on any failure. The stream override registers four API-key topics before deferring to the
 * base.
 */
using System.Linq;
using static System.Net.Http.HttpMethod;
using System.Threading;
using System.Threading.Tasks;
using System.Collections.Generic;

using HuobiGlobalFullVendor.API;

using StreamConnectionManager;
using StreamConnectionManager.Models;

using TradingPlatform.BusinessLayer.Core.Instance;

namespace 낣
{
    /// <summary>
    /// Members here only choose path keys and parameters. Turning a built address into a typed
    /// result, paging, and stream handling are left to inherited members of 낰.낰냾.
    /// </summary>
    internal class UsdtSwapRestClient : 낰.낰냾
    {
        #region -- Public constructors --

        /// <summary>
        /// Settings go straight to the base constructor. This type keeps no fields, so every call
        /// below reads only its arguments and inherited members.
        /// </summary>
        public UsdtSwapRestClient(낣냜 settings) : base(settings) { }

        #endregion

        #region -- Private methods --

        /// <summary>
        /// The address is built fresh on each call, so the time given to 냝냹.Build is always the
        /// current UTC time, never a stored one. The inherited 낒 returns the array and reports any
        /// failure through error.
        /// </summary>
        internal override 낰.낰냏[] 냎(CancellationToken cancellationToken, out string error)
        {
            string url = 냝냹.Build(Post, a.az.낭넄(), TimeUtils.DateTimeUtcNow);
            return 낒<낰.낰냏[]>(url, cancellationToken, out error);
        }

        /// <summary>
        /// Twin of 냎 with the same result type and error flow. Only the path key given to the
        /// builder differs.
        /// </summary>
        internal 낰.낰냏[] 낰(CancellationToken cancellationToken, out string error)
        {
            string url = 냝냹.Build(Post, a.az.낭냮(), TimeUtils.DateTimeUtcNow);
            return 낒<낰.낰냏[]>(url, cancellationToken, out error);
        }

        /// <summary>
        /// Sends the symbol's contract code and an integer value as a two-entry dictionary to the
        /// dictionary-taking 낿 overload. The int is boxed as object and no range check is made on
        /// it here, so any value, zero or negative included, is passed on unchanged.
        /// </summary>
        internal override 낰.낰냌 낿(낣냒 symbol, int value, CancellationToken cancellationToken, out string error)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭냴()] = symbol.ContractCode,
                [a.az.낭냖()] = value
            };

            string url = 냝냹.Build(Post, a.az.낭냄(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냌>(url, parameters, cancellationToken, out error);
        }

        /// <summary>
        /// Same two parameters as the override above, sent under a different path key.
        /// </summary>
        internal 낰.낰냌 bg(낣냒 symbol, int value, CancellationToken cancellationToken, out string error)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭냴()] = symbol.ContractCode,
                [a.az.낭냖()] = value
            };

            string url = 냝냹.Build(Post, a.az.낭냋(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냌>(url, parameters, cancellationToken, out error);
        }

        /// <summary>
        /// Joins lists from two separate requests. The second request is sent only when the first
        /// left error empty and no cancellation was requested, so a failing first call costs one
        /// request, not two.
        /// </summary>
        internal override 낣냪[] 넌(CancellationToken cancellationToken, out string error)
        {
            string url = 냝냹.Build(Post, a.az.낭낟(), TimeUtils.DateTimeUtcNow);
            낣냪[] first = 낒<낣냪[]>(url, cancellationToken, out error);

            // Returns an empty array rather than null or a partial list. error keeps the failed
            // call's text, which lets callers tell a failure from a genuinely empty result.
            if (!string.IsNullOrEmpty(error) || cancellationToken.IsCancellationRequested)
            {
                return new 낣냪[0];
            }

            // The address is rebuilt rather than reused, so the second request carries its own,
            // later timestamp.
            url = 냝냹.Build(Post, a.az.낭냆(), TimeUtils.DateTimeUtcNow);
            낣냪[] second = 낒<낣냪[]>(url, cancellationToken, out error);

            // A failure here discards the first list too, so callers get both lists or nothing.
            // error now holds the second call's text, replacing the empty value left by the first
            // call.
            if (!string.IsNullOrEmpty(error) || cancellationToken.IsCancellationRequested)
            {
                return new 낣냪[0];
            }

            // Concat keeps order and does not remove duplicates. For example, 3 items from the
            // first call and 2 from the second give 5, with the first three from the first call.
            return first.Concat(second).ToArray();
        }

        /// <summary>
        /// Same two-step join as 넌, for another item type and another pair of path keys, with the
        /// same early empty returns on error or cancellation.
        /// </summary>
        internal override 낣냟[] 냶(CancellationToken cancellationToken, out string error)
        {
            string url = 냝냹.Build(Post, a.az.낭냘(), TimeUtils.DateTimeUtcNow);
            낣냟[] first = 낒<낣냟[]>(url, cancellationToken, out error);

            if (!string.IsNullOrEmpty(error) || cancellationToken.IsCancellationRequested)
            {
                return new 낣냟[0];
            }

            url = 냝냹.Build(Post, a.az.낭날(), TimeUtils.DateTimeUtcNow);
            낣냟[] second = 낒<낣냟[]>(url, cancellationToken, out error);

            if (!string.IsNullOrEmpty(error) || cancellationToken.IsCancellationRequested)
            {
                return new 낣냟[0];
            }

            return first.Concat(second).ToArray();
        }

        /// <summary>
        /// Fetches one page: page size, contract code and page index as a dictionary. It has no out
        /// error; the 낣넑 value returned by this 낿 overload is what the paging helper in the wrapper
        /// receives for each page index.
        /// </summary>
        protected 낣넑<낰.낰냊<낣냖>> 낿(낣냒 symbol, short pageIndex, short pageSize, CancellationToken cancellationToken)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭남()] = pageSize,
                [a.az.낭냴()] = symbol.ContractCode,
                [a.az.낭낺()] = pageIndex
            };

            string url = 냝냹.Build(Post, a.az.낭낚(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냊<낣냖>>(url, parameters, cancellationToken);
        }

        /// <summary>
        /// Runs the paged read on a thread-pool task so the caller is not blocked. The lambda fixes
        /// the page size at 50 and lets the inherited 낿&lt;TItem, TPage&gt; choose each page index.
        /// Items, error and rate limits come back through that helper and are copied into one
        /// result object unchanged.
        /// </summary>
        internal override Task<낰.낰낯<낣냖[]>> 낿(낣냒 symbol, CancellationToken cancellationToken)
        {
            return Task.Run(() =>
            {
                // The lambda captures symbol and cancellationToken, so every page uses the same
                // contract and can observe the same cancellation. The literal 50 is a constant
                // that fits in short, so it needs no cast.
                낣냖[] items = 낿<낣냖, 낰.낰냊<낣냖>>((short pageIndex) => 낿(symbol, pageIndex, 50, cancellationToken), cancellationToken, out string error, out HuobiRateLimits limits);
                return new 낰.낰낯<낣냖[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
            });
        }

        /// <summary>
        /// Same page request as the 낣냖 fetcher above, for 낣냴 items and another path key.
        /// </summary>
        protected 낣넑<낰.낰냊<낣냴>> 낒(낣냒 symbol, short pageIndex, short pageSize, CancellationToken cancellationToken)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭남()] = pageSize,
                [a.az.낭냴()] = symbol.ContractCode,
                [a.az.낭낺()] = pageIndex
            };

            string url = 냝냹.Build(Post, a.az.낭냸(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냊<낣냴>>(url, parameters, cancellationToken);
        }

        /// <summary>
        /// Same wrapper pattern: page size 50, this class's 낒 fetcher for each page index, and
        /// items, error and limits packed together.
        /// </summary>
        internal override Task<낰.낰낯<낣냴[]>> 낒(낣냒 symbol, CancellationToken cancellationToken)
        {
            return Task.Run(() =>
            {
                낣냴[] items = 낿<낣냴, 낰.낰냊<낣냴>>((short pageIndex) => 낒(symbol, pageIndex, 50, cancellationToken), cancellationToken, out string error, out HuobiRateLimits limits);
                return new 낰.낰낯<낣냴[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
            });
        }

        /// <summary>
        /// Same page request as the first 낣냖 fetcher, differing only in the path key.
        /// </summary>
        protected 낣넑<낰.낰냊<낣냖>> 낭(낣냒 symbol, short pageIndex, short pageSize, CancellationToken cancellationToken)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭남()] = pageSize,
                [a.az.낭냴()] = symbol.ContractCode,
                [a.az.낭낺()] = pageIndex
            };

            string url = 냝냹.Build(Post, a.az.낭낸(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냊<낣냖>>(url, parameters, cancellationToken);
        }

        /// <summary>
        /// Sibling wrapper that pages through 낭 with size 50.
        /// </summary>
        internal Task<낰.낰낯<낣냖[]>> bh(낣냒 symbol, CancellationToken cancellationToken)
        {
            return Task.Run(() =>
            {
                낣냖[] items = 낿<낣냖, 낰.낰냊<낣냖>>((short pageIndex) => 낭(symbol, pageIndex, 50, cancellationToken), cancellationToken, out string error, out HuobiRateLimits limits);
                return new 낰.낰낯<낣냖[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
            });
        }

        /// <summary>
        /// Same page request for 낣냴 items under yet another path key.
        /// </summary>
        protected 낣넑<낰.낰냊<낣냴>> 넌(낣냒 symbol, short pageIndex, short pageSize, CancellationToken cancellationToken)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭남()] = pageSize,
                [a.az.낭냴()] = symbol.ContractCode,
                [a.az.낭낺()] = pageIndex
            };

            string url = 냝냹.Build(Post, a.az.낭낦(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냊<낣냴>>(url, parameters, cancellationToken);
        }

        /// <summary>
        /// Sibling wrapper that pages through 넌 with size 50.
        /// </summary>
        internal Task<낰.낰낯<낣냴[]>> bi(낣냒 symbol, CancellationToken cancellationToken)
        {
            return Task.Run(() =>
            {
                낣냴[] items = 낿<낣냴, 낰.낰냊<낣냴>>((short pageIndex) => 넌(symbol, pageIndex, 50, cancellationToken), cancellationToken, out string error, out HuobiRateLimits limits);
                return new 낰.낰낯<낣냴[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
            });
        }

        /// <summary>
        /// Adds a transaction type and a day count to the page request. The enum is cast to int, so
        /// its numeric value is sent, not its name. days is passed through without any check.
        /// </summary>
        protected 낣넑<낰.낰냛<낣냮>> 낿(낣냒 symbol, HoubiGlobalDirevativeTradeTransactionType transactionType, int days, short pageIndex, short pageSize, CancellationToken cancellationToken)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭남()] = pageSize,
                [a.az.낭낽()] = (int)transactionType,
                [a.az.낭냵()] = days,
                [a.az.낭냴()] = symbol.ContractCode,
                [a.az.낭낺()] = pageIndex
            };

            string url = 냝냹.Build(Post, a.az.낭냚(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냛<낣냮>>(url, parameters, cancellationToken);
        }

        /// <summary>
        /// The lambda captures transactionType and days, so every page request repeats the same
        /// filters and only the page index changes between calls.
        /// </summary>
        internal override Task<낰.낰낯<낣냮[]>> 낿(낣냒 symbol, HoubiGlobalDirevativeTradeTransactionType transactionType, int days, CancellationToken cancellationToken)
        {
            return Task.Run(() =>
            {
                낣냮[] items = 낿<낣냮, 낰.낰냛<낣냮>>((short pageIndex) => 낿(symbol, transactionType, days, pageIndex, 50, cancellationToken), cancellationToken, out string error, out HuobiRateLimits limits);
                return new 낰.낰낯<낣냮[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
            });
        }

        /// <summary>
        /// Same filtered page request as the one above, differing only in the path key.
        /// </summary>
        protected 낣넑<낰.낰냛<낣냮>> 낒(낣냒 symbol, HoubiGlobalDirevativeTradeTransactionType transactionType, int days, short pageIndex, short pageSize, CancellationToken cancellationToken)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭남()] = pageSize,
                [a.az.낭낽()] = (int)transactionType,
                [a.az.낭냵()] = days,
                [a.az.낭냴()] = symbol.ContractCode,
                [a.az.낭낺()] = pageIndex
            };

            string url = 냝냹.Build(Post, a.az.낭냇(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냛<낣냮>>(url, parameters, cancellationToken);
        }

        /// <summary>
        /// Sibling wrapper that pages through the 낒 fetcher with the same captured filters.
        /// </summary>
        internal Task<낰.낰낯<낣냮[]>> bj(낣냒 symbol, HoubiGlobalDirevativeTradeTransactionType transactionType, int days, CancellationToken cancellationToken)
        {
            return Task.Run(() =>
            {
                낣냮[] items = 낿<낣냮, 낰.낰냛<낣냮>>((short pageIndex) => 낒(symbol, transactionType, days, pageIndex, 50, cancellationToken), cancellationToken, out string error, out HuobiRateLimits limits);
                return new 낰.낰낯<낣냮[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
            });
        }

        /// <summary>
        /// Besides paging and the contract code, this sends two keys fixed at 0 and one fixed at
        /// the a.az.낭냧 value. Only days, page index and page size come from the caller, so those
        /// fixed filters can't be changed through this method.
        /// </summary>
        protected 낣넑<낰.낰냊<낣냖>> 낿(낣냒 symbol, int days, short pageIndex, short pageSize, CancellationToken cancellationToken)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭남()] = pageSize,
                [a.az.낭낽()] = 0,
                [a.az.낭넁()] = 0,
                [a.az.낭넏()] = a.az.낭냧(),
                [a.az.낭냵()] = days,
                [a.az.낭냴()] = symbol.ContractCode,
                [a.az.낭낺()] = pageIndex
            };

            string url = 냝냹.Build(Post, a.az.낭냪(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냊<낣냖>>(url, parameters, cancellationToken);
        }

        /// <summary>
        /// Wrapper over the day-based fetcher, with page size 50 and days captured for every page.
        /// </summary>
        internal override Task<낰.낰낯<낣냖[]>> 낿(낣냒 symbol, int days, CancellationToken cancellationToken)
        {
            return Task.Run(() =>
            {
                낣냖[] items = 낿<낣냖, 낰.낰냊<낣냖>>((short pageIndex) => 낿(symbol, days, pageIndex, 50, cancellationToken), cancellationToken, out string error, out HuobiRateLimits limits);
                return new 낰.낰낯<낣냖[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
            });
        }

        /// <summary>
        /// Same fixed filters and caller values as the day-based 낣냖 fetcher above, with a different
        /// path key.
        /// </summary>
        protected 낣넑<낰.낰냊<낣냖>> 낒(낣냒 symbol, int days, short pageIndex, short pageSize, CancellationToken cancellationToken)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭남()] = pageSize,
                [a.az.낭낽()] = 0,
                [a.az.낭넁()] = 0,
                [a.az.낭넏()] = a.az.낭냧(),
                [a.az.낭냵()] = days,
                [a.az.낭냴()] = symbol.ContractCode,
                [a.az.낭낺()] = pageIndex
            };

            string url = 냝냹.Build(Post, a.az.낭냟(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냊<낣냖>>(url, parameters, cancellationToken);
        }

        /// <summary>
        /// Sibling wrapper that pages through this class's day-based 낒 with size 50.
        /// </summary>
        internal Task<낰.낰낯<낣냖[]>> bk(낣냒 symbol, int days, CancellationToken cancellationToken)
        {
            return Task.Run(() =>
            {
                낣냖[] items = 낿<낣냖, 낰.낰냊<낣냖>>((short pageIndex) => 낒(symbol, days, pageIndex, 50, cancellationToken), cancellationToken, out string error, out HuobiRateLimits limits);
                return new 낰.낰낯<낣냖[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
            });
        }

        /// <summary>
        /// Like the day-based 낣냖 fetcher but for 낣냴 items. It sends one key fixed at 0 instead of
        /// two, and its fixed string key takes the a.az.낭넑 value rather than a.az.낭냧.
        /// </summary>
        protected 낣넑<낰.낰냊<낣냴>> 낭(낣냒 symbol, int days, short pageIndex, short pageSize, CancellationToken cancellationToken)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭남()] = pageSize,
                [a.az.낭낽()] = 0,
                [a.az.낭넏()] = a.az.낭넑(),
                [a.az.낭냵()] = days,
                [a.az.낭냴()] = symbol.ContractCode,
                [a.az.낭낺()] = pageIndex
            };

            string url = 냝냹.Build(Post, a.az.낭낵(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냊<낣냴>>(url, parameters, cancellationToken);
        }

        /// <summary>
        /// Wrapper over the day-based 낣냴 fetcher, with page size 50 and days captured.
        /// </summary>
        internal override Task<낰.낰낯<낣냴[]>> 낒(낣냒 symbol, int days, CancellationToken cancellationToken)
        {
            return Task.Run(() =>
            {
                낣냴[] items = 낿<낣냴, 낰.낰냊<낣냴>>((short pageIndex) => 낭(symbol, days, pageIndex, 50, cancellationToken), cancellationToken, out string error, out HuobiRateLimits limits);
                return new 낰.낰낯<낣냴[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
            });
        }

        /// <summary>
        /// Same parameters as the fetcher above under another path key.
        /// </summary>
        protected 낣넑<낰.낰냊<낣냴>> 넌(낣냒 symbol, int days, short pageIndex, short pageSize, CancellationToken cancellationToken)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭남()] = pageSize,
                [a.az.낭낽()] = 0,
                [a.az.낭넏()] = a.az.낭넑(),
                [a.az.낭냵()] = days,
                [a.az.낭냴()] = symbol.ContractCode,
                [a.az.낭낺()] = pageIndex
            };

            string url = 냝냹.Build(Post, a.az.낭났(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냊<낣냴>>(url, parameters, cancellationToken);
        }

        /// <summary>
        /// Sibling wrapper that pages through this day-based 넌 with size 50.
        /// </summary>
        internal Task<낰.낰낯<낣냴[]>> bl(낣냒 symbol, int days, CancellationToken cancellationToken)
        {
            return Task.Run(() =>
            {
                낣냴[] items = 낿<낣냴, 낰.낰냊<낣냴>>((short pageIndex) => 넌(symbol, days, pageIndex, 50, cancellationToken), cancellationToken, out string error, out HuobiRateLimits limits);
                return new 낰.낰낯<낣냴[]>
                {
                    Error = error,
                    Items = items,
                    Limits = limits
                };
            });
        }

        /// <summary>
        /// Passes the caller's request object itself, not a dictionary, to the request-taking 낿
        /// overload. Its encoding is left to that helper.
        /// </summary>
        internal 낰.낰나 넌(낰.낰냢 request, CancellationToken cancellationToken, out string error)
        {
            string url = 냝냹.Build(Post, a.az.낭낡(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰나>(url, request, cancellationToken, out error);
        }

        /// <summary>
        /// Override twin of 넌: same request and result types, different path key.
        /// </summary>
        internal override 낰.낰나 낿(낰.낰냢 request, CancellationToken cancellationToken, out string error)
        {
            string url = 냝냹.Build(Post, a.az.낭낲(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰나>(url, request, cancellationToken, out error);
        }

        /// <summary>
        /// Identifies one order only by the contract code and order id read from the 낣냖 item. No
        /// other field of the order is sent.
        /// </summary>
        internal override 낰.낰냑 낿(낣냖 order, CancellationToken cancellationToken, out string error)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭냴()] = order.ContractCode,
                [a.az.낭낕()] = order.OrderId
            };

            string url = 냝냹.Build(Post, a.az.낭낢(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냑>(url, parameters, cancellationToken, out error);
        }

        /// <summary>
        /// Same order-identifying parameters as the override above, under another path key.
        /// </summary>
        internal 낰.낰냑 bm(낣냖 order, CancellationToken cancellationToken, out string error)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭냴()] = order.ContractCode,
                [a.az.낭낕()] = order.OrderId
            };

            string url = 냝냹.Build(Post, a.az.낭낶(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냑>(url, parameters, cancellationToken, out error);
        }

        /// <summary>
        /// Same contract-code and order-id pair, read from a 낣냴 item instead.
        /// </summary>
        internal override 낰.낰냑 낿(낣냴 order, CancellationToken cancellationToken, out string error)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭냴()] = order.ContractCode,
                [a.az.낭낕()] = order.OrderId
            };

            string url = 냝냹.Build(Post, a.az.낭낾(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냑>(url, parameters, cancellationToken, out error);
        }

        /// <summary>
        /// Sibling of the 낣냴 override above with its own path key.
        /// </summary>
        internal 낰.낰냑 bn(낣냴 order, CancellationToken cancellationToken, out string error)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>
            {
                [a.az.낭냴()] = order.ContractCode,
                [a.az.낭낕()] = order.OrderId
            };

            string url = 냝냹.Build(Post, a.az.낭낓(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰냑>(url, parameters, cancellationToken, out error);
        }

        /// <summary>
        /// Request-object call like 넌, under the 낭낻 path key.
        /// </summary>
        internal override 낰.낰나 낒(낰.낰냢 request, CancellationToken cancellationToken, out string error)
        {
            string url = 냝냹.Build(Post, a.az.낭낻(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰나>(url, request, cancellationToken, out error);
        }

        /// <summary>
        /// Non-override twin of 낒 with its own path key.
        /// </summary>
        internal 낰.낰나 냶(낰.낰냢 request, CancellationToken cancellationToken, out string error)
        {
            string url = 냝냹.Build(Post, a.az.낭냐(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰나>(url, request, cancellationToken, out error);
        }

        /// <summary>
        /// Request-object call under the 낭냝 path key, with the same error flow.
        /// </summary>
        internal override 낰.낰나 낭(낰.낰냢 request, CancellationToken cancellationToken, out string error)
        {
            string url = 냝냹.Build(Post, a.az.낭냝(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰나>(url, request, cancellationToken, out error);
        }

        /// <summary>
        /// Non-override twin of 낭 with its own path key.
        /// </summary>
        internal 낰.낰나 냎(낰.낰냢 request, CancellationToken cancellationToken, out string error)
        {
            string url = 냝냹.Build(Post, a.az.낭냜(), TimeUtils.DateTimeUtcNow);
            return 낿<낰.낰나>(url, request, cancellationToken, out error);
        }

        /// <summary>
        /// Declares four streams, each using the API key from 낻내 as its topic, so all four are
        /// bound to the same credentials. The token and flag are then passed unchanged to the base.
        /// </summary>
        protected override void 낿(CancellationToken cancellationToken, bool unsubscribe = false)
        {
            StreamMetadata[] streams =
            {
                new StreamMetadata
                {
                    Name = a.az.낭냻(),
                    Topic = 낻내.ApiKey
                },
                new StreamMetadata
                {
                    Name = a.az.낭냁(),
                    Topic = 낻내.ApiKey
                },
                new StreamMetadata
                {
                    Name = a.az.낭냱(),
                    Topic = 낻내.ApiKey
                },
                new StreamMetadata
                {
                    Name = a.az.낭냠(),
                    Topic = 낻내.ApiKey
                }
            };

            // One flag drives both directions with the same stream array, so whatever is added on
            // subscribe is removed the same way on unsubscribe. The third argument is null in both
            // calls.
            if (unsubscribe)
            {
                냝낱.Unsubscribe(냝낪, streams, null);
            }
            else
            {
                냝낱.Subscribe(냝낪, streams, null);
            }

            // The base is called last in both branches, after these four streams have been
            // subscribed or removed.
            base.낿(cancellationToken, unsubscribe);
        }

        #endregion
    }
}
