/*
 * Draws a crosshair over a chart: a horizontal price line and a vertical time line through the
 * cursor, with plates showing the price at the right edge and the time on the time scale. Draw
 * picks the window and values for each frame. It takes them from the cursor, or from
 * ChartCrossHairSynchronizer when the mouse is outside the chart, and it returns early when any
 * guard forbids tracking. The pens are rebuilt through the track property setters, so colors,
 * styles and widths must be changed through those setters and not through the fields. A short
 * middle click toggles cursor tracking on the chart, and Settings exposes and restores the options
 * as one setting group.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Renderer shows the custom crosshair.
    /// </summary>
    public class ChartCrossHairRenderer : ChartBaseRenderer
    {
        /// <summary>
        /// The selector item values 0, 1 and 2 in Settings are cast straight to this enum, so the
        /// members must stay in the order HorizontalOnly, VerticalOnly, Both.
        /// </summary>
        private enum CrosshairLineMode
        {
            HorizontalOnly,
            VerticalOnly,
            Both
        }

        private enum CrosshairState
        {
            Inactive,
            Active
        }

        /// <summary>
        /// Pens and Brushes
        /// </summary>
        private readonly System.Drawing.Pen priceLinePen, timeLinePen, platePen, auxiliaryPen;
        /// <summary>
        /// These brushes are replaced, not changed in place, when the theme resets layouts or when
        /// the text color setting is applied.
        /// </summary>
        private System.Drawing.SolidBrush priceTextBrush, timeTextBrush;

        // Line Styles.
        private TradingPlatform.BusinessLayer.LineStyle trackPriceStyle, trackTimeStyle;

        private int trackPriceWidth, trackTimeWidth;

        /// <summary>
        /// These alpha-50 starting colors are replaced with alpha-100 ones when the constructor's
        /// ThemeChanged call runs with Utils.ResetLayouts set.
        /// </summary>
        private System.Drawing.Color trackPriceColor = System.Drawing.Color.FromArgb(50, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WarningColor);
        private System.Drawing.Color trackTimeColor = System.Drawing.Color.FromArgb(50, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WarningColor);
        /// <summary>
        /// Both flags are set to true at the start of each Draw. Only the synchronized branch
        /// clears one, when the time or price part is not applied, and DrawVLine and DrawHLine read
        /// them.
        /// </summary>
        private bool drawHorizontalLine, drawVerticalLine;
        private bool showDayOfWeek;
        private bool isBarHighlight = true;
        private ChartCrossHairRendererSynhronizationType synhronizationType;
        private CrosshairLineMode lineMode = CrosshairLineMode.Both;
        /// <summary>
        /// Holds the location of the middle-button press. Point.Empty means no middle press is
        /// pending, and ProcessMouseUp resets it after every release.
        /// </summary>
        private System.Drawing.Point mouseDownLocation;

        /// <summary>
        /// Each track setter refreshes the matching pen at once, so the pens must already exist
        /// whenever a setter runs.
        /// </summary>
        public TradingPlatform.BusinessLayer.LineStyle TrackPriceStyle
        {
            get { return trackPriceStyle; }
            set
            {
                trackPriceStyle = value;
                UpdatePricePens();
            }
        }

        public TradingPlatform.BusinessLayer.LineStyle TrackTimeStyle
        {
            get { return trackTimeStyle; }
            set
            {
                trackTimeStyle = value;
                UpdateTimePens();
            }
        }

        public System.Drawing.Color TrackPriceColor
        {
            get { return trackPriceColor; }
            set
            {
                trackPriceColor = value;
                UpdatePricePens();
            }
        }

        public int TrackPriceWidth
        {
            get { return trackPriceWidth; }
            set
            {
                trackPriceWidth = value;
                UpdatePricePens();
            }
        }

        public int TrackTimeWidth
        {
            get { return trackTimeWidth; }
            set
            {
                trackTimeWidth = value;
                UpdateTimePens();
            }
        }

        public System.Drawing.Color TrackTimeColor
        {
            get { return trackTimeColor; }
            set
            {
                trackTimeColor = value;
                UpdateTimePens();
            }
        }

        /// <summary>
        /// Only the Settings setter can change this value.
        /// </summary>
        public bool IsBarHighlight
        {
            get { return isBarHighlight; }
            private set { isBarHighlight = value; }
        }

        public ChartCrossHairRendererSynhronizationType SynhronizationType
        {
            get { return synhronizationType; }
            set { synhronizationType = value; }
        }

        protected ICrosshairable chart;

        /// <summary>
        /// The order matters here. The pens and brushes are created first because ThemeChanged
        /// writes colors through setters that update the pens. The styles are set to Solid
        /// beforehand so those updates apply a defined style. The Dash styles and width 1 are
        /// applied last, and each of them refreshes its pen.
        /// </summary>
        public ChartCrossHairRenderer(ICrosshairable chart)
        {
            this.chart = chart;

            showDayOfWeek = false;

            priceLinePen = new System.Drawing.Pen(System.Drawing.Color.Empty);
            timeLinePen = new System.Drawing.Pen(System.Drawing.Color.Empty);
            platePen = new System.Drawing.Pen(System.Drawing.Color.Empty);
            auxiliaryPen = new System.Drawing.Pen(System.Drawing.Color.Empty);
            priceTextBrush = new System.Drawing.SolidBrush(System.Drawing.Color.White);
            timeTextBrush = new System.Drawing.SolidBrush(System.Drawing.Color.White);

            trackPriceStyle = TradingPlatform.BusinessLayer.LineStyle.Solid;
            trackTimeStyle = TradingPlatform.BusinessLayer.LineStyle.Solid;

            ThemeChanged(true);

            Utils.ProcessPen(platePen, TradingPlatform.BusinessLayer.LineStyle.Solid);
            Utils.ProcessPen(auxiliaryPen, TradingPlatform.BusinessLayer.LineStyle.Solid);

            TrackPriceStyle = TradingPlatform.BusinessLayer.LineStyle.Dash;
            TrackTimeStyle = TradingPlatform.BusinessLayer.LineStyle.Dash;

            TrackPriceWidth = 1;
            TrackTimeWidth = 1;
        }

        /// <summary>
        /// Theme colors are reapplied only when Utils.ResetLayouts is set; otherwise the user's
        /// track colors and text brushes are kept. The track colors use alpha 100 over the theme
        /// warning color, so the plates painted with them stay see-through.
        /// </summary>
        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);
            if (Utils.ResetLayouts)
            {
                TrackPriceColor = System.Drawing.Color.FromArgb(100, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WarningColor);
                TrackTimeColor = System.Drawing.Color.FromArgb(100, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WarningColor);

                priceTextBrush = new System.Drawing.SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
                timeTextBrush = new System.Drawing.SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
            }
        }

        public override void Dispose()
        {
            chart = null;
            base.Dispose();
        }

        /// <summary>
        /// Resolves the window, the hovered x value (time ticks) and the hovered y value (price),
        /// and returns if any guard fails. It then draws in this order: horizontal line, price
        /// plate, optional overlay price plate, vertical line, time plate.
        /// </summary>
        public override void Draw(System.Drawing.Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            // Without drawing parameters there is no cursor or symbol to show, so nothing is
            // drawn.
            if (advParams is not ChartRendererDrawingAdvancedParams advDrawParams) return;

            // Both lines are enabled again for every frame.
            drawHorizontalLine = true;
            drawVerticalLine = true;

            double xValue = advDrawParams.HoverWindowXValue,
                   yValue = advDrawParams.HoverWindowYValue;

            var cursorPosition = advDrawParams.CursorPosition;
            TradingPlatform.BusinessLayer.Symbol symbol = advDrawParams.Symbol;

            // If no window is hovered but the cursor is over the time scale, the last window in
            // the container is used and x is read from the cursor.
            if (window == null && advDrawParams.EvnorixChart.windowsContainer.timeScaleRenderer.Rectangle.Contains(cursorPosition))
            {
                window = advDrawParams.EvnorixChart.windowsContainer.Windows[advDrawParams.EvnorixChart.windowsContainer.Windows.Count - 1];
                xValue = window.PointsConverter.GetDataX(cursorPosition.X);
            }

            // If the mouse is outside the chart and no window was resolved, a synchronized
            // crosshair can still be drawn on the main window from the shared time and price. In
            // every other case where the mouse is outside the chart, drawing ends here.
            if (window == null && !advDrawParams.EvnorixChart.MouseIn && ChartCrossHairSynchronizer.Instance.IsAppliedToChart(advDrawParams.EvnorixChart, out var isTimeApplied, out var isPriceApplied))
            {
                window = advDrawParams.EvnorixChart.MainWindow;

                if (isTimeApplied)
                {
                    xValue = ChartCrossHairSynchronizer.Instance.Time;
                    cursorPosition.X = (int)window.PointsConverter.GetScreenX(ChartCrossHairSynchronizer.Instance.Time);
                }
                else
                    drawVerticalLine = false;

                if (isPriceApplied)
                {
                    yValue = ChartCrossHairSynchronizer.Instance.Price;
                    cursorPosition.Y = (int)window.PointsConverter.GetScreenY(ChartCrossHairSynchronizer.Instance.Price);

                    // Only the price is synchronized in this case, so x is set to 1 just to pass
                    // the xValue > 0 check below; the vertical line is already switched off.
                    if (!isTimeApplied)
                        xValue = 1;
                }
                else
                    drawHorizontalLine = false;
            }
            else if (!advDrawParams.EvnorixChart.MouseIn)
                return;
            if (window == null || !Visible)
                return;

            System.Drawing.Rectangle clientRect = window.ClientRectangle;

            // xValue holds a time as ticks, so a value at or below 0, or at or above
            // DateTime.MaxValue.Ticks, cannot form a valid DateTime and is rejected.
            if (!advDrawParams.EvnorixChart.HasCorrectData || symbol == null || xValue <= 0 || xValue >= System.DateTime.MaxValue.Ticks)
                return;
            // No crosshair is drawn while a selection is being dragged, when the drawing settings
            // toolbar hides it at the cursor, or while any of the listed renderers disallows
            // tracking the cursor.
            if (advDrawParams.EvnorixChart.SelectionRenderer.Active && advDrawParams.EvnorixChart.SelectionRenderer.pressed)
                return;
            if (advDrawParams.EvnorixChart._chartDrawingSettingsToolbarRenderer != null && advDrawParams.EvnorixChart._chartDrawingSettingsToolbarRenderer.ShouldHideCrosshair(cursorPosition))
                return;

            if (advDrawParams.EvnorixChart.EvnorixChartTradingToolsRenderer != null && !advDrawParams.EvnorixChart.EvnorixChartTradingToolsRenderer.AllowTrackCursor)
                return;
            if (advDrawParams.EvnorixChart.ToolsRenderer != null && !advDrawParams.EvnorixChart.ToolsRenderer.AllowTrackCursor)
                return;
            if (advDrawParams.EvnorixChart.QuickOERenderer != null && !advDrawParams.EvnorixChart.QuickOERenderer.AllowTrackCursor)
                return;
            if (advDrawParams.EvnorixChart.EndofBarRenderer != null && !advDrawParams.EvnorixChart.EndofBarRenderer.AllowTrackCursor)
                return;
            if (advDrawParams.EvnorixChart.EventTradingRenderer != null && !advDrawParams.EvnorixChart.EventTradingRenderer.AllowTrackCursor)
                return;

            // Point.Empty is treated as no cursor position, and the price plate needs the price
            // scale for its top offset.
            if (cursorPosition != System.Drawing.Point.Empty && window.PriceScaleRenderer != null)
            {
                DrawHLine(gr, clientRect, cursorPosition.Y);

                // This is the height of the auto-scale area at the top of the price scale.
                // DrawPricePlate keeps the plate below it only when the cursor is over the scale.
                var topDelta = window.PriceScaleRenderer.AutoScaleRect.Height;

                // last price
                var formattedPrice = GetFormattedValue(window, advDrawParams, symbol, yValue, (ChartCashItemSeries)advDrawParams.MainPriceRenderer.Series);
                // The plate sits just right of the client area, in the right padding, centred on
                // the cursor. Example: with a scale font height of 14 and cursor Y 200 it starts
                // at 200 - 7 - 2 = 191, and with a price scale font height of 14 it is 17 pixels
                // high.
                var priceRect = new System.Drawing.Rectangle(clientRect.Right, cursorPosition.Y - chart.priceScaleRendererSettings.ScaleFont.Height / 2 - 2, window.PaddingRight - 2, chart.priceScaleRendererSettings.PriceScaleFont.Height + 3);
                DrawPricePlate(gr, clientRect, priceRect, topDelta, formattedPrice, cursorPosition.X);

                // An active, valid and allowed overlay gets its own plate at x = 0. Its price is
                // read from the overlay window's converter at the same cursor Y.
                if (advDrawParams.EvnorixChart.ActiveOverlay != null && advDrawParams.EvnorixChart.ActiveOverlay.IsValid && advDrawParams.EvnorixChart.ActiveOverlay.Allowed)
                {
                    var overlayPrice = GetFormattedValue((ChartWindow)advDrawParams.EvnorixChart.ActiveOverlay.Window, advDrawParams, advDrawParams.EvnorixChart.ActiveOverlay.Symbol, advDrawParams.EvnorixChart.ActiveOverlay.Window.PointsConverter.GetDataY(cursorPosition.Y),
                                                  (ChartCashItemSeries)advDrawParams.EvnorixChart.ActiveOverlay.MainPriceRenderer.Series);
                    var overlayRect = new System.Drawing.Rectangle(0, cursorPosition.Y - chart.priceScaleRendererSettings.ScaleFont.Height / 2 - 1, window.PaddingRight - 2, chart.priceScaleRendererSettings.PriceScaleFont.Height + 2);

                    DrawPricePlate(gr, clientRect, overlayRect, topDelta, overlayPrice, cursorPosition.X);
                }

                DrawVLine(gr, windowsContainer, clientRect, cursorPosition.X);

                if (window != null)
                {
                    // The hovered time comes back as ticks and is treated as UTC.
                    var hoveredTime = new System.DateTime(advDrawParams.EvnorixChart.GetCurrentHoveredTime(cursorPosition.X, true), System.DateTimeKind.Utc);
                    System.DateTime localTime;

                    // For daily and longer periods, the chart's daily bar date correction is
                    // applied using the bar's right time. For shorter periods, the UTC time is
                    // converted into the chart's time zone.
                    if (advDrawParams.EvnorixChart.Model.Aggregation.GetPeriod >= TradingPlatform.BusinessLayer.Period.DAY1)
                        localTime = advDrawParams.EvnorixChart.GetCorrectDateForDailyBar(hoveredTime, advDrawParams.EvnorixChart.GetCurrentHoveredBarRightTime(cursorPosition.X));
                    else
                        localTime = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(hoveredTime, chart.CurrentTimeZone);

                    // A result in year 1, as with zero ticks, is treated as no time and gives an
                    // empty label.
                    var formattedTime = localTime.Year > 1 ? advDrawParams.EvnorixChart.Model.Aggregation.FormatTime(localTime) : string.Empty;

                    // The day name is added only in front of a real time, joined by a separator
                    // string.
                    if (showDayOfWeek && localTime.Year > 1)
                        formattedTime = GetDayOfWeekName(localTime.DayOfWeek) + g.qf.냝() + formattedTime;

                    DrawTimePlate(gr, clientRect, cursorPosition.X, formattedTime);
                }
            }
        }

        /// <summary>
        /// Only a middle-button press is recorded; other buttons leave any recorded location as it
        /// is.
        /// </summary>
        public override bool ProcessMouseDown(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            if ((int)e.Button == (int)TradingPlatform.BusinessLayer.Native.NativeMouseButtons.Middle)
                mouseDownLocation = e.Location;

            return base.ProcessMouseDown(e);
        }

        public override bool ProcessMouseUp(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            // A middle release counts as a click only if it lands within 5 pixels of the press on
            // both axes. Example: a press at (100, 100) and a release at (104, 97) toggles
            // tracking, but a release at (106, 100) does not.
            if ((int)e.Button == (int)TradingPlatform.BusinessLayer.Native.NativeMouseButtons.Middle && !mouseDownLocation.IsEmpty)
            {
                if (System.Math.Abs(e.Location.X - mouseDownLocation.X) <= 5)
                {
                    if (System.Math.Abs(e.Location.Y - mouseDownLocation.Y) <= 5)
                    {
                        var chartControl = chart as Chart;
                        // Tracking is not toggled when the hovered tool is among the selected
                        // tools. This check only applies when the chart is a Chart.
                        if (!(chartControl != null && chartControl.ToolsRenderer.HoverTool != null && chartControl.ToolsRenderer.GetSelectedToolsList().Contains(chartControl.ToolsRenderer.HoverTool)))
                            chart.TrackCursorInvert();
                    }
                }
            }

            // The location is cleared after every release, so a later release without a middle
            // press is ignored.
            mouseDownLocation = System.Drawing.Point.Empty;

            return base.ProcessMouseUp(e);
        }

        /// <summary>
        /// Adds the crosshair options to the base settings and wraps them all in one group. The
        /// setter looks for the same group key.
        /// </summary>
        public override System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                // The items in this separator group are enabled by the visibility item's name, so
                // switching the crosshair off disables the other options.
                var separatorGroup = new TradingPlatform.BusinessLayer.SettingItemSeparatorGroup(TradingPlatform.BusinessLayer.loc.@_(g.qf.낤낖(), null, g.qf.넎냶()), 10);
                {
                    separatorGroup.ItemsEnabilitySettingName = g.qf.넎냎();
                }
                settings.Add(new TradingPlatform.BusinessLayer.SettingItemBoolean(g.qf.넎냎(), Visible, 0)
                {
                    SortIndex = 10,
                    SeparatorGroup = separatorGroup
                });

                // Only the price line options are shown. The setter applies the chosen options to
                // both the price and the time lines.
                settings.Add(new TradingPlatform.BusinessLayer.SettingItemLineOptions(g.qf.넎낰(), new TradingPlatform.BusinessLayer.LineOptions { Color = TrackPriceColor, LineStyle = TrackPriceStyle, Width = TrackPriceWidth, WithCheckBox = false }, 10)
                {
                    Text = TradingPlatform.BusinessLayer.loc.@_(g.qf.낭넆(), null, g.qf.넎냶()),
                    SeparatorGroup = separatorGroup
                });

                // A single text color, read from the time brush, stands for the text of both
                // plates.
                settings.Add(new TradingPlatform.BusinessLayer.SettingItemColor(g.qf.넎낣(), timeTextBrush.Color, 20)
                {
                    SortIndex = 20,
                    Text = TradingPlatform.BusinessLayer.loc.@_(g.qf.낭남(), null, g.qf.넎냶()),
                    SeparatorGroup = separatorGroup
                });

                var synchronizationItems = new System.Collections.Generic.List<TradingPlatform.BusinessLayer.SelectItem>
                {
                    new(TradingPlatform.BusinessLayer.loc.@_(g.qf.낤내(), null, g.qf.넎냶()), (int)ChartCrossHairRendererSynhronizationType.None),
                    new(TradingPlatform.BusinessLayer.loc.@_(g.qf.넎냯(), null, g.qf.넎냶()), (int)ChartCrossHairRendererSynhronizationType.ChartWindows),
                    new(TradingPlatform.BusinessLayer.loc.@_(g.qf.넎냬(), null, g.qf.넎냶()), (int)ChartCrossHairRendererSynhronizationType.AllOpenedCharts),
                    new(TradingPlatform.BusinessLayer.loc.@_(g.qf.넎납(), null, g.qf.넎냶()), (int)ChartCrossHairRendererSynhronizationType.SameSymbolCharts),
                    new(TradingPlatform.BusinessLayer.loc.@_(g.qf.넎낷(), null, g.qf.넎냶()), (int)ChartCrossHairRendererSynhronizationType.СhartDescendants)
                };
                // The current item is found by the enum value cast to int, so the item values must
                // match the enum values.
                settings.Add(new TradingPlatform.BusinessLayer.SettingItemSelectorLocalized(g.qf.넎냂(), TradingPlatform.BusinessLayer.SelectItemExtensions.GetItemByValue(synchronizationItems, (int)SynhronizationType), synchronizationItems, 30)
                {
                    Text = TradingPlatform.BusinessLayer.loc.@_(g.qf.넎낤(), null, g.qf.넎냶()),
                    SortIndex = 30,
                    SeparatorGroup = separatorGroup
                });

                var lineModeItems = new System.Collections.Generic.List<TradingPlatform.BusinessLayer.SelectItem>(3)
                {
                    new TradingPlatform.BusinessLayer.SelectItem(TradingPlatform.BusinessLayer.loc.@_(g.qf.냯낫(), null, g.qf.넎냶()), 0),
                    new TradingPlatform.BusinessLayer.SelectItem(TradingPlatform.BusinessLayer.loc.@_(g.qf.냯넊(), null, g.qf.넎냶()), 1),
                    new TradingPlatform.BusinessLayer.SelectItem(TradingPlatform.BusinessLayer.loc.@_(g.qf.넎냭(), null, g.qf.넎냶()), 2)
                };
                settings.Add(new TradingPlatform.BusinessLayer.SettingItemSelectorLocalized(g.qf.넎너(), TradingPlatform.BusinessLayer.SelectItemExtensions.GetItemByValue(lineModeItems, (int)lineMode), lineModeItems, 35)
                {
                    Text = TradingPlatform.BusinessLayer.loc.@_(g.qf.낤널(), null, g.qf.넎냶()),
                    SortIndex = 35,
                    SeparatorGroup = separatorGroup
                });

                settings.Add(new TradingPlatform.BusinessLayer.SettingItemBoolean(g.qf.넎난(), showDayOfWeek, 40)
                {
                    Value = showDayOfWeek,
                    SortIndex = 40,
                    Text = TradingPlatform.BusinessLayer.loc.@_(g.qf.냬냞(), null, g.qf.넎냶()),
                    SeparatorGroup = separatorGroup
                });

                settings.Add(new TradingPlatform.BusinessLayer.SettingItemBoolean(g.qf.넎냣(), IsBarHighlight, 50)
                {
                    Text = TradingPlatform.BusinessLayer.loc.@_(g.qf.넎넎(), null, g.qf.넎냶())
                    ,
                    SeparatorGroup = separatorGroup
                });

                var result = new System.Collections.Generic.List<TradingPlatform.BusinessLayer.SettingItem>(1)
                {
                    new TradingPlatform.BusinessLayer.SettingItemGroup(g.qf.넎냤(), settings, 0)
                };

                return result;
            }
            // Each option is read only if its key is present, so missing entries keep their
            // current values.
            set
            {
                var holder = new TradingPlatform.BusinessLayer.SettingsHolder(value);
                if (holder.TryGetValue(g.qf.넎냤(), out var setting))
                {
                    // The group's value holds the inner item list, which is indexed here by name.
                    var internalSettings = new System.Collections.Generic.Dictionary<string, TradingPlatform.BusinessLayer.SettingItem>(new TradingPlatform.BusinessLayer.SettingsHolder((System.Collections.Generic.IList<TradingPlatform.BusinessLayer.SettingItem>)setting.Value));
                    if (internalSettings.TryGetValue(g.qf.넎냎(), out setting))
                        Visible = (bool)setting.Value;

                    if (internalSettings.TryGetValue(g.qf.넎낰(), out setting))
                    {
                        TradingPlatform.BusinessLayer.LineOptions lineOptions = (TradingPlatform.BusinessLayer.LineOptions)setting.Value;
                        // Both lines take the same color, style and width. Each assignment goes
                        // through the setters that rebuild the pens.
                        TrackPriceColor = TrackTimeColor = lineOptions.Color;
                        TrackPriceStyle = TrackTimeStyle = lineOptions.LineStyle;
                        TrackPriceWidth = TrackTimeWidth = lineOptions.Width;

                        // Line options that carry a check box also control visibility.
                        if (lineOptions.WithCheckBox)
                            Visible = lineOptions.Enabled;
                    }

                    if (internalSettings.TryGetValue(g.qf.넎낣(), out setting))
                    {
                        // New brushes are created for both plates from the one color.
                        timeTextBrush = new System.Drawing.SolidBrush((System.Drawing.Color)setting.Value);
                        priceTextBrush = new System.Drawing.SolidBrush((System.Drawing.Color)setting.Value);
                    }

                    if (internalSettings.TryGetValue(g.qf.넎냂(), out setting))
                    {
                        // A value that is not a SelectItem is skipped, and the current type is
                        // kept.
                        if (setting.Value is TradingPlatform.BusinessLayer.SelectItem tempSi)
                            SynhronizationType = (ChartCrossHairRendererSynhronizationType)tempSi.Value;
                    }

                    if (internalSettings.TryGetValue(g.qf.넎너(), out setting))
                    {
                        // As above, a value that is not a SelectItem leaves the line mode
                        // unchanged.
                        if (setting.Value is TradingPlatform.BusinessLayer.SelectItem tempSi)
                            lineMode = (CrosshairLineMode)tempSi.Value;
                    }

                    if (internalSettings.TryGetValue(g.qf.넎난(), out setting))
                        showDayOfWeek = (bool)setting.Value;

                    if (internalSettings.TryGetValue(g.qf.넎냣(), out var highlightSetting))
                        IsBarHighlight = (bool)highlightSetting.Value;
                }
            }
        }

        /// <summary>
        /// The auxiliary pen takes the color of whichever of the time or price settings was updated
        /// last. ProcessPen applies the dash style after the color and width are set.
        /// </summary>
        private void UpdateTimePens()
        {
            timeLinePen.Color = trackTimeColor;
            auxiliaryPen.Color = trackTimeColor;
            timeLinePen.Width = TrackTimeWidth;

            Utils.ProcessPen(timeLinePen, trackTimeStyle);
        }

        private void UpdatePricePens()
        {
            priceLinePen.Color = trackPriceColor;
            auxiliaryPen.Color = trackPriceColor;
            priceLinePen.Width = TrackPriceWidth;

            Utils.ProcessPen(priceLinePen, trackPriceStyle);
        }

        /// <summary>
        /// Formats a price-axis value for a plate. Only main and overlay windows use the series
        /// data type; other windows always format as an absolute price. A null series or an
        /// unlisted data type gives an empty string.
        /// </summary>
        private static string GetFormattedValue(ChartWindow window, ChartRendererDrawingAdvancedParams advDrawParams, TradingPlatform.BusinessLayer.Symbol symbol, double dataValue, ChartCashItemSeries series)
        {
            var formattedValue = string.Empty;
            if (series == null)
                return formattedValue;

            var itemSeriesDataType = window.IsMainWindow || window is ChartOverlayWindow
                                         ? series.settings.DataType
                                         : ChartCashItemSeriesDataType.Absolute;

            var symbolTickSize = advDrawParams.EvnorixChart.Model.CurrentSymbolTickSize;
            switch (itemSeriesDataType)
            {
                case ChartCashItemSeriesDataType.Absolute:
                    // Absolute values are rounded to the chart's current tick size before
                    // formatting, so the plate never shows a price between ticks.
                    var roundedPrice = (double)symbol.RoundPriceToTickSize(dataValue, symbolTickSize);
                    formattedValue = SymbolExtensions.FormatPrice(symbol, roundedPrice, advDrawParams.EvnorixChart.Model);
                    break;
                case ChartCashItemSeriesDataType.Relative:
                    // Relative values are shown as the raw number in a fixed format with a suffix,
                    // without tick rounding.
                    formattedValue = dataValue.ToString(g.qf.낭낥()) + g.qf.냶냂();
                    break;
                case ChartCashItemSeriesDataType.Log:
                    // Log values are turned back into a price with the series converter, then
                    // rounded and formatted.
                    formattedValue = SymbolExtensions.FormatPrice(symbol, symbol.RoundPriceToTickSize(series.settings.logDataConverter.Revert(dataValue), symbolTickSize), advDrawParams.EvnorixChart.Model);
                    break;
            }

            return formattedValue;
        }

        /// <summary>
        /// Returns a fixed label for each weekday; an out-of-range DayOfWeek gives an empty string.
        /// </summary>
        private static string GetDayOfWeekName(System.DayOfWeek dayOfWeek)
        {
            switch (dayOfWeek)
            {
                case System.DayOfWeek.Monday:
                    return g.qf.넎냡();
                case System.DayOfWeek.Tuesday:
                    return g.qf.넎낙();
                case System.DayOfWeek.Wednesday:
                    return g.qf.넎낗();
                case System.DayOfWeek.Thursday:
                    return g.qf.넎냕();
                case System.DayOfWeek.Friday:
                    return g.qf.넎냀();
                case System.DayOfWeek.Saturday:
                    return g.qf.넎냞();
                case System.DayOfWeek.Sunday:
                    return g.qf.넎냼();
                default:
                    return string.Empty;
            }
        }

        protected void DrawPricePlate(System.Drawing.Graphics gr, System.Drawing.Rectangle clientRect, System.Drawing.Rectangle lastPriceRect, int topDelta, string formattedValue, int cursorPositionX)
        {
            // The top offset applies only when the cursor is over the price scale to the right of
            // the client area. Inside the client area, the plate may reach the top.
            if (cursorPositionX <= clientRect.Right)
                topDelta = 0;

            // The plate is clamped to the top. If it overflows the bottom but starts more than 10
            // pixels above it, it is pulled up to end at the bottom. Example: with a client area
            // from 0 to 400 and a plate height of 17, Y 385 moves to 383, while Y 395 is left
            // alone and not drawn.
            if (lastPriceRect.Y < clientRect.Y)
                lastPriceRect.Y = clientRect.Y;

            if (lastPriceRect.Bottom > clientRect.Bottom && lastPriceRect.Y < clientRect.Bottom - 10)
                lastPriceRect.Y = clientRect.Bottom - lastPriceRect.Height;

            // The plate is drawn only when it lies fully between the top plus any offset and the
            // bottom.
            if (lastPriceRect.Y >= clientRect.Y + topDelta && lastPriceRect.Bottom <= clientRect.Bottom)
            {
                // The same call runs twice over one rectangle, first with theme background colors
                // and then with the translucent track price color.
                난.난낸.낿(gr, lastPriceRect, 4, g.qf.냐(), TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor,
                                             TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor,
                                             TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryBackColor, platePen, false, null, null, false, false);
                난.난낸.낿(gr, lastPriceRect, 4, g.qf.냐(), TrackPriceColor, TrackPriceColor, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryBackColor, platePen, false, null, null, false, false);
                // The text is moved 1 pixel down and 2 pixels in from the left, with alignment
                // taken from the price scale settings.
                lastPriceRect.Y += 1;
                var formattingRect = lastPriceRect;
                formattingRect.X += 2;
                formattingRect.Width -= 2;

                var stringFormat = Utils.GetStringFormatFromDataGridViewContentAlignment(chart.priceScaleRendererSettings.ScaleTextAlignment);
                gr.DrawString(formattedValue, chart.priceScaleRendererSettings.PlateFont, priceTextBrush, formattingRect, stringFormat);
            }
        }

        /// <summary>
        /// Centres a plate on x across the time scale height, with a width of the measured text
        /// plus 5 pixels. Example: a 55-pixel label at x 300 becomes 60 wide starting at 270, then
        /// shrinks by 1 pixel at the top and bottom.
        /// </summary>
        protected void DrawTimePlate(System.Drawing.Graphics gr, System.Drawing.Rectangle clientRect, int x, string timeFormated)
        {
            var r = chart.TimeScaleRect;
            var size = gr.MeasureString(timeFormated, chart.timeScaleRendererSettings.PlateFont);

            size.Width += 5;
            var rectangle = new System.Drawing.Rectangle(x - (int)(size.Width / 2), r.Top, (int)size.Width, r.Height);
            rectangle.Inflate(0, -1);

            // The plate is clamped to the left edge. It is pulled in from the right only while x
            // is inside the client area, so a cursor beyond the right edge leaves the plate
            // overflowing and it is not drawn.
            if (rectangle.Left < clientRect.Left)
                rectangle.X = clientRect.Left;
            if (rectangle.Right > clientRect.Right && x < clientRect.Right)
                rectangle.X = clientRect.Right - rectangle.Width;

            if (rectangle.Left >= clientRect.Left && rectangle.Right <= clientRect.Right)
            {
                // The theme background is painted first, so the translucent track color on top
                // gives the same tint whatever lies beneath.
                gr.FillRectangle(new System.Drawing.SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor), rectangle);
                gr.FillRectangle(new System.Drawing.SolidBrush(TrackTimeColor), rectangle);

                rectangle.Y += 1;

                var formattingRect = rectangle;
                gr.DrawString(timeFormated, chart.timeScaleRendererSettings.PlateFont, timeTextBrush, formattingRect, Utils.StringFormatCenterCenter);
            }
        }

        /// <summary>
        /// Draws one vertical line at the same x in each window of the container, so the time line
        /// spans all stacked windows. Windows with no height are skipped.
        /// </summary>
        protected void DrawVLine(System.Drawing.Graphics gr, ChartWindowsContainerBase windowsContainer, System.Drawing.Rectangle clientRect, int x)
        {
            if (!drawVerticalLine || lineMode == CrosshairLineMode.HorizontalOnly)
                return;

            // An x on or outside the hovered window's side edges hides the line.
            if (x <= clientRect.Left || x >= clientRect.Right)
                return;

            for (var i = 0; i < windowsContainer.Windows.Count; i++)
            {
                var wClientRect = windowsContainer.Windows[i].ClientRectangle;
                if (wClientRect.Height <= 0)
                    continue;

                gr.DrawLine(timeLinePen, x, wClientRect.Top, x, wClientRect.Bottom);
            }
        }

        protected void DrawHLine(System.Drawing.Graphics gr, System.Drawing.Rectangle clientRect, int y)
        {
            if (!drawHorizontalLine || lineMode == CrosshairLineMode.VerticalOnly)
                return;

            // A y on or beyond the top or bottom edge hides the line.
            if (y <= clientRect.Y || y >= clientRect.Bottom)
                return;

            // The end point at twice the right edge carries the line past the client area to the
            // right, into the price scale area.
            gr.DrawLine(priceLinePen, clientRect.Left, y, 2 * clientRect.Right, y);
        }
    }
}
