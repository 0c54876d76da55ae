/*
 * Loads items between two times by splitting the range into sub-intervals of the configured
 * loading period and paging through each one with the request delegate given to the constructor.
 * Items are streamed lazily with yield. After each page, the start time moves to the last item's
 * time. A per-symbol record of the highest id already returned drops repeated items. Paging in an
 * interval stops on an empty page or on a page shorter than the request limit. Progress is
 * reported once per finished interval, and each step is logged when the context has a logger.
 */
namespace 낙
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using BinanceAPI.Models;
    using BinanceAPI.Models.Trading;
    using StreamConnectionManager.Abstractions;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.BusinessLayer.Utils.Extensions;

    internal class PagedHistoryLoader<T0> : IBinanceHistoryLoader<T0>
        where T0 : IBinanceUniqueObject
    {
        private readonly VendorContext context;
        private readonly HistoryRequest<T0> itemsLoader;
        /// <summary>
        /// Page size that means more items may remain. A page of any other length ends paging for
        /// the interval, so this must match the limit the delegate actually requests.
        /// </summary>
        private readonly int requestLimit;

        public PagedHistoryLoader(
            VendorContext context,
            HistoryRequest<T0> itemsLoader,
            int requestLimit)
        {
            this.context = context;
            this.itemsLoader = itemsLoader;
            this.requestLimit = requestLimit;
        }

        public bool AllowSingleSymbolLoading => false;

        /// <summary>
        /// This is an iterator, so nothing is logged or requested until the caller enumerates it.
        /// If the caller stops enumerating, no further pages are fetched and progress stops being
        /// reported.
        /// </summary>
        public IEnumerable<T0> Load(BinanceHistoryLoadingParameters request)
        {
            var logger = context.Logger;

            // The key only tags the log lines of one call. HashCode.Combine is seeded per process,
            // so the same parameters give a different key in another run.
            var key = HashCode.Combine(request.From, request.To, request.SymbolIds.ToFullString(), request.ForceReload);

            var loadedCount = 0;

            if (logger is not null)
            {
                logger.Log(
                    $"{typeof(T0).Name}{a.co.넌낞()}{key}{a.co.넌낮()}{request.SymbolIds?.Length ?? 0}{a.co.넌낱()}" +
                    $"{request.From.ToString(a.co.냶낿())}{a.co.넌냓()}{request.To.ToString(a.co.냶낿())}{a.co.넌냷()}{request.ForceReload}");
            }

            // The intervals are made into an array so that its Length can serve as the denominator
            // of the progress percentage.
            var intervals = new Interval<DateTime>(request.From, request.To)
                .Split(context.Settings.UserTradesLoadingPeriod, false)
                .ToArray();

            // Maps each symbol to the highest id yielded so far. It is shared by all intervals and
            // pages, so items repeated across an interval boundary are also dropped. For example,
            // if symbol X last yielded id 105, a page holding 104, 105 and 106 for X yields only
            // 106.
            var dict = new Dictionary<string, long>();

            var intervalIndex = 0;

            foreach (var interval in intervals)
            {
                if (logger is not null)
                {
                    logger.Log($"{a.co.낭냻()}{key}{a.co.냶낒()}{interval}");
                }

                var intervalStartTime = interval.From.ToUnixMilliseconds();

                var intervalEndTime = interval.To.ToUnixMilliseconds();

                while (true)
                {
                    if (logger is not null)
                    {
                        logger.Log($"{a.co.낭냻()}{key}{a.co.냶낭()}{intervalStartTime}{a.co.넌냓()}{intervalEndTime}");
                    }

                    // The error output is discarded, and a null result is treated like an empty
                    // page. A failed request therefore quietly ends paging for this interval, and
                    // loading goes on with the next one.
                    var items = BinanceResponseExtensions.GetResult(itemsLoader(intervalStartTime, intervalEndTime, request.CancellationToken), out BinanceError _);

                    if (items is null || items.Length == 0)
                    {
                        if (logger is not null)
                        {
                            logger.Log($"{a.co.낭냻()}{key}{a.co.냶넌()}");
                        }

                        break;
                    }

                    if (logger is not null)
                    {
                        logger.Log($"{a.co.낭냻()}{key}{a.co.냶냶()}{items.Length}{a.co.냶냎()}{items.First().Time}{a.co.냶낰()}{items.Last().Time}");
                    }

                    // The next page starts at the last item's time, not one past it. This keeps
                    // items that share that millisecond, and the id check drops the repeats. If a
                    // page ends at the time it started from, the start moves one past that time so
                    // the same page is not requested again.
                    intervalStartTime = items.Last().Time == intervalStartTime ? intervalStartTime + 1 : items.Last().Time;

                    if (logger is not null)
                    {
                        logger.Log($"{a.co.낭냻()}{key}{a.co.냶낣()}{intervalStartTime}");
                    }

                    foreach (var item in items)
                    {
                        if (dict.TryGetValue(item.Symbol, out var lastId)
                            && lastId >= item.Id)
                        {
                            if (logger is not null)
                            {
                                logger.Log($"{a.co.낭냻()}{key}{a.co.냶냯()}{item.Symbol}{a.co.냶냬()}{lastId}{a.co.냶납()}{item.Id}{a.co.냶낷()}{item.Time}{a.co.낒낰()}{item}{a.co.냯()}");
                            }

                            continue;
                        }

                        dict[item.Symbol] = item.Id;
                        loadedCount++;
                        yield return item;
                    }

                    // A full page means more items may follow from the new start time; a short one
                    // finishes the interval. With a limit of 1000, a page of 1000 items triggers
                    // another request, while a page of 400 moves on to the next interval.
                    if (items.Length != requestLimit)
                    {
                        break;
                    }
                }

                if (logger is not null)
                {
                    logger.Log($"{a.co.낭냻()}{key}{a.co.냶냂()}{interval}");
                }

                // Reported after the interval's items have been yielded. With 4 intervals, the
                // values are 25, 50, 75 and 100.
                request.Progress.Report((intervalIndex + 1) * 100f / intervals.Length);

                intervalIndex++;
            }

            if (logger is not null)
            {
                logger.Log($"{a.co.낭냻()}{key}{a.co.냶낤()}{loadedCount}");
            }
        }
    }
}
