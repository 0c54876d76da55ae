/*
 * Keeps two lists of alert line drawings in step with the chart's drawings through its Added and
 * Removed events, then checks them against market data. ProcessQuote takes a price from each
 * incoming message according to the chart's history type and tests the horizontal alert lines
 * against it. OnAsyncTimer tests the vertical alert lines against the time of the latest bar. When
 * an alert fires, it raises a core alert and plays a sound, then disables or removes the line as
 * it is set up to do. Reinitialize rebuilds the cache from the drawings already on the chart.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;

    public class AlertsToolsCache
    {
        private readonly List<AlertHorizontalLineDataCacheTool> alertHorizontalLines;
        private readonly List<AlertVerticalLineDataCacheTool> alertVerticalLines;
        private readonly Chart chart;

        /// <summary>
        /// Only drawings added after the events are subscribed are cached here, so drawings already
        /// on the chart stay out until Reinitialize runs.
        /// </summary>
        public AlertsToolsCache(Chart chart)
        {
            this.alertHorizontalLines = new List<AlertHorizontalLineDataCacheTool>();
            this.alertVerticalLines = new List<AlertVerticalLineDataCacheTool>();
            this.chart = chart;
            this.chart.Drawings.Added += this.OnDrawingAdded;
            this.chart.Drawings.Removed += this.OnDrawingRemoved;
        }

        /// <summary>
        /// Drawings of any other type are ignored.
        /// </summary>
        private void OnDrawingRemoved(DrawingEventArgs args)
        {
            if (args.Drawing is AlertHorizontalLineDataCacheTool alertHorizontalLine)
            {
                this.alertHorizontalLines.Remove(alertHorizontalLine);
            }
            else if (args.Drawing is AlertVerticalLineDataCacheTool alertVerticalLine)
            {
                this.alertVerticalLines.Remove(alertVerticalLine);
            }
        }

        private void OnDrawingAdded(DrawingEventArgs args)
        {
            if (args.Drawing is AlertHorizontalLineDataCacheTool alertHorizontalLine)
            {
                // The Contains check keeps each drawing in its list at most once, even when it is
                // reported as added more than once.
                if (this.alertHorizontalLines.Contains(alertHorizontalLine))
                {
                    return;
                }

                this.alertHorizontalLines.Add(alertHorizontalLine);
            }
            else if (args.Drawing is AlertVerticalLineDataCacheTool alertVerticalLine)
            {
                if (this.alertVerticalLines.Contains(alertVerticalLine))
                {
                    return;
                }

                this.alertVerticalLines.Add(alertVerticalLine);
            }
        }

        public void ProcessQuote(Symbol symbol, MessageQuote quote)
        {
            if (this.alertHorizontalLines.Count == 0 || symbol == null || quote == null)
            {
                return;
            }

            // Without a chart model the price is taken as if the history type were Last.
            var history = this.chart?.Model?.Aggregation.HistoryType ?? HistoryType.Last;

            // The price depends on both the message type and the history type. For example, a
            // Quote with history Ask gives its Ask, while the same Quote with history Last falls
            // to the inner default and gives 0. A Last or Mark message counts only when the
            // history type matches it.
            double price = quote switch
            {
                Last last when history == HistoryType.Last => last.Price,
                Quote quoteMsg => history switch
                {
                    HistoryType.Bid => quoteMsg.Bid,
                    HistoryType.Ask => quoteMsg.Ask,
                    HistoryType.OpenInterest => quoteMsg.Bid,
                    HistoryType.AskBid => quoteMsg.Bid,
                    _ => 0,
                },
                Mark mark when history == HistoryType.Mark => mark.Price,
                _ => 0,
            };

            // A zero price means the message has no price for this history type, so no line is
            // checked.
            if (price == 0)
            {
                return;
            }

            try
            {
                // Lines to remove are collected and removed only after the loop, because removing
                // a drawing goes through OnDrawingRemoved, which edits the list being enumerated.
                var itemsForDelete = new List<AlertHorizontalLineDataCacheTool>();

                // Lines whose WinNum is 0 are skipped.
                foreach (var alert in this.alertHorizontalLines.Where(a => a.WinNum != 0))
                {
                    // Each alert has its own try, so an exception in one alert is logged and the
                    // rest are still checked.
                    try
                    {
                        if (alert.Validate(symbol) && alert.ProcessQuote(price, this.chart, symbol, out string alertMessage, out string alertMessageLocal))
                        {
                            // With None the alert is switched off, with Remove it is queued for
                            // deletion, and any other action leaves it enabled to fire again.
                            if (alert.AfterExecutionAction == AlertMonitorAfterExecutionAction.None)
                            {
                                alert.Enabled = false;
                            }
                            else if (alert.AfterExecutionAction == AlertMonitorAfterExecutionAction.Remove)
                            {
                                itemsForDelete.Add(alert);
                            }

                            Core.Instance.Alert(alertMessage, symbol.Name, symbol.Connection?.Name, null, alertMessageLocal);
                            Application.Instance.SendCommand(new ApplicationCommandPlaySound() { SoundName = BusinessLayer.Utils.Sounds.Sound.DefaultAlert });
                        }
                    }
                    catch (Exception exc)
                    {
                        Core.Instance.Loggers.Log(exc);
                    }
                }

                foreach (var item in itemsForDelete)
                {
                    this.chart.Drawings.Remove(item);
                }
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc);
            }
        }

        public void OnAsyncTimer()
        {
            // At least one historical bar is needed to get a current time.
            if (this.chart?.MainCashItemSeries?.CashItem?.historicalData == null || this.chart.MainCashItemSeries.CashItem.historicalData.Count == 0)
            {
                return;
            }

            var itemsForDelete = new List<AlertVerticalLineDataCacheTool>();

            foreach (var alert in this.alertVerticalLines)
            {
                // Index 0 counted from the end is the most recent bar, so its TicksLeft is the
                // time that each vertical line is checked against.
                var ticks = this.chart.MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.End].TicksLeft;
                var timeZone = this.chart.Model.CurrentTimeZone;

                // Disabled vertical lines are never checked.
                if (alert.Enabled && alert.Process(ticks, this.chart.DateTimeProvider, timeZone, out string alertMessage, out string alertMessageLocal))
                {
                    if (alert.PostExecutionType == AlertPostExecutionType.Disable)
                    {
                        alert.Enabled = false;
                    }
                    else if (alert.PostExecutionType == AlertPostExecutionType.Remove)
                    {
                        itemsForDelete.Add(alert);
                    }

                    // The alert message uses the symbol stored on the line itself, not a symbol
                    // passed in.
                    Core.Instance.Alert(alertMessage, alert.Symbol.Name, alert.Symbol.Connection?.Name, null, alertMessageLocal);
                    Application.Instance.SendCommand(new ApplicationCommandPlaySound() { SoundName = BusinessLayer.Utils.Sounds.Sound.DefaultAlert });
                }
            }

            // Removal is deferred for the same reason as in ProcessQuote.
            foreach (var item in itemsForDelete)
            {
                this.chart.Drawings.Remove(item);
            }
        }

        public void Reinitialize()
        {
            try
            {
                // Only the horizontal list is cleared; vertical lines already cached are not added
                // twice, because OnDrawingAdded checks for them first.
                this.alertHorizontalLines.Clear();

                // ToArray takes a snapshot, so the loop does not enumerate the chart's live
                // collection.
                var alerts = this.chart.Drawings
                    .GetAll()
                    .Where(a => a is AlertHorizontalLineDataCacheTool || a is AlertVerticalLineDataCacheTool)
                    .Cast<IDrawing>()
                    .ToArray();

                foreach (var alert in alerts)
                {
                    // Each drawing goes back through OnDrawingAdded, so the same type filter and
                    // duplicate check apply.
                    this.OnDrawingAdded(new DrawingEventArgs(alert));
                }
            }
            catch (Exception exc)
            {
                // If an exception occurs partway through, it is logged and the cache keeps
                // whatever was added before it.
                Core.Instance.Loggers.Log(exc);
            }
        }
    }
}
