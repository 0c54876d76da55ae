/*
 * Draws date and session separator markers along the bottom of a TPO chart, with at most one
 * marker per displayed profile, placed at the profile's left edge. Draw walks the renderer's
 * DisplayedProfiles in order. It converts each key from UTC into the chart's time zone and
 * compares it with the previous profile's date to pick a year, month or day separator, or a
 * session separator when no date separator applies. The inherited DrawSeparator does the drawing,
 * and the clip set for the pass is always reset, even when an exception is logged.
 */
using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;


namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    class ChartTPOTimeSeparatorsRenderer : ChartTimeSeparatorsRenderer
    {
        public ChartTPOTimeSeparatorsRenderer(Chart parent, ChartTimeScaleRendererSettings settings) : base(parent, settings)
        { }

        /// <summary>
        /// Returns without drawing when the chart is not a TPOChart or has no displayed profiles;
        /// any exception is logged and swallowed, so a failed pass does not stop the rest of the
        /// chart from painting.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            try
            {
                // draw time separators
                if (window.Rectangle.Width <= window.PaddingRight)
                    return;// if window is not properly positioned, skip drawing to not throw exception by creating a drawing with width <=0 .

                TPOChart tpoChart = chart as TPOChart;
                if (tpoChart == null)
                    return;

                if (tpoChart.TPOChartRenderer == null || tpoChart.TPOChartRenderer.DisplayedProfiles == null || tpoChart.TPOChartRenderer.DisplayedProfiles.Count == 0)
                {
                    return;
                }

                var period = chart.MainCashItemSeries.CashItem.historicalData.Aggregation.GetPeriod;
                var profilePeriod = tpoChart.TPOChartSettings.ProfilePeriod;

                // Day separators are considered only when the bar aggregation period is at most
                // four hours, and session separators only when the profile period is below Min4;
                // month and year separators depend on visibility alone.
                bool dayActive = (period <= Period.HOUR4) && settings.DaySeparatorSettings.Visibility;
                bool monthActive = settings.MonthSeparatorSettings.Visibility;
                bool yearActive = settings.YearSeparatorSettings.Visibility;
                bool sessionActive = (settings.SessionSeparatorSettings.Visibility) && profilePeriod < BusinessLayer.BasePeriod.Min4;
                var activeRect = window.ClientRectangle;


                // The clip keeps the client width but takes the full container height, so markers
                // drawn below the main window's client area are not cut off.
                gr.SetClip(new Rectangle(window.ClientRectangle.Location, new Size(window.ClientRectangle.Width, window.WindowsContainer.Rectangle.Height)));

                // The first profile's own time is the seed, so that profile never gets a date
                // separator: its year and month equal themselves and its Date is not later than
                // itself.
                DateTime dayPrev = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(tpoChart.TPOChartRenderer.DisplayedProfiles.First().Key, chart.Model.CurrentTimeZone);
                int prevX = -100000;

                // Markers are 17-pixel squares whose top sits 16 pixels above the main window's
                // client bottom; each one is centred on x by starting 8 pixels to its left.
                var y = chart.MainWindow.ClientRectangle.Bottom - 17 + 1;

                int x = 0;

                var sessionContainer = chart.Model.SessionsContainer;
                var hasSessions = sessionContainer.ActiveSessions.Any();
                ISession prevSession = null;

                foreach (var item in tpoChart.TPOChartRenderer.DisplayedProfiles)
                {
                    var profile = item.Value;

                    // Profiles wholly left of the visible client area are skipped and do not
                    // update dayPrev or prevSession.
                    if (profile.Rectangle.Right < activeRect.Left)
                        continue;
                    if (profile.Rectangle.Left < prevX)
                        continue;
                    ChartTimeScaleSeparatorSettings settings = null;
                    DateSeparatorType type = DateSeparatorType.None;
                    string custom = null;
                    x = profile.Rectangle.Left;


                    var currentDay = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(item.Key, chart.Model.CurrentTimeZone);
                    var drawingRectangle = new Rectangle(x - 8, y, 17, 17);
                    // The order makes a year change win over a month change, and a month change
                    // win over a day change; the month test also accepts a year change, so with
                    // year separators hidden a new year still shows as a month separator.
                    if (currentDay.Year > dayPrev.Year & yearActive)
                    {
                        settings = this.settings.YearSeparatorSettings;
                        type = DateSeparatorType.Year;
                    }
                    else if ((currentDay.Month > dayPrev.Month || currentDay.Year > dayPrev.Year) & monthActive)
                    {
                        settings = this.settings.MonthSeparatorSettings;
                        type = DateSeparatorType.Month;
                    }
                    else if (currentDay.Date > dayPrev & dayActive)
                    {
                        settings = this.settings.DaySeparatorSettings;
                        type = DateSeparatorType.Day;
                    }

                    if (sessionActive & hasSessions)
                    {
                        // When several active sessions contain the time, the one with the latest
                        // OpenTime becomes this profile's session; when none does, the result is
                        // null.
                        var sessionsThatContainCurrentDate = sessionContainer.ActiveSessions.Where(a => a.ContainsDate(currentDay)).ToList();
                        ISession mainSessionOfThisDay = null;

                        if (sessionsThatContainCurrentDate.Count == 1)
                        {
                            mainSessionOfThisDay = sessionsThatContainCurrentDate[0];
                        }
                        else if (sessionsThatContainCurrentDate.Count > 1)
                        {
                            mainSessionOfThisDay = sessionsThatContainCurrentDate
                                .OrderBy(a => a.OpenTime)
                                .Last();
                        }

                        // A session marker appears only when no date separator was chosen, a
                        // session was found, and either it differs from the previous profile's
                        // session or the day advanced.
                        if (type == DateSeparatorType.None)
                        {
                            if (mainSessionOfThisDay != prevSession || currentDay.Date > dayPrev)
                            {
                                if (mainSessionOfThisDay != null)
                                {
                                    settings = this.settings.SessionSeparatorSettings;
                                    custom = mainSessionOfThisDay.Name;
                                    type = DateSeparatorType.Session;
                                }
                            }
                        }

                        prevSession = mainSessionOfThisDay;
                    }

                    if (settings != null)
                    {
                        DrawSeparator(settings, x, windowsContainer, gr, drawingRectangle, y, type, custom, false);
                    }
                    // Only the date is stored, so the next day test compares calendar days rather
                    // than times within a day.
                    dayPrev = currentDay.Date;
                }
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc);
            }
            finally
            {
                gr.ResetClip();
            }
        }
    }
}
