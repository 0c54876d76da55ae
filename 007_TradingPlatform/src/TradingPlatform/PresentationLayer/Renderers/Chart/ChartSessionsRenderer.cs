/*
 * Shades the parts of a chart whose bars fall outside the active trading sessions. Draw returns
 * early unless the renderer is enabled, sessions exist, the aggregation is intraday and the model
 * shows all sessions. It then scans the on-screen bars for contiguous out-of-session runs and
 * fills one translucent rectangle per run with the shared brush. The BgColor setter keeps that
 * brush in step with the colour, which theme changes and the settings round-trip both assign.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;

    /// <summary>
    /// Represents a chart renderer that shades the data areas outside the trading sessions.
    /// </summary>
    public sealed class ChartSessionsRenderer : ChartBaseRenderer
    {
        /// <summary>
        /// Mirrors the checkbox of the single settings item; when false, Draw exits before touching
        /// the model.
        /// </summary>
        bool showAll = true;

        Color bgColor;
        Brush bgBrush;

        /// <summary>
        /// Each assignment disposes the previous brush and creates a new one, so bgBrush always
        /// matches bgColor once the colour has been set.
        /// </summary>
        Color BgColor
        {
            get => this.bgColor;
            set
            {
                this.bgColor = value;

                bgBrush?.Dispose();
                this.bgBrush = new SolidBrush(this.bgColor);
            }
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (!this.Visible || !showAll)
            {
                return;
            }

            try
            {
                // Only these parameters carry the chart model, so other callers get nothing drawn.
                if (advParams is not ChartRendererDrawingAdvancedParams drawingParams)
                {
                    return;
                }

                if (drawingParams.EvnorixChart.Model.SessionsContainer == null)
                {
                    return;
                }

                if (!drawingParams.EvnorixChart.Model.SessionsContainer.ActiveSessions.Any())
                {
                    return;
                }

                // Do not draw sessions for daily and larger periods.
                if (drawingParams.EvnorixChart.Model?.Aggregation is HistoryAggregationTime aggregationTime)
                {
                    // Daily and longer time bars are skipped, so only intraday periods reach the
                    // shading code.
                    if (aggregationTime.Period.BasePeriod >= BasePeriod.Day)
                    {
                        return;
                    }
                }

                // Do not draw sessions for daily and larger periods.
                if (drawingParams.EvnorixChart.Model?.Aggregation is HistoryAggregationHeikenAshi heikenAshi)
                {
                    if (heikenAshi.Source >= HeikenAshiSource.Day)
                    {
                        return;
                    }
                }

                // Do not draw out of session data areas if the "ShowAllSessions" property is disabled.
                if (!drawingParams.EvnorixChart.Model.ShowAllSessions)
                {
                    return;
                }

                var sessionsContainer = drawingParams.EvnorixChart.Model.SessionsContainer;
                var seriesData = drawingParams.EvnorixChart.MainCashItemSeries.ChartScreenData;
                // Each Point stores one run of bar indexes, with the first index in X and the last
                // index in Y, both inclusive.
                var out_sessions_indexes = new List<Point>();
                var clientRectangle = window.ClientRectangle;
                int start_index = -1;
                int end_index = -1;

                for (int i = 0; i < seriesData.Count; i++)
                {
                    // A bar whose time is outside every active session extends the current run, or
                    // starts one if none is open.
                    if (!sessionsContainer.ContainsDate(seriesData[i].Time))
                    {
                        if (start_index == -1)
                        {
                            start_index = i;
                        }

                        end_index = i;
                    }
                    else
                    {
                        // An in-session bar closes the open run, so consecutive out-of-session
                        // bars merge into a single rectangle.
                        if (start_index != -1 && end_index != -1)
                        {
                            out_sessions_indexes.Add(new Point(start_index, end_index));
                        }

                        // Reset the starting and ending index for a new identification.
                        start_index = -1;
                        end_index = -1;
                    }
                }

                // Mark the last area if the starting and ending indexes exist.
                if (start_index != -1 && end_index != -1)
                {
                    // A run that reaches the last bar is never closed inside the loop, so it is
                    // added here.
                    out_sessions_indexes.Add(new Point(start_index, end_index));
                }

                for (int i = 0; i < out_sessions_indexes.Count; i++)
                {
                    // Bars are laid out from the right edge. With Count=100, XScale=5 and
                    // Right=500, the run 90..94 gives x = 500 - 10*5 = 450 and width = 5*5 = 25.
                    var rect = new Rectangle((int)(clientRectangle.Right - (seriesData.Count - out_sessions_indexes[i].X) * window.XScale), clientRectangle.Y,
                        (int)((out_sessions_indexes[i].Y - out_sessions_indexes[i].X + 1) * window.XScale), clientRectangle.Height);
                    gr.FillRectangle(this.bgBrush, rect);
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and not rethrown, so a failure only skips shading for this
                // frame.
                Core.Instance.Loggers.Log(ex);
            }
        }

        public IList<SettingItem> GetSettings(SettingItemRelation relation, int sortIndex)
        {
            // sortIndex++ is a post-increment, so the item receives the value that was passed in.
            return new List<SettingItem>
            {
                new SettingItemColor(ressources.String_ShowAll, this.BgColor, 0) { Text = ressources.Str175, WithCheckBox = true, Checked = showAll, SortIndex = sortIndex++, Relation = relation }
            };
        }

        public void SetSettings(IList<SettingItem> value)
        {
            // If no item has that name or the item is not a colour item, both the colour and the
            // checkbox state stay unchanged.
            if (value.GetItemByName(ressources.String_ShowAll) is SettingItemColor colorShow)
            {
                BgColor = (Color)colorShow.Value;
                showAll = colorShow.Checked;
            }
        }

        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);
            // Alpha 150 of 255 keeps bars visible through the shading. This replaces any colour
            // set through SetSettings whenever the theme changes.
            this.BgColor = Color.FromArgb(150, Plugins.Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
        }

        public override void Dispose()
        {
            // Releases the brush created by the BgColor setter before the base cleanup runs.
            this.bgBrush.Dispose();

            base.Dispose();
        }
    }
}
