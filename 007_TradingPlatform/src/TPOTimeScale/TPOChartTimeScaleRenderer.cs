/*
 * Draws the time scale for a TPO chart. Each displayed profile gets a tick, grid lines and a start
 * label at its left edge. Split profiles also get a tick and label on every bar whose local time
 * falls on the step returned by CalculateStepMin. Labels that would overlap the previous label's
 * text are skipped, and drawing errors are logged.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TPOTimeScale
{
    internal class TPOChartTimeScaleRenderer : ChartTimeScaleRenderer
    {
        public TPOChartTimeScaleRenderer(Chart chart, ChartTimeScaleRendererSettings settings) : base(chart, settings)
        {
        }

        /// <summary>
        /// The method returns early, without drawing, when the window has no space left of its
        /// right padding, when the chart is not a TPO chart, when there are no displayed profiles,
        /// or when the series is not a cash-item series.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            try
            {
                // This check keeps the width set below positive.
                if (window.Rectangle.Width <= window.PaddingRight)
                {
                    return;
                }

                var tpoChart = chart as TradingPlatform.PresentationLayer.Renderers.Chart.TPO.TPOChart;
                if (tpoChart == null)
                {
                    return;
                }

                if (tpoChart.TPOChartRenderer == null || tpoChart.TPOChartRenderer.DisplayedProfiles == null || tpoChart.TPOChartRenderer.DisplayedProfiles.Count == 0)
                {
                    return;
                }

                var mainCashItemSeries = Series as ChartCashItemSeries;
                if (mainCashItemSeries == null)
                {
                    return;
                }

                // mainPeriod is the bar aggregation and sets the per-bar label format.
                // profilePeriod sets the format of each profile's own start label.
                var mainPeriod = mainCashItemSeries.CashItem.historicalData.Aggregation.GetPeriod;
                var profilePeriod = tpoChart.TPOChartSettings.ProfilePeriod;

                // For example, a width of 800 with a padding of 60 gives a scale width of 741.
                Rectangle.Width = window.Rectangle.Width - window.PaddingRight + 1;
                gr.FillRectangle(settings.scaleBackBrush, Rectangle);
                gr.DrawLine(settings.scaleAxisPen, Rectangle.X, Rectangle.Y, Rectangle.Right - 1, Rectangle.Y);

                var stringFormat = new StringFormat
                {
                    Alignment = StringAlignment.Near,
                    LineAlignment = StringAlignment.Near
                };

                // The clip has the window's width but the container's height, so grid lines can
                // run through every window in the container.
                var clipRect = window.ClientRectangle;
                gr.SetClip(new Rectangle(clipRect.Location, new Size(clipRect.Width, window.WindowsContainer.Rectangle.Height)));

                // The step is used below as a modulus on the seconds since local midnight, so it
                // is measured in seconds.
                var requiredStepMin = CalculateStepMin(mainPeriod, (int)window.XScale, mainPeriod.Ticks / TimeSpan.TicksPerSecond, profilePeriod == BasePeriod.Second ? 65 : 50);
                // Starting at the minimum date makes the first intraday label include its date.
                var previousDate = DateTime.MinValue.Date;

                // This very negative start lets the first visible profile always draw its label.
                var scaleTextRightX = -100000;

                foreach (var item in tpoChart.TPOChartRenderer.DisplayedProfiles)
                {
                    var displayedProfile = item.Value;
                    // Only profiles lying wholly to the left of the visible area are skipped.
                    // Anything to the right is hidden by the clip.
                    if (displayedProfile.Rectangle.Right < clipRect.Left)
                    {
                        continue;
                    }

                    gr.DrawLine(settings.scaleAxisPen, displayedProfile.Rectangle.Left, Rectangle.Y, displayedProfile.Rectangle.Left, Rectangle.Y + 3);
                    if (settings.ScaleGridVisibility)
                    {
                        for (int i = 0; i < windowsContainer.Windows.Count; i++)
                        {
                            gr.DrawLine(settings.scaleGridPen, displayedProfile.Rectangle.Left, windowsContainer.Windows[i].ClientRectangle.Y, displayedProfile.Rectangle.Left, windowsContainer.Windows[i].ClientRectangle.Bottom);
                        }
                    }

                    // When a profile begins under the previous label's text, it keeps its tick and
                    // grid line but gets no label, and previousDate stays unchanged.
                    if (displayedProfile.Rectangle.Left < scaleTextRightX)
                    {
                        continue;
                    }

                    string dateStr;
                    var time = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(item.Key, chart.Model.CurrentTimeZone);
                    // The chain depends on BasePeriod values being ordered from shorter to longer
                    // periods. Periods from Minute up to, but not including, Day use short times,
                    // and periods below Minute use long times.
                    if (profilePeriod >= BasePeriod.Year)
                    {
                        dateStr = time.AddDays(2).ToString(g.qf.넄넆(), Core.Instance.TimeUtils.CultureInfo);
                    }
                    else if (profilePeriod >= BasePeriod.Month)
                    {
                        dateStr = time.AddDays(2).ToString(g.qf.낟낤(), Core.Instance.TimeUtils.CultureInfo);
                    }
                    else if (profilePeriod >= BasePeriod.Day)
                    {
                        dateStr = Core.Instance.TimeUtils.GetFormatedDate(time);
                    }
                    else if (profilePeriod < BasePeriod.Minute)
                    {
                        // The date is added only when the day changes from the previously labelled
                        // profile. For example, a new trading day shows its date once, and later
                        // profiles on that day show only the time.
                        dateStr = time.Date > previousDate
                            ? Core.Instance.TimeUtils.GetFormatedDateTime(time)
                            : Core.Instance.TimeUtils.GetFormatedLongTime(time);
                    }
                    else
                    {
                        dateStr = time.Date > previousDate
                            ? Core.Instance.TimeUtils.GetFormatedDateShortTime(time)
                            : Core.Instance.TimeUtils.GetFormatedShortTime(time);
                    }

                    // Both later profiles and split-bar labels are checked against this right edge
                    // to avoid overlapping text.
                    scaleTextRightX = displayedProfile.Rectangle.Left + 2 + (int)gr.MeasureString(dateStr, settings.ScaleFont).Width;
                    gr.DrawString(dateStr, settings.ScaleFont, settings.scaleTextBrush, displayedProfile.Rectangle.Left + 2, Rectangle.Y + 4, stringFormat);

                    // In split profiles the bars are laid out one by one, so each of them can get
                    // its own tick and label.
                    if (displayedProfile.Profile.State == TradingPlatform.PresentationLayer.Renderers.Chart.TPO.TPOChartItemState.Split ||
                        displayedProfile.Profile.State == TradingPlatform.PresentationLayer.Renderers.Chart.TPO.TPOChartItemState.SplitAndStandard)
                    {
                        // The range is inclusive at both ends. The indexes count from the oldest
                        // history item because SeekOriginHistory.Begin is used.
                        for (int i = displayedProfile.Profile.LeftIndex; i <= displayedProfile.Profile.RightIndex; i++)
                        {
                            time = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(chart.MainCashItemSeries.CashItem.historicalData[i, SeekOriginHistory.Begin].TimeLeft, chart.Model.CurrentTimeZone);
                            // For example, with a step of 900, a bar at 10:15:00 gives 36900 % 900
                            // = 0 and is labelled, while a bar at 10:20:00 gives 300 and is
                            // skipped.
                            if ((time.Hour * 60 * 60 + time.Minute * 60 + time.Second) % requiredStepMin != 0)
                            {
                                continue;
                            }

                            // For example, with LeftIndex 100, i 103, XScale 8, a left edge of 200
                            // and a technical zone of 20, x is 3*8+200+20 = 244.
                            int x = (int)((i - displayedProfile.Profile.LeftIndex) * window.XScale + displayedProfile.Rectangle.Left) + displayedProfile.Profile.LeftTechnicalZoneWidth;

                            gr.DrawLine(settings.scaleAxisPen, x, Rectangle.Y, x, Rectangle.Y + 3);
                            if (settings.ScaleGridVisibility)
                            {
                                for (int j = 0; j < windowsContainer.Windows.Count; j++)
                                {
                                    gr.DrawLine(settings.scaleGridPen, x, windowsContainer.Windows[j].ClientRectangle.Y, x, windowsContainer.Windows[j].ClientRectangle.Bottom);
                                }
                            }

                            // Labels here follow the bar aggregation and never carry the date
                            // prefix that profile labels can have.
                            if (mainPeriod >= Period.YEAR1)
                            {
                                dateStr = time.AddDays(2).ToString(g.qf.넄넆(), Core.Instance.TimeUtils.CultureInfo);
                            }
                            else if (mainPeriod >= Period.MONTH1)
                            {
                                dateStr = time.AddDays(2).ToString(g.qf.낟낤(), Core.Instance.TimeUtils.CultureInfo);
                            }
                            else if (mainPeriod >= Period.DAY1)
                            {
                                dateStr = Core.Instance.TimeUtils.GetFormatedDate(time);
                            }
                            else if (mainPeriod < Period.MIN1)
                            {
                                dateStr = Core.Instance.TimeUtils.GetFormatedLongTime(time);
                            }
                            else
                            {
                                dateStr = Core.Instance.TimeUtils.GetFormatedShortTime(time);
                            }

                            // The tick and grid line are still drawn. Only a label that would
                            // collide with the profile label is dropped.
                            if (x <= scaleTextRightX)
                            {
                                continue;
                            }

                            gr.DrawString(dateStr, settings.ScaleFont, settings.scaleTextBrush, x + 2, Rectangle.Y + 4, stringFormat);
                        }
                    }

                    // After split bars, time holds the last bar's time, so that bar's date is what
                    // the next profile compares against.
                    previousDate = time.Date;
                }
            }
            catch (Exception e)
            {
                // The exception is logged and not rethrown, so a failure while drawing does not
                // escape Draw.
                Core.Instance.Loggers.Log(e);
            }
            finally
            {
                // The clip is reset on every exit path, including the early returns that come
                // before SetClip.
                gr.ResetClip();
            }
        }
    }
}
