/*
 * Serves historical ticks and bars. LoadHistory sends tick requests to GetHistoryTick, periods
 * under a day to GetHistoryTime, and a day or longer to GetHistoryBar. Each of these submits one
 * history request through the usual waiter and converts the collected rows into platform history
 * items. An unsupported request, failed wait or missing response gives an empty list.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using IQFeedVendor.DerivativeInfoParcer;
using IQFeedVendor.IQFeedApi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace IQFeedVendor
{
    public sealed partial class IQFeedVendor
    {
        /// <summary>
        /// Ticks come as trades or as bid/ask, while time bars come only from trades. The platform
        /// is asked to load ticks in one-hour spans.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            var historyMetadata = new HistoryMetadata();
            historyMetadata.AllowedAggregations = new string[] { "Ticks", "Periods" };
            historyMetadata.AllowedPeriodsHistoryAggregationTime = new[] { Period.TICK1, Period.MIN1, Period.MIN5, Period.MIN15, Period.MIN30, Period.HOUR1, Period.DAY1, Period.WEEK1, Period.MONTH1 };
            historyMetadata.AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last };
            historyMetadata.AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.Last, HistoryType.BidAsk };
            historyMetadata.DownloadingStep_Tick = TimeSpan.FromHours(1);

            return historyMetadata;
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            switch (requestParameters.Aggregation)
            {
                case HistoryAggregationTick _:
                    return GetHistoryTick(requestParameters);
                case HistoryAggregationTime historyAggregationTime:
                {
                    if (historyAggregationTime.HistoryType != HistoryType.Last)
                        return new List<IHistoryItem>();

                    // Periods shorter than a day, such as MIN30, go to interval requests, while
                    // DAY1 and longer go to daily, weekly or monthly requests.
                    if (historyAggregationTime.Period.Ticks < Period.DAY1.Ticks)
                        return GetHistoryTime(requestParameters);

                    return GetHistoryBar(requestParameters);
                }
                    default:
                        return new List<IHistoryItem>();
            }
        }

        private IList<IHistoryItem> GetHistoryTick(HistoryRequestParameters historyRequestParameters)
        {
            var resultList = new List<IHistoryItem>();

            if (historyRequestParameters.Aggregation is not HistoryAggregationTick historyAggregationTick)
                return resultList;

            // The request times are converted by ParseStockDateTime before being sent. The
            // filtering below still compares row times with the unconverted request times.
            var from = historyRequestParameters.FromTime.ParseStockDateTime();
            var to = historyRequestParameters.ToTime.ParseStockDateTime();

            var waiter = new ResponseWaiter<List<HistoryListLastTickMessage>> (Interlocked.Increment(ref requestCount)) { Response = new List<HistoryListLastTickMessage>() };
            responseWaiters[waiter.RequestId] = waiter;

            parcer.Submit(new HistoryTickRequestMessage(historyRequestParameters.SymbolId, from, to, 0, 1)
            {
                RequestId = waiter.RequestId
            });

            if (!waiter.WaitForResponse(TimeSpan.FromSeconds(30), historyRequestParameters.CancellationToken))
                return resultList;

            if (waiter.Response == null)
                return resultList;

            var ticks = 0L;
            switch (historyAggregationTick.HistoryType)
            {
                case HistoryType.Last:
                    {
                        foreach (var message in waiter.Response)
                        {
                            // Rows are taken to be in ascending time: early rows are skipped, and
                            // the first row at or after ToTime ends the loop.
                            if (message.DateTime < historyRequestParameters.FromTime)
                                continue;

                            if (message.DateTime >= historyRequestParameters.ToTime)
                                break;

                            var item = new HistoryItemLast
                            {
                                TicksLeft = message.DateTime.Ticks,
                                Price = message.Last,
                                Volume = (double)message.Size,
                                AggressorFlag = ParseAggressorFlag(message.LastExchangeCondition)
                            };

                            // Timestamps are forced to increase strictly. A row not later than the
                            // previous one is moved one tick after it, so three rows at time T
                            // become T, T plus 1 tick and T plus 2 ticks.
                            if (item.TicksLeft <= ticks)
                                item.TicksLeft = ticks + 1;

                            ticks = item.TicksLeft;

                            resultList.Add(item);
                        }

                        return resultList;
                    }
                case HistoryType.BidAsk:
                    {
                        foreach (var message in waiter.Response)
                        {
                            if (message.DateTime < historyRequestParameters.FromTime)
                                continue;

                            if (message.DateTime >= historyRequestParameters.ToTime)
                                break;

                            // Sizes are not taken from the rows and are left as NaN.
                            var item = new HistoryItemTick
                            {
                                TicksLeft = message.DateTime.Ticks,
                                Bid = message.Bid,
                                BidSize = double.NaN,
                                Ask = message.Ask,
                                AskSize = double.NaN
                            };

                            if (item.TicksLeft <= ticks)
                                item.TicksLeft = ticks + 1;

                            ticks = item.TicksLeft;

                            resultList.Add(item);
                        }

                        return resultList;
                    }
                default:
                    return resultList;
            }
        }

        private IList<IHistoryItem> GetHistoryTime(HistoryRequestParameters historyRequestParameters)
        {
            var resultList = new List<IHistoryItem>();

            if (historyRequestParameters.Aggregation is not HistoryAggregationTime historyAggregationTime)
                return resultList;

            var from = historyRequestParameters.FromTime.ParseStockDateTime();
            var to = historyRequestParameters.ToTime.ParseStockDateTime();

            HistoryMessageBase historyMessage;
            switch (historyAggregationTime.Period.BasePeriod)
            {
                case BasePeriod.Second:
                case BasePeriod.Minute:
                case BasePeriod.Hour:
                    // The interval length is sent in seconds: MIN5 gives 300 and HOUR1 gives 3600.
                    historyMessage = new HistoryIntervalMessage(historyRequestParameters.SymbolId, (int)(TimeSpan.FromTicks(historyAggregationTime.Period.Ticks).TotalSeconds), from, to, 0, 1, "SYMBOL", 1);
                    break;
                default:
                    return resultList;
            }

            var waiter = new ResponseWaiter<List<HistoryIntervalBarMessage>>(Interlocked.Increment(ref requestCount)) { Response = new List<HistoryIntervalBarMessage>() };
            responseWaiters[waiter.RequestId] = waiter;

            historyMessage.RequestId = waiter.RequestId;
            parcer.Submit(historyMessage);

            if (!waiter.WaitForResponse(TimeSpan.FromSeconds(30), historyRequestParameters.CancellationToken))
                return resultList;

            if (waiter.Response == null)
                return resultList;

            // Interval bars are taken as they come, without filtering against the request range.
            foreach (var message in waiter.Response)
            {
                var item = new HistoryItemBar
                {
                    TicksLeft = message.DateTime.Ticks,
                    Open = message.Open,
                    Close = message.Close,
                    High = message.High,
                    Low = message.Low,
                    Ticks = message.Ticks,
                    Volume = (double)message.TotalVolume
                };

                resultList.Add(item);
            }

            return resultList;
        }

        private IList<IHistoryItem> GetHistoryBar(HistoryRequestParameters historyRequestParameters)
        {
            var resultList = new List<IHistoryItem>();

            if (historyRequestParameters.Aggregation is not HistoryAggregationTime historyAggregationTime)
                return resultList;

            var from = historyRequestParameters.FromTime.ParseStockDateTime();
            var to = historyRequestParameters.ToTime.ParseStockDateTime();

            HistoryMessageBase historyMessage;
            switch (historyAggregationTime.Period.BasePeriod)
            {
                case BasePeriod.Day:
                    // A start with a time of day is moved to the next midnight so that only whole
                    // days are requested, while a start exactly at midnight is kept.
                    historyMessage = new HistoryDayMessage(historyRequestParameters.SymbolId, from.TimeOfDay == TimeSpan.Zero ? from : from.Date.AddDays(1), to, 0, 1);
                    break;
                case BasePeriod.Week:
                    // Weekly and monthly requests ask for a count of bars back from now instead of
                    // a range: a 30-day span gives ceil(30/7)=5 weeks, or ceil(30/28)=2 months. Bars
                    // before FromTime or after ToTime are dropped below.
                    historyMessage = new HistoryWeekMessage(historyRequestParameters.SymbolId, (int)Math.Ceiling((DateTime.UtcNow - historyRequestParameters.FromTime).TotalDays / 7), 1, 1);
                    break;
                case BasePeriod.Month:
                    historyMessage = new HistoryMonthMessage(historyRequestParameters.SymbolId, (int)Math.Ceiling((DateTime.UtcNow - historyRequestParameters.FromTime).TotalDays / 28), 1, 1);
                    break;
                default:
                    return resultList;
            }

            var waiter = new ResponseWaiter<List<HistoryListMessage>>(Interlocked.Increment(ref requestCount)) { Response = new List<HistoryListMessage>() };
            responseWaiters[waiter.RequestId] = waiter;

            historyMessage.RequestId = waiter.RequestId;
            parcer.Submit(historyMessage);

            if (!waiter.WaitForResponse(TimeSpan.FromSeconds(30), historyRequestParameters.CancellationToken))
                return resultList;

            if (waiter.Response == null)
                return resultList;

            foreach (var message in waiter.Response)
            {
                var date = message.DateTime;
                // Weekly bars are moved back to the Monday of their week: Sunday shifts by -6,
                // Wednesday by -2 and Monday by 0.
                if (historyAggregationTime.Period.BasePeriod == BasePeriod.Week)
                {
                    int daysShift = -(((int)date.DayOfWeek + 6) % 7);
                    date = date.AddDays(daysShift);
                }
                // Both range ends are inclusive here, and out-of-range rows are skipped rather
                // than ending the loop, so row order does not matter.
                if (date < historyRequestParameters.FromTime)
                    continue;

                if (date > historyRequestParameters.ToTime)
                    continue;

                var item = new HistoryItemBar
                {
                    TicksLeft = date.Ticks,
                    Open = message.Open,
                    Close = message.Close,
                    High = message.High,
                    Low = message.Low,
                    OpenInterest = (double)message.OpenInterest,
                    Volume = (double)message.TotalVolume
                };

                resultList.Add(item);
            }

            return resultList;
        }

        /// <summary>
        /// Maps a tick row's last exchange condition; values other than 1, 2 and 3 give NotSet.
        /// </summary>
        private static AggressorFlag ParseAggressorFlag(int value)
        {
            return value switch
            {
                1 => AggressorFlag.Buy,
                2 => AggressorFlag.Sell,
                3 => AggressorFlag.None,
                _ => AggressorFlag.NotSet
            };
        }
    }
}
