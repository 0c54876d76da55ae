/*
 * Two chart tool views are defined here. The first draws a polyline through all of its tool's
 * points, plus two segments (points 1 to 3 and 3 to 5) in a second pen, each with a text billet
 * centred on it. The second extends PriceTargetsToolView to drive a strategy. Its first Draw
 * captures the chart and subscribes to events. After that, every Draw syncs the chart period and
 * lays out a collapse button, a status box, control buttons and an optional log list relative to
 * the tool's screen points. Most user actions end in ApplySettingsToStrategy, which turns the
 * tool's points into entry, exit and stop-loss prices and a time range and hands them to the data
 * cache tool.
 */
namespace 넎
{
    /// <summary>
    /// Expects a data cache tool with at least six point levels, because Draw reads points[5].
    /// </summary>
    class 넎낒 : TradingPlatform.PresentationLayer.Renderers.Chart.ToolView
    {
        /// <summary>
        /// The same data cache tool cast with as, so it is null when the tool is not a 냣.냣나. It
        /// supplies the pen for the two segments and the label texts.
        /// </summary>
        냣.냣나 targetsTool;
        /// <summary>
        /// Reused buffer refilled on every Draw. Its length is fixed from PointLevel at
        /// construction.
        /// </summary>
        System.Drawing.Point[] points;
        /// <summary>
        /// Holds BilletsCount slots; DrawLabel only writes slots 0 and 1.
        /// </summary>
        System.Drawing.Point[] billetPoints;
        public override string Title
        {
            get
            {
                return g.qf.낗널();
            }
        }
        public 넎낒(TradingPlatform.PresentationLayer.Renderers.Chart.DataCacheTool a) : base(a)
        {
            // Must be set before billetPoints is allocated below, since the array length is read
            // from it.
            BilletsCount = 4;
            targetsTool = dataCacheTool as 냣.냣나;
            points = new System.Drawing.Point[dataCacheTool.PointLevel];
            billetPoints = new System.Drawing.Point[BilletsCount];
        }
        public override void Draw(System.Drawing.Graphics gr, TradingPlatform.PresentationLayer.Renderers.Chart.ChartWindow ww, TradingPlatform.PresentationLayer.Renderers.Chart.ChartRendererDrawingAdvancedParams param)
        {
            // Each screenPoints entry holds [x, y]; they are copied into Point structs for the
            // GDI+ calls.
            for (int a = 0; a < dataCacheTool.PointLevel; a++)
            {
                points[a].X = screenPoints[a][0];
                points[a].Y = screenPoints[a][1];
            }
            난.난낦.낿(gr, dataCacheTool.Pen, points, ww.ClientRectangle);
            // Segment from point 1 to point 3, drawn in targetsTool's pen over the polyline.
            난.난낦.낿(gr, targetsTool.Pen, points[1], points[3], ww.ClientRectangle);
            // The first label appears only once at least three points are initialized. Its text
            // comes from index 2 and it goes into billet slot 0.
            if (dataCacheTool.PointsInitialized >= 3)
            {
                DrawLabel(gr, points[1], points[3], 2, 0);
            }
            난.난낦.낿(gr, targetsTool.Pen, points[3], points[5], ww.ClientRectangle);
            // The second label needs five initialized points and uses text index 4 with billet
            // slot 1.
            if (dataCacheTool.PointsInitialized >= 5)
            {
                DrawLabel(gr, points[3], points[5], 4, 1);
            }
            // The base drawing runs last, so whatever it paints lies over these lines and labels.
            base.Draw(gr, ww, param);
        }
        /// <summary>
        /// Places the label so the centre of its measured box sits on the midpoint of b to c, using
        /// integer division. For b=(100,40), c=(200,80) and a 60x20 box: X=(300-60)/2=120 and
        /// Y=(120-20)/2=50, so the box spans 120..180 by 50..70 with centre (150,60). The rectangle
        /// returned by DrawBilletWithText is kept in billetRects at the same slot.
        /// </summary>
        void DrawLabel(System.Drawing.Graphics a, System.Drawing.Point b, System.Drawing.Point c, int d, int e)
        {
            string f = targetsTool.낭(d);
            System.Drawing.Size h = a.MeasureString(f, dataCacheTool.Font).ToSize();
            billetPoints[e].X = (b.X + c.X - h.Width) / 2;
            billetPoints[e].Y = (b.Y + c.Y - h.Height) / 2;
            billetRects[e] = DrawBilletWithText(a, f, dataCacheTool.Font, billetPoints[e], default(System.Drawing.Color));
        }
    }
}
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class TPAStrategyToolView : PriceTargetsToolView
    {
        /// <summary>
        /// Null until the first Draw supplies it from the draw parameters. ApplySettingsToStrategy,
        /// OnToolDisposed and the mouse subscription methods do nothing while it is null.
        /// </summary>
        Chart chart;
        냣.ChartToolButton collapseButton;
        냣.ChartToolButton runStopButton;
        냣.ChartToolButton settingsButton;
        냣.ChartToolButton logsButton;
        냣.ChartToolSettingButton percentageButton;
        냣.ChartToolMenuButton modeButton;
        /// <summary>
        /// Toggled by the logs button; when true, Draw lists the tool's log events under the
        /// controls.
        /// </summary>
        bool showLogs;
        /// <summary>
        /// When true, Draw skips the base drawing and every control except the collapse button.
        /// </summary>
        bool collapsed;
        public override string Title
        {
            get
            {
                return dataCacheTool.Name;
            }
        }
        /// <summary>
        /// False when the tool is not a TPAStrategyDataCacheTool or has no strategy. Only the
        /// Stopped and NotStarted states count as stopped. The result picks the run/stop label and
        /// decides whether the percentage and mode buttons accept presses.
        /// </summary>
        private bool StrategyIsStopped
        {
            get
            {
                TPAStrategyDataCacheTool a = dataCacheTool as TPAStrategyDataCacheTool;
                return a != null && a.tpaStrategy != null && (a.tpaStrategy.State == TradingPlatform.BusinessLayer.StrategyState.Stopped || a.tpaStrategy.State == TradingPlatform.BusinessLayer.StrategyState.NotStarted);
            }
        }
        /// <summary>
        /// Brush used for the missing-strategy warning and the log lines; its colour is reset from
        /// the theme in OnThemeChanged.
        /// </summary>
        ColorResource warningColorResource = new ColorResource();
        public TPAStrategyToolView(DataCacheTool dataCacheTool) : base(dataCacheTool)
        {
            // Every button must exist before OnThemeChanged runs at the end of the constructor,
            // because that method refreshes them.
            runStopButton = new 냣.ChartToolButton { IsActive = true };
            runStopButton.낿(OnRunStopClick);
            collapseButton = new 냣.ChartToolButton { IsActive = true, Text = g.qf.낤냃() };
            collapseButton.낿(OnCollapseClick);
            settingsButton = new 냣.ChartToolButton { IsActive = true, Text = g.qf.냴낓() };
            settingsButton.낿(OnSettingsClick);
            // Starts inactive to match showLogs being false.
            logsButton = new 냣.ChartToolButton { IsActive = false, Text = g.qf.냶낲() };
            logsButton.낿(OnLogsClick);
            // The setting item is built on demand by CreatePercentageSetting, so it always starts
            // from the current BTCPercentage.
            percentageButton = new 냣.ChartToolSettingButton { SettingFactory = CreatePercentageSetting };
            percentageButton.낿(new System.Action<object>(OnPercentageChanged));
            UpdatePercentageText();
            modeButton = new 냣.ChartToolMenuButton { MenuItemsFactory = GetModeMenuItems };
            UpdateModeText();
            OnThemeChanged();
            // These three handlers are removed again in Dispose.
            if (this.dataCacheTool is TPAStrategyDataCacheTool)
            {
                (this.dataCacheTool as TPAStrategyDataCacheTool).BTCPercentageChanged += OnBTCPercentageChanged;
                (this.dataCacheTool as TPAStrategyDataCacheTool).ModeValueChanged += OnModeValueChanged;
                (this.dataCacheTool as TPAStrategyDataCacheTool).OnDispose += OnToolDisposed;
            }
            TPAStrategyDataCacheTool a = this.dataCacheTool as TPAStrategyDataCacheTool;
            // The chart is still null during construction, so this call returns without applying
            // anything. Draw repeats it for new strategies once the chart is known.
            if (a != null && a.IsNewStrategy)
                ApplySettingsToStrategy();
        }
        void OnChartPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs a)
        {
            UpdateChartPeriod();
        }
        void OnAllLoadingFinished()
        {
            UpdateChartPeriod();
        }
        /// <summary>
        /// Writes the chart's aggregation period to the tool and then asks the tool to refresh its
        /// settings from the strategy. It runs on chart property changes, when loading finishes,
        /// and on every Draw, and it needs chart to be set.
        /// </summary>
        public void UpdateChartPeriod()
        {
            ((TPAStrategyDataCacheTool)dataCacheTool).ChartPeriod = chart.Model.Aggregation.GetPeriod;
            ((TPAStrategyDataCacheTool)dataCacheTool).UpdateSettingsFromStrategy();
        }
        /// <summary>
        /// Offers the two modes. Each item's Tag (0 or 1) becomes ModeValue in OnModeSelected.
        /// </summary>
        System.Collections.Generic.List<TradingPlatform.PresentationLayer.Plugins.NativeMenuItem> GetModeMenuItems()
        {
            return new System.Collections.Generic.List<TradingPlatform.PresentationLayer.Plugins.NativeMenuItem>() 
            { 
                new TradingPlatform.PresentationLayer.Plugins.NativeMenuItem() 
                { 
                    Text = GetModeText(0), 
                    Tag = 0, 
                    Action = OnModeSelected 
                }, 
                new TradingPlatform.PresentationLayer.Plugins.NativeMenuItem() 
                { 
                    Text = GetModeText(1), 
                    Tag = 1, 
                    Action = OnModeSelected 
                }, 
            };
        }
        /// <summary>
        /// Only 0 and 1 have localized texts; any other mode value gives an empty button label.
        /// </summary>
        string GetModeText(int a)
        {
            switch (a)
            {
                case 0:
                    return TradingPlatform.BusinessLayer.loc.@_(g.qf.낗냘(), null, g.qf.냴낻());
                case 1:
                    return TradingPlatform.BusinessLayer.loc.@_(g.qf.낗날(), null, g.qf.냴낻());
                default:
                    return string.Empty;
            }
        }
        /// <summary>
        /// A null chart means Draw never ran, so there are no chart subscriptions or drawing
        /// entries to remove.
        /// </summary>
        void OnToolDisposed()
        {
            if (chart == null)
                return;
            chart.PropertyChanged -= OnChartPropertyChanged;
            chart.AllLoadingFinished -= OnAllLoadingFinished;
            chart.Drawings.Remove((TradingPlatform.BusinessLayer.Chart.IDrawing)dataCacheTool);
        }
        /// <summary>
        /// An outside change to the percentage only refreshes the label. Unlike OnModeValueChanged,
        /// it does not reapply the settings.
        /// </summary>
        void OnBTCPercentageChanged()
        {
            UpdatePercentageText();
        }
        void OnModeValueChanged()
        {
            UpdateModeText();
            ApplySettingsToStrategy();
        }
        /// <summary>
        /// The value is limited to 0..100 in steps of 0.01 and starts from the tool's current
        /// percentage.
        /// </summary>
        TradingPlatform.BusinessLayer.SettingItem CreatePercentageSetting()
        {
            return new TradingPlatform.BusinessLayer.SettingItemDouble(g.qf.냴냐(), ((TPAStrategyDataCacheTool)dataCacheTool).BTCPercentage, 0) 
            { 
                Minimum = 0, 
                Maximum = 100, 
                Increment = 0.01, 
                UseTradingNumeric = true 
            };
        }
        /// <summary>
        /// Values that are not doubles are ignored. An unchanged value is skipped, so the strategy
        /// is only reconfigured on a real change.
        /// </summary>
        void OnPercentageChanged(object a)
        {
            if (a is double)
            {
                double b = (double)a;
                if (!b.Equals(((TPAStrategyDataCacheTool)dataCacheTool).BTCPercentage))
                {
                    ((TPAStrategyDataCacheTool)dataCacheTool).BTCPercentage = b;
                    UpdatePercentageText();
                    ApplySettingsToStrategy();
                }
            }
        }
        /// <summary>
        /// Tags that are not ints are ignored. Otherwise the mode is stored, the label refreshed
        /// and the settings reapplied right away.
        /// </summary>
        void OnModeSelected(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem a)
        {
            if (a.Tag is int)
            {
                int b = (int)a.Tag;
                ((TPAStrategyDataCacheTool)dataCacheTool).ModeValue = b;
                UpdateModeText();
                ApplySettingsToStrategy();
            }
        }
        /// <summary>
        /// Settings are applied first, so the opened plugin receives the strategy with current
        /// values. UseExisting asks the application to reuse an already open instance, and the
        /// strategy is passed as a plugin parameter.
        /// </summary>
        void OnSettingsClick(냣.ChartToolButton a)
        {
            ApplySettingsToStrategy();
            var b = ((TPAStrategyDataCacheTool)dataCacheTool);
            TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(g.qf.냴냝());
            TradingPlatform.PresentationLayer.Plugins.ApplicationCommandOpenPlugin c = new TradingPlatform.PresentationLayer.Plugins.ApplicationCommandOpenPlugin { Name = g.qf.냴냜(), UseExisting = true, Parameters = new TradingPlatform.PresentationLayer.Plugins.PluginParameters().Add(g.qf.낽(), b.tpaStrategy) };
            TradingPlatform.PresentationLayer.Plugins.Application.Instance.SendCommand(c);
            TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(g.qf.냴냻());
        }
        /// <summary>
        /// Only flips the flag and the button state; the next Draw shows or hides the log list.
        /// </summary>
        void OnLogsClick(냣.ChartToolButton a)
        {
            showLogs = !showLogs;
            logsButton.IsActive = showLogs;
        }
        /// <summary>
        /// Only flips the flag and the button state; the next Draw applies the collapsed layout.
        /// </summary>
        void OnCollapseClick(냣.ChartToolButton a)
        {
            collapsed = !collapsed;
            collapseButton.IsActive = collapsed;
        }
        /// <summary>
        /// Stopped or NotStarted leads to a run; any other state leads to a stop. With ConfirmRun
        /// or ConfirmStop set, the action runs only if the dialog returns Yes. Settings are
        /// reapplied just before every RunStrategy call but not before stopping.
        /// </summary>
        void OnRunStopClick(냣.ChartToolButton a)
        {
            TPAStrategyDataCacheTool b = dataCacheTool as TPAStrategyDataCacheTool;
            if (b != null)
            {
                if (b.tpaStrategy.State == TradingPlatform.BusinessLayer.StrategyState.Stopped || b.tpaStrategy.State == TradingPlatform.BusinessLayer.StrategyState.NotStarted)
                {
                    if (b.ConfirmRun)
                    {
                        TradingPlatform.PresentationLayer.Plugins.NotificatorExtensions.ShowConfirmation(
                            TradingPlatform.PresentationLayer.Plugins.Application.Instance.Notifications, 
                            g.qf.냴냁(), 
                            (TradingPlatform.PresentationLayer.Plugins.MessageBoxResult result) => 
                            {
                                if (result == TradingPlatform.PresentationLayer.Plugins.MessageBoxResult.Yes)
                                {
                                    ApplySettingsToStrategy();
                                    b.RunStrategy();
                                }
                            },
                            null);
                    }
                    else
                    {
                        ApplySettingsToStrategy();
                        b.RunStrategy();
                    }
                }
                else
                {
                    if (b.ConfirmStop)
                    {
                        TradingPlatform.PresentationLayer.Plugins.NotificatorExtensions.ShowConfirmation(
                        TradingPlatform.PresentationLayer.Plugins.Application.Instance.Notifications, 
                        g.qf.냴냱(), 
                        (TradingPlatform.PresentationLayer.Plugins.MessageBoxResult result) =>
                        {
                            if (result == TradingPlatform.PresentationLayer.Plugins.MessageBoxResult.Yes)
                                b.StopStrategy();
                        },
                        null);
                    }
                    else
                    {
                        b.StopStrategy();
                    }
                }
            }
        }
        /// <summary>
        /// Builds the strategy parameters from the tool points and pushes them through
        /// ApplySettings. Exceptions are logged and not rethrown, so callers such as the run path
        /// go on to RunStrategy anyway.
        /// </summary>
        void ApplySettingsToStrategy()
        {
            try
            {
                var mdct = dataCacheTool as TPAStrategyDataCacheTool;
                if (mdct != null && chart != null)
                {
                    // ModeValue is cast directly to PriceTargetsMode, so 0 and 1 map to that
                    // enum's members by value.
                    mdct.SelectedMode = (PriceTargetsDataCacheTool.PriceTargetsMode)((TPAStrategyDataCacheTool)dataCacheTool).ModeValue;

                    // Index [1] of a point is its price and index [0] its time value.
                    double entryPrice = dataCacheTool.Points[0][1];
                    // In Long mode the exit is point 2 and the stop is point 3; in any other mode
                    // they swap. For example, with point 2 at 110 and point 3 at 95, Long gives
                    // exit 110 and stop 95, and the other mode gives exit 95 and stop 110.
                    double exitPrice = dataCacheTool.Points[mdct.SelectedMode == PriceTargetsDataCacheTool.PriceTargetsMode.Long ? 2 : 3][1];
                    double stopLossPrice = dataCacheTool.Points[mdct.SelectedMode == PriceTargetsDataCacheTool.PriceTargetsMode.Long ? 3 : 2][1];

                    // Points 0 and 1 may be placed in either order, so Min and Max give an ordered
                    // range.
                    double timeFrom = System.Math.Min(dataCacheTool.Points[0][0], dataCacheTool.Points[1][0]);
                    double timeTo = System.Math.Max(dataCacheTool.Points[0][0], dataCacheTool.Points[1][0]);
                    // With fewer than two points placed the range is not known yet and is sent as
                    // 0 to 0.
                    if (dataCacheTool.PointsInitialized < 2)
                    {
                        timeFrom = 0;
                        timeTo = 0;
                    }

                    var p = chart.Model.Aggregation.GetPeriod;
                    mdct.ChartPeriod = p;
                    mdct.ApplySettings(chart.Model.Symbol, chart.Model.Account, entryPrice, exitPrice, stopLossPrice, p, ((TPAStrategyDataCacheTool)dataCacheTool).BTCPercentage, ((TPAStrategyDataCacheTool)dataCacheTool).ModeValue, timeFrom, timeTo);
                }
            }
            catch (System.Exception ex)
            {
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
            }
        }
        /// <summary>
        /// The first call wires up the view. The chart field is set before SubscribeMouse, which
        /// reads the field, and before ApplySettingsToStrategy, which needs it. New strategies load
        /// defaults first so those defaults are what gets applied.
        /// </summary>
        public override void Draw(System.Drawing.Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            if (chart == null)
            {
                chart = param.EvnorixChart;
                percentageButton.Chart = chart;
                SubscribeMouse(chart);

                TPAStrategyDataCacheTool mdct = dataCacheTool as TPAStrategyDataCacheTool;
                if (mdct != null && mdct.IsNewStrategy)
                {
                    mdct.ForceGetDefaults();
                    ApplySettingsToStrategy();
                }

                UpdateChartPeriod();

                chart.PropertyChanged += OnChartPropertyChanged;
                chart.AllLoadingFinished += OnAllLoadingFinished;
            }
            // Collapsed hides the base drawing, but the collapse button below is still drawn.
            if (!collapsed)
            {
                base.Draw(gr, ww, param);
            }
            var tpaDCT = dataCacheTool as TPAStrategyDataCacheTool;
            if (tpaDCT != null)
            {
                // Runs on every frame, so the tool always holds the chart's current period.
                UpdateChartPeriod();
                if (tpaDCT.PointsInitialized >= 2)
                {
                    // A zero entry price means the points have no prices yet. They are filled from
                    // current prices and the screen points recomputed, so the layout below uses
                    // real positions.
                    if (tpaDCT.Points[0][1] == 0)
                    {
                        tpaDCT.ApplyCurrentPricesToPoints();
                        UpdateScreenPoints(ww, null);
                    }

                    // The controls sit at the left edge of points 0 and 1. Vertically they are 50
                    // px below point 2, or 50 px above point 3 when positioned at Top. For
                    // example, point 2 at y=300 gives y=350, and Top with point 3 at y=200 gives
                    // y=150.
                    int x = System.Math.Min(screenPoints[0][0], screenPoints[1][0]);
                    int entryY = screenPoints[2][1];
                    int exitY = screenPoints[3][1];
                    int y = entryY + 50;
                    if (tpaDCT.ControlButtonsPosition == TPAStrategyDataCacheToolControlButtonsPosition.Top)
                        y = exitY - 50;

                    // The label switches with the collapsed state. The button is drawn 40 px left
                    // of the row and before the collapsed return, so it can always be reached.
                    if (collapsed)
                    {
                        collapseButton.Text = g.qf.낒낥();
                    }
                    else
                    {
                        collapseButton.Text = g.qf.낤냃();
                    }
                    collapseButton.낿(gr, x - 40, y);
                    if (collapsed)
                        return;

                    // Without a strategy only a warning naming the strategy is shown, and no other
                    // controls are drawn.
                    if (tpaDCT.tpaStrategy == null)
                    {
                        gr.DrawString(g.qf.냴냠() + tpaDCT.StrategyName + g.qf.냴낔(), param.Font, warningColorResource.Brush, x, entryY + 30);
                        return;
                    }

                    string status = string.Empty;
                    System.Drawing.Color color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
                    // Stopped and NotStarted use the primary text colour, PendingStop uses the
                    // warning colour, and any other state uses the success colour.
                    switch (tpaDCT.tpaStrategy.State)
                    {
                        case TradingPlatform.BusinessLayer.StrategyState.Stopped:
                        case TradingPlatform.BusinessLayer.StrategyState.NotStarted:
                            status = g.qf.냴냩();
                            break;
                        case TradingPlatform.BusinessLayer.StrategyState.PendingStop:
                            status = g.qf.냴냗();
                            color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WarningColor;
                            break;
                        default:
                            status = g.qf.냴냿();
                            color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SuccessColor;
                            break;
                    }

                    string text = g.qf.냴낫() + status;

                    // The box width is the text measured in Regular15F plus 10 px of padding,
                    // while the text is drawn in Regular1125F. The height is fixed at 25.
                    System.Drawing.Rectangle rc = new System.Drawing.Rectangle(
                        x, 
                        entryY + 25,
                        (int)gr.MeasureString(text, TradingPlatform.PresentationLayer.Plugins.Resources.Fonts.Regular15F).Width + 10,
                        25);
                    // The background is the secondary back colour at alpha 200 of 255, so the
                    // chart shows faintly through it.
                    gr.FillRectangle(new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(200, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor)), rc);
                    gr.DrawRectangle(new System.Drawing.Pen(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor), rc);
                    gr.DrawString(
                        text, 
                        TradingPlatform.PresentationLayer.Plugins.Resources.Fonts.Regular1125F,
                        new System.Drawing.SolidBrush(color),
                        rc, 
                        Utils.StringFormatNearCenter);

                    if (StrategyIsStopped)
                        runStopButton.Text = g.qf.냴넊();
                    else
                        runStopButton.Text = g.qf.낒냣();
                    // Each following button starts 5 px past the previous one's
                    // ClientRectangle.Right, so the order of these calls sets the row layout.
                    runStopButton.낿(gr, x, y);

                    logsButton.낿(gr, runStopButton.ClientRectangle.Right + 5, y);
                    percentageButton.낿(gr, logsButton.ClientRectangle.Right + 5, y);
                    settingsButton.낿(gr, percentageButton.ClientRectangle.Right + 5, y);
                    modeButton.낿(gr, settingsButton.ClientRectangle.Right + 5, y);

                    if (showLogs)
                    {
                        // The log header sits 50 px below point 2 for Top placement and 75 px
                        // otherwise.
                        int logsY = entryY + (tpaDCT.ControlButtonsPosition == TPAStrategyDataCacheToolControlButtonsPosition.Top ? 50 : 75);
                        gr.DrawString(g.qf.냴냃(), param.Font, warningColorResource.Brush, x, logsY);
                        if (tpaDCT.Logs.Count > 0)
                        {
                            // Walks from the last entry to the first, 16 px per line, so the most
                            // recently added entry is listed first.
                            for (int i = tpaDCT.Logs.Count - 1; i >= 0; i--)
                            {
                                logsY += 16;
                                gr.DrawString(tpaDCT.Logs[i].Event, param.Font, warningColorResource.Brush, x, logsY);
                            }
                        }
                        else
                        {
                            // With no entries, a placeholder is drawn 18 px under the header.
                            gr.DrawString(g.qf.냴냒(), param.Font, warningColorResource.Brush, x, logsY + 18);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// The null check covers calls that come before the button is created. The value is
        /// formatted with its own format string and inserted into a localized template.
        /// </summary>
        void UpdatePercentageText()
        {
            if (percentageButton == null)
                return;
            percentageButton.Text = string.Format(TradingPlatform.BusinessLayer.loc.@_(g.qf.냴넇(), null, g.qf.냴낻()), ((TPAStrategyDataCacheTool)dataCacheTool).BTCPercentage.ToString(g.qf.낭낥()));
        }
        void UpdateModeText()
        {
            if (modeButton == null)
                return;
            modeButton.Text = GetModeText(((TPAStrategyDataCacheTool)dataCacheTool).ModeValue);
        }
        /// <summary>
        /// Refreshes the buttons and the warning brush from the theme that is selected now; the
        /// constructor also calls it once to set the initial colours.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            runStopButton.낿();
            settingsButton.낿();
            logsButton.낿();
            collapseButton.낿();
            percentageButton.낿();

            warningColorResource.Color = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WarningColor;
        }
        /// <summary>
        /// Removes the three handlers added in the constructor and the mouse handlers added on the
        /// first Draw.
        /// </summary>
        public override void Dispose()
        {
            if (dataCacheTool is TPAStrategyDataCacheTool)
            {
                (dataCacheTool as TPAStrategyDataCacheTool).BTCPercentageChanged -= OnBTCPercentageChanged;
                (dataCacheTool as TPAStrategyDataCacheTool).ModeValueChanged -= OnModeValueChanged;
                (dataCacheTool as TPAStrategyDataCacheTool).OnDispose -= OnToolDisposed;
            }
            UnsubscribeMouse(chart);
            base.Dispose();
        }
        /// <summary>
        /// Subscribes on the chart field, not on the argument, so Draw has to assign the field
        /// first.
        /// </summary>
        void SubscribeMouse(Chart a)
        {
            if (chart == null)
                return;

            chart.MouseClick += OnChartMouseClick;
            chart.MouseMove += OnChartMouseMove;
            chart.MouseDown += OnChartMouseDown;
        }
        void UnsubscribeMouse(Chart a)
        {
            if (chart == null)
                return;

            chart.MouseClick -= OnChartMouseClick;
            chart.MouseMove -= OnChartMouseMove;
            chart.MouseDown -= OnChartMouseDown;
        }
        /// <summary>
        /// Movement is passed to all six controls, including the percentage and mode buttons while
        /// the strategy runs.
        /// </summary>
        void OnChartMouseMove(object a, TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs b)
        {
            if (IsInputBlocked())
                return;
            runStopButton.낿(b);
            settingsButton.낿(b);
            logsButton.낿(b);
            collapseButton.낿(b);
            ((냣.ChartToolButton)percentageButton).낿(b);
            modeButton.낿(b);
        }
        /// <summary>
        /// Presses on the percentage and mode buttons count only while the strategy is stopped, so
        /// its parameters cannot be changed from here while it runs or is pending stop.
        /// </summary>
        void OnChartMouseDown(object a, TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs b)
        {
            if (IsInputBlocked())
                return;
            runStopButton.낭(b);
            settingsButton.낭(b);
            if (StrategyIsStopped)
            {
                percentageButton.낭(b);
                modeButton.낭(b);
            }
            logsButton.낭(b);
            collapseButton.낭(b);
        }
        /// <summary>
        /// Same gating as the mouse-down handler: the percentage and mode buttons respond only
        /// while StrategyIsStopped is true.
        /// </summary>
        void OnChartMouseClick(object a, TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs b)
        {
            if (IsInputBlocked())
                return;
            runStopButton.낒(b);
            settingsButton.낒(b);
            if (StrategyIsStopped)
            {
                ((냣.ChartToolButton)percentageButton).낒(b);
                modeButton.낒(b);
            }
            logsButton.낒(b);
            collapseButton.낒(b);
        }
        /// <summary>
        /// Input is ignored while the tool is being moved, when the tool has no symbol, and when
        /// its symbol differs from the chart's instrument.
        /// </summary>
        bool IsInputBlocked()
        {
            if (movement.IsMoving)
                return true;
            return dataCacheTool?.Symbol == null || !dataCacheTool.Symbol.Equals(chart.Instrument);
        }
        /// <summary>
        /// After the base moves a point, the settings are reapplied, so the strategy follows each
        /// dragged level as it changes.
        /// </summary>
        protected override void MoveScreenPoints(ChartWindow ww, int pointNo, double newX, double newY, ChartCashItemSeries cashItemSeries = null, bool callFireUpdate = true, bool callUpdateAdditionalPoints = true)
        {
            base.MoveScreenPoints(ww, pointNo, newX, newY, cashItemSeries, callFireUpdate, callUpdateAdditionalPoints);
            ApplySettingsToStrategy();
        }
    }
}
