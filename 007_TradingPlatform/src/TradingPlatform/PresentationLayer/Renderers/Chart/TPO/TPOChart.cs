/*
 * Builds a TPO (time price opportunity) chart on top of the base Chart: it hides the ordinary
 * price series, inserts a TPOChartRenderer and a statistics renderer, and swaps in a
 * TPOPointsConverter that maps screen X to time through the profiles the renderer has laid out.
 * Settings live in a TPOChartSettings object created in CashItemFactory; its OnSettingChanged
 * event routes into reload, recalculate or redraw paths. Dragging the price scale changes the
 * custom tick size in stepped increments, shows a short on-chart label and later syncs the step to
 * volume analysis. These countdowns, and the hover refresh of the live profile, are driven by
 * TickAsync. A licence check can block drawing and make HasCorrectData false.
 */
using TPOTimeScale;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.BusinessLayer.Chart;
using System.Drawing.Drawing2D;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    public sealed class TPOChart : Chart
    {
        /// <summary>
        /// Created and subscribed in CashItemFactory; every member below that dereferences
        /// TPOChartSettings relies on that having run first.
        /// </summary>
        private TPOChartSettings tpochartsettings;

        public TPOChartSettings TPOChartSettings
        {
            get { return tpochartsettings; }
            set { tpochartsettings = value; }
        }

        /// <summary>
        /// Set only by CheckLicense; while true, HasCorrectData is false, DrawNoData shows the
        /// licence hint and every RefreshChart re-runs the check.
        /// </summary>
        private bool blockedByLicense;

        public bool BlockedByLicense
        {
            get { return blockedByLicense; }
            set { blockedByLicense = value; }
        }


        /// <summary>
        /// Created in the constructor and added to both the renderer and padding lists;
        /// ShowTPOStatistics and TickAsync dereference it without a null check.
        /// </summary>
        public TPOChartStatisticRenderer tpoChartStatisticrender;

        /// <summary>
        /// Pure proxy for the statistics renderer's visibility, so it needs the constructor to have
        /// run.
        /// </summary>
        public bool ShowTPOStatistics
        {
            get
            {
                return tpoChartStatisticrender.Visible;
            }
            set
            {
                tpoChartStatisticrender.Visible = value;
            }
        }

        public CashItem CashItem
        {
            get
            {
                return cashItem;
            }
        }

        /// <summary>
        /// Scale behaviour is kept manual instead (see ValidateAutoScaleOnAggregationChanged), so
        /// the auto/manual toggle is not offered.
        /// </summary>
        public override bool AllowAutoManualScaleSwitcher
        {
            get
            {
                return false;
            }
        }

        protected override bool UseQuadraticScaling
        {
            get
            {
                return TPOChartSettings.FixedRatio;
            }
        }

        /// <summary>
        /// Equals CustomStep whether or not the volume profile is enabled; it pairs with
        /// UseQuadraticScaling, which is on only when FixedRatio is set.
        /// </summary>
        protected override int QuadraticScalingSize
        {
            get
            {
                return TPOChartSettings.CustomStep * (TPOChartSettings.VolumeProfileContentSettings.Enabled ? 1 : 1);
            }
        }

        private TPOChartRenderer tPOChartRenderer;

        public TPOChartRenderer TPOChartRenderer
        {
            get { return tPOChartRenderer; }
            private set { tPOChartRenderer = value; }
        }
        /// <summary>
        /// TPO count of the profile last seen by HandleMouseHover; -1 means none yet. TickAsync
        /// compares it with the live last profile to decide when to refresh the hover.
        /// </summary>
        private int lastTpo = -1;
        /// <summary>
        /// Countdown in TickAsync calls; when it falls from 1 to 0 the custom step is pushed to
        /// volume analysis. While it is non-zero, setting-change events skip that push.
        /// </summary>
        private int customTickSizeChangedFlashFrames;
        /// <summary>
        /// Centred, non-wrapping format used to draw the custom tick size label inside its
        /// rectangle.
        /// </summary>
        private readonly StringFormat headerStringFormat;
        private Font chartCustomTickSizeChangedFlashFont;
        /// <summary>
        /// Custom step captured by SetHeldCustomTickSize; the drag handler computes the new step
        /// from this value, not from the current step, so repeated events don't compound.
        /// </summary>
        private int speedChangingHeldCustomTickSize;
        /// <summary>
        /// Number of TickAsync calls during which DrawBitmap still paints the custom tick size
        /// label.
        /// </summary>
        private int chartCustomTickSizeChangedFlashFrames;
        private readonly ColorResource chartCustomTickSizeChangedFlashBackGroundColor = new ColorResource();
        private readonly ColorResource chartCustomTickSizeChangedFlashForeGroundColor = new ColorResource();

        /// <summary>
        /// The cast on the next line assumes cashItem is the TPOChartCasheItem produced by
        /// CashItemFactory, and later steps use TPOChartSettings from the same factory.
        /// </summary>
        public TPOChart(INativeWindow window, IGetOrderParameters getOrderParametersObject, IFormattedValueProvider formattedValueProvider)
            : base(window, getOrderParametersObject, formattedValueProvider)
        {
            ((TPOChartCasheItem)cashItem).VolumeAnalysisGeneralSettings = VolumeAnalysisRenderersSet.GeneralSettings;
            headerStringFormat = new StringFormat
            {
                Alignment = StringAlignment.Center,
                LineAlignment = StringAlignment.Center,
                FormatFlags = StringFormatFlags.NoWrap
            };

            // The main window gets a TPO-aware converter so that time/X mapping follows the
            // laid-out profiles instead of a uniform bar grid.
            MainWindow.PointsConverter = new TPOPointsConverter(MainWindow, mainPriceRenderer.Series as ChartCashItemSeries, this);

            // Custom is only the starting mode: the first ProcessMouseMove replaces it with Pan or
            // Zoom depending on FixedRatio.
            MainWindow.PriceScaleRenderer.DefaultScaleMovingType = ChartPriceScaleRendererScaleMovingType.Custom;
            // SetFirstScaleMovingStartTickSize turns the y movement into a new custom step,
            // measured from the step that SetHeldCustomTickSize captured on OnScaleMouseMove.
            MainWindow.PriceScaleRenderer.OnScaleMovingStart += SetFirstScaleMovingStartTickSize;
            MainWindow.PriceScaleRenderer.OnScaleMouseMove += SetHeldCustomTickSize;
            MainWindow.PriceScaleRenderer.OnScaleManualZooming += OnChartScaleManualZoomingHandler;

            VolumeAnalysisRenderersSet.StartLoadingVolumeInfo += OnStartLoadingVolumeInfoHandler;

            // Kept out of auto-scale, matching the forced manual scale behaviour.
            TPOChartRenderer = new TPOChartRenderer(this, TPOChartSettings)
            {
                UseInAutoScale = false
            };

            TPOChartRenderer.ThemeChanged(true);
            // Inserted directly after the main price renderer in the window's renderer list; that
            // renderer itself is hidden in DrawBitmap.
            MainWindow.Renderers.Insert(MainWindow.Renderers.IndexOf(mainPriceRenderer) + 1, TPOChartRenderer);

            if (VolumeAnalysisRenderersSet != null)
            {
                VolumeAnalysisRenderersSet.VwapUseInAutoScale = false;
            }
            SymbolDescOnChartRenderer.Visible = false;

            // Registered as a padding renderer as well, so it can reserve space next to the plot.
            tpoChartStatisticrender = new TPOChartStatisticRenderer(this);
            MainWindow.Renderers.Add(tpoChartStatisticrender);
            MainWindow.PaddingRenderers.Add(tpoChartStatisticrender);

            // The sessions renderer is hidden when present; the null check covers windows that
            // lack one.
            var cursor = MainWindow.Renderers.FirstOrDefault(a => a is ChartSessionsRenderer);
            if (cursor is not null)
                cursor.Visible = false;

            // Pushes the settings' aggregation and history range to the controller so the first
            // load uses TPO parameters.
            ApplyTPOChartSettings();
        }

        protected override ChartSpreadRenderer InitializeSpreadRenderer()
        {
            return new DefaultChartSpreadRenderer(this);
        }

        protected override ChartTimeSeparatorsRenderer InitializeTimeSeparatorsRenderer(ChartTimeScaleRendererSettings settings)
        {
            return new ChartTPOTimeSeparatorsRenderer(this, settings);
        }

        protected override InfoWindowRenderer CreateInfoWindowRenderer()
        {
            return new TpoCharts.TpoInfoWindowRenderer(this, MainWindow);
        }
        /// <summary>
        /// Base validity is further cleared when the instrument is pending deletion, and licence
        /// blocking overrides everything.
        /// </summary>
        public override bool HasCorrectData
        {
            get
            {
                bool result = base.HasCorrectData;
                if (result)
                {                    
                    if (Instrument?.State == BusinessObjectState.PendingDelete)
                    {
                        result = false;
                    }
                }
                if (BlockedByLicense)
                {
                    result = false;
                }
                return result;
            }
        }

        protected override void DrawBitmap(Graphics gr)
        {
            // The main price series is hidden on every draw, so it stays hidden even if something
            // else turns it back on.
            if (TPOChartSettings != null && mainPriceRenderer != null)
            {
                if (mainPriceRenderer.Visible)
                {
                    mainPriceRenderer.Visible = false;
                }
            }
            base.DrawBitmap(gr);
            // Label is a filled box at (20, 40), 20 px high and 20 px wider than the measured
            // text, e.g. text 110 px wide gives a 130 px box.
            if (chartCustomTickSizeChangedFlashFrames > 0)
            {
                string str = loc._("Custom tick size " + TPOChartSettings.CustomStep);
                float size = gr.MeasureString(str, chartCustomTickSizeChangedFlashFont).Width + 20;
                var rect = new Rectangle(20, 40, (int)size, 20);

                gr.FillRectangle(chartCustomTickSizeChangedFlashBackGroundColor.Brush, rect);
                gr.DrawString(str, chartCustomTickSizeChangedFlashFont, chartCustomTickSizeChangedFlashForeGroundColor.Brush, rect, headerStringFormat);
            }
        }

        /// <summary>
        /// The label colours follow the selected theme's accent and primary text colours; the font
        /// is recreated here at 12 px.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            chartCustomTickSizeChangedFlashBackGroundColor.Color = Application.Instance.Themes.SelectedTheme.AccentColor;
            chartCustomTickSizeChangedFlashForeGroundColor.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            chartCustomTickSizeChangedFlashFont = new Font(Core.LadderViewFontName, 12, GraphicsUnit.Pixel);
            TPOChartSettings?.OnThemeChanged();            
        }

        /// <summary>
        /// Re-evaluates hover after the base leave handling and redraws so the hover state is
        /// repainted.
        /// </summary>
        public override void ProcessMouseLeave(NativeMouseEventArgs e)
        {
            base.ProcessMouseLeave(e);
            HandleMouseHover();
            RedrawBuffer();
        }

        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            HandleMouseHover();
            // Fixed ratio means dragging the price scale pans; otherwise it zooms. Chosen on every
            // mouse move, so a FixedRatio change takes effect on the next move.
            if (TPOChartSettings.FixedRatio)
            {
                MainWindow.PriceScaleRenderer.DefaultScaleMovingType = ChartPriceScaleRendererScaleMovingType.Pan;
            }
            else
            {
                MainWindow.PriceScaleRenderer.DefaultScaleMovingType = ChartPriceScaleRendererScaleMovingType.Zoom;
            }
            return base.ProcessMouseMove(e);
        }
        /// <summary>
        /// Only a blocked chart re-checks the licence here, so a licence granted later unblocks the
        /// chart on the next refresh.
        /// </summary>
        public override void RefreshChart(bool reload = false)
        {
            if (BlockedByLicense)
            {
                CheckLicense();
            }            
            base.RefreshChart(reload);
        }

        /// <summary>
        /// Drives three countdown/poll tasks each tick: the label frames, the deferred step sync,
        /// and the live-profile hover refresh.
        /// </summary>
        public override void TickAsync()
        {
            base.TickAsync();
            if (chartCustomTickSizeChangedFlashFrames > 0)
            {
                chartCustomTickSizeChangedFlashFrames--;
                RedrawBuffer();
            }
            // The sync runs once, on the tick where the counter reaches 0, i.e. three ticks after
            // the last drag change.
            if (customTickSizeChangedFlashFrames > 0)
            {
                customTickSizeChangedFlashFrames--;
                if (customTickSizeChangedFlashFrames == 0)
                {
                    ProcessCustomTickSizeParamsChanged();
                }
            }
            // Only when the hovered profile is the newest one (still growing) and its TPO count
            // differs from the recorded one is the hover rebuilt and redrawn.
            if (hoveredProfile != null)
            {
                if (cashItem is TPOChartCasheItem casheItem)
                {
                    if (casheItem.Profiles.Count > 0)
                    { 
                        var profiles = casheItem.Profiles;
                        if (profiles[^1] == hoveredProfile)
                        {
                            if (hoveredProfile.TPO != lastTpo)
                            {
                                HandleMouseHover();
                                RedrawBuffer();
                            }
                        }
                    }
                }
            }
            // The flag is cleared after processing, so each visibility change is handled once.
            if (tpoChartStatisticrender.ColumnsVisibilityWasChanged)
            {
                ProcessVolumeAnalysisVisibilityByTPOChart();             
                tpoChartStatisticrender.ColumnsVisibilityWasChanged = false;
            }
        }

        /// <summary>
        /// Sends aggregation first and range second, the same order used by the reload path in
        /// TPOChartSettings_OnSettingChanged.
        /// </summary>
        public void ApplyTPOChartSettings()
        {
            Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.Aggregation), TPOChartSettings.BuildFromHistoryAggregation);
            Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.Range), TPOChartSettings.HistoryRange);
        }

        /// <summary>
        /// A licence rule item for TPO, or failing that for volume analysis, unblocks the chart
        /// outright; otherwise per-symbol rules decide.
        /// </summary>
        public void CheckLicense()
        {
            var tpolicrule = Core.Instance.Licences.GetLicenceRuleItem(Core.LicenceTypeTPO) ?? Core.Instance.Licences.GetLicenceRuleItem(Core.LicenceTypeVolumeAnalysis);
            if (tpolicrule is null)
            {
                // Blocks when there is no symbol or neither volume analysis nor TPO is allowed for
                // it, but never blocks a symbol pending deletion; blocking also reports the error
                // once per check.
                if ((Model?.Symbol is null || (Core.Instance.RulesManager.IsAllowed(Core.LicenceTypeVolumeAnalysis, Model?.Symbol).Status != TradingOperationStatus.Allowed && Core.Instance.RulesManager.IsAllowed(Core.LicenceTypeTPO, Model?.Symbol).Status != TradingOperationStatus.Allowed))
                    && Model.Symbol?.State != BusinessObjectState.PendingDelete)
                {
                    string errorMessage = Core.LicenceChartTypeNotAllowed;
                    BlockedByLicense = true;
                    Core.Instance.Licences.OnLicenceCheckError(errorMessage, string.Empty);
                }
                else
                {
                    BlockedByLicense = false;
                }
            }
            else
            {
                BlockedByLicense = false;
            }
        }


        /// <summary>
        /// Gives the window a back-reference so it can reach this chart.
        /// </summary>
        protected override ChartWindow ChartWindowFactory(ChartPriceScaleRenderer priceScaleRender, ChartPriceScaleRenderer leftPriceScaleRender)
        {
            return new TPOChartChartWindow(priceScaleRender, leftPriceScaleRender)
            {
                TPOChart = this
            };
        }

        /// <summary>
        /// Each call creates a fresh settings object, subscribes this chart to it, and hands the
        /// same object to the new cache item, so chart and cache share one settings instance.
        /// </summary>
        protected override CashItem CashItemFactory()
        {
            TPOChartSettings = new TPOChartSettings { Model = Model, chartController = Controller };
            TPOChartSettings.OnSettingChanged += TPOChartSettings_OnSettingChanged;
            return new TPOChartCasheItem
            {
                TPOChartSettings = TPOChartSettings
            };
        }

        protected override ChartMvcModel CreateMvcModel()
        {
            return new TpoChartMvcModel();
        }

        /// <summary>
        /// The series is built from the model's history range and range mode plus the shared TPO
        /// settings.
        /// </summary>
        protected override ChartCashItemSeries ChartCashItemSeriesFactory(CashItem newCashItem, object token, bool forceReload)
        {
            return new TPOChartCashItemSeries(this, newCashItem, Model.HistoryFrom, Model.HistoryTo, cashItemSeriesSettings, Model.RangeMode, MainWindow, 
                TPOChartSettings, true, token, forceReload);
        }

        protected override ChartWindowsContainerBase InitializeWindowsContainer()
        {
            return new ChartWindowsContainer(this, new TPOChartTimeScaleRenderer(this, timeScaleRendererSettings));
        }

        /// <summary>
        /// A licence block shows the licence hints instead of the generic empty-data message.
        /// </summary>
        protected override void DrawNoData(Graphics gr)
        {
            if (BlockedByLicense)
            {
                DrawNoData(gr, Core.LicenceChartTypeNotAllowedToolHint, Core.LicenceChartTypeNotAllowedHint);
            }
            else
            {
                base.DrawNoData(gr);
            }
        }

        /// <summary>
        /// Any non-manual scale behaviour is forced back to Manual after an aggregation change.
        /// </summary>
        protected override void ValidateAutoScaleOnAggregationChanged()
        {
            if (MainWindow != null && MainWindow.ScaleBehavior != ChartWindowScaleBehavior.Manual)
            {
                MainWindow.ScaleBehavior = ChartWindowScaleBehavior.Manual;
            }
        }

        /// <summary>
        /// To keep scaling params while scrolling mouse wheel
        /// </summary>           
        protected override void ScaleWindowByMouseWheel(ChartWindow window, double delta)
        {
            // Base scaling runs first so the remembered parameters reflect the new scale.
            base.ScaleWindowByMouseWheel(window, delta);
            ((TPOChartChartWindow)MainWindow).RememberPreviousScalingParameters();            
        }

        /// <summary>
        /// Records scaling parameters after manual zoom on the price scale, as the wheel handler
        /// does.
        /// </summary>
        private void OnChartScaleManualZoomingHandler()
        {
            ((TPOChartChartWindow)MainWindow).RememberPreviousScalingParameters();
        }

        /// <summary>
        /// Widens the price scale to at least the statistics header width while statistics are
        /// visible.
        /// </summary>
        protected override void PriceScaleWidthCalculations(ChartPriceScaleLayoutInfo res, Graphics gr)
        {
            base.PriceScaleWidthCalculations(res, gr);
            if (tpoChartStatisticrender != null && tpoChartStatisticrender.Visible)
            {
                res.PreferredWidthScales = System.Math.Max(res.PreferredWidthScales, tpoChartStatisticrender.GetPreferredHederWidth(gr));
            }
        }

        /// <summary>
        /// Cached volume info is dropped whenever volume loading starts, so profiles don't mix old
        /// and new volume data.
        /// </summary>
        private void OnStartLoadingVolumeInfoHandler()
        {
            if (cashItem is TPOChartCasheItem chashItem)
            {
                chashItem.ClearVolumeInfoCache();
            }
        }

        /// <summary>
        /// Copies the TPO custom step to volume analysis only when sync is enabled and the values
        /// differ, which avoids redundant setter calls.
        /// </summary>
        private void ProcessCustomTickSizeParamsChanged()
        {
            if (TPOChartSettings.SynhronizeVolumeAnalysisCustomeStepWithTPOCustomeStep && VolumeAnalysisRenderersSet.GeneralSettings.CustomStep != TPOChartSettings.CustomStep)
            {
                VolumeAnalysisRenderersSet.GeneralSettings.CustomStep = TPOChartSettings.CustomStep; 
            }
        }

        /// <summary>
        /// Every change runs the step sync (unless a drag countdown is pending) and re-evaluates
        /// whether volume data is needed, before the change-type specific work.
        /// </summary>
        private void TPOChartSettings_OnSettingChanged(TPOChartSettingsChangesType changesType)
        {
            if (customTickSizeChangedFlashFrames == 0)
            {
                ProcessCustomTickSizeParamsChanged();
            }
            ProcessVolumeAnalysisVisibilityByTPOChart();

            switch (changesType)
            {
                // Refresh is suspended around the two controller commands and followed by one
                // explicit RefreshChart(false).
                case TPOChartSettingsChangesType.RequireReload:
                    Controller.SuspendRefreshChart = true;
                    Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.Aggregation), TPOChartSettings.BuildFromHistoryAggregation);
                    Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.Range), TPOChartSettings.HistoryRange);
                    Controller.SuspendRefreshChart = false;
                    RefreshChart(false);
                    break;

                // Profiles are recomputed from loaded data without reloading history, then
                // redrawn.
                case TPOChartSettingsChangesType.RequireRecalculate:
                    if (MainCashItemSeries != null)
                    {
                        if (MainCashItemSeries.CashItem != null)
                        {
                            ((TPOChartCasheItem)MainCashItemSeries.CashItem).RecalculateProfiles(true, 0);
                        }
                    }
                    RedrawBuffer();
                    break;

                case TPOChartSettingsChangesType.RequireRedraw:
                    RedrawBuffer();
                    break;
            }
        }

        /// <summary>
        /// Volume analysis data is requested if the volume profile is enabled, the statistics need
        /// it, or the colouring mode is a delta or volume mode.
        /// </summary>
        public void ProcessVolumeAnalysisVisibilityByTPOChart()
        {

            bool hasRightRenderedTpoContent = TPOChartSettings.ColoringMode == TPOChartColoringMode.DeltaPrice || 
                                          TPOChartSettings.ColoringMode == TPOChartColoringMode.DeltaBars || 
                                          TPOChartSettings.ColoringMode == TPOChartColoringMode.DeltaProfile ||
                                          TPOChartSettings.ColoringMode == TPOChartColoringMode.VolumePrice || 
                                          TPOChartSettings.ColoringMode == TPOChartColoringMode.VolumeProfile || 
                                          TPOChartSettings.ColoringMode == TPOChartColoringMode.VolumeBars;
            bool newRequestVolumeAnalysisData = (TPOChartSettings.VolumeProfileContentSettings.Enabled || tpoChartStatisticrender.RequiresVolumeAnalysisData) || hasRightRenderedTpoContent;
            // Acts only on transitions, so repeated calls with the same need don't recreate or
            // release progress.
            if (newRequestVolumeAnalysisData != VolumeAnalysisRenderersSet.ExternalVolumeAnalysisRequest)
            {
                VolumeAnalysisRenderersSet.ExternalVolumeAnalysisRequest = newRequestVolumeAnalysisData;
                if (newRequestVolumeAnalysisData)
                {
                    VolumeAnalysisRenderersSet.CreateCalculationProgress(false, false);
                }
                else
                {
                    // On turning off, the progress is released if nothing else needs it and the
                    // cached volume info is cleared.
                    VolumeAnalysisRenderersSet.ReleaseCalculationProgressIfNotRequired();
                    if(cashItem is TPOChartCasheItem cash)
                    {
                        cash.ClearVolumeInfoCache();
                    }
                }
            }
        }

        /// <summary>
        /// Updates hoveredProfile and lastTpo from the cursor; any exception is logged and
        /// swallowed so hover handling cannot break painting or ticking.
        /// </summary>
        private void HandleMouseHover()
        {
            try
            {
                if (MainCashItemSeries == null)
                {
                    return;
                }

                // When the mouse is outside, this returns before touching hoveredProfile, so the
                // previous value stays.
                if (!MouseIn)
                {
                    return;
                }

                if (HoverWindowXValue <= 0)
                {
                    return;
                }

                if (MainCashItemSeries.CashItem.historicalData.Count == 0)
                {
                    return;
                }

                if (TPOChartRenderer == null)
                    return;


                // Profile may be null when the cursor is between profiles; hoveredProfile is then
                // cleared but lastTpo keeps its last value.
                var profile = GetHoveredProfile();
                if (profile != null)
                {
                    var nature = profile;
                    lastTpo = nature.TPO;
                }
                hoveredProfile = profile;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Turns custom step mode on if needed and captures the current step as the base for the
        /// next drag computation.
        /// </summary>
        private void SetHeldCustomTickSize()
        {
            if (!TPOChartSettings.UseCustomStep)
            {
                TPOChartSettings.UseCustomStep = true;
            }
            speedChangingHeldCustomTickSize = TPOChartSettings.CustomStep;
        }

        /// <summary>
        /// One step iteration per 10 units of yValue, rounded with Math.Round's default to-even
        /// rule, e.g. 30 gives 3 and 25 gives 2.
        /// </summary>
        private void SetFirstScaleMovingStartTickSize(double yValue)
        {
            int tickSize = GetNewCustomTickSise(speedChangingHeldCustomTickSize, (int)System.Math.Round(yValue / 10));
            if (TPOChartSettings.CustomStep != tickSize)
            {
                // Starts the 4-tick label and the 3-tick deferred sync, then recalculates existing
                // profiles with the new step.
                chartCustomTickSizeChangedFlashFrames = 4;
                customTickSizeChangedFlashFrames = 3;
                TPOChartSettings.CustomStep = tickSize;
                if (MainCashItemSeries != null)
                {
                    if (MainCashItemSeries.CashItem != null)
                    {
                        ((TPOChartCasheItem)MainCashItemSeries.CashItem).RecalculateExistingProfiles();
                    }
                }
                RedrawBuffer();
            }
        }

        /// <summary>
        /// Applies the stepped increment repeatedly, re-reading the step at each new size. From 8
        /// with +3: 9, 10, then 12. From 12 with -3: 10, 8, then 7. The result never goes below 1,
        /// e.g. 2 with -5 ends at 1.
        /// </summary>
        private static int GetNewCustomTickSise(int currentSize, int iterations)
        {
            int newSize = currentSize;
            for (int i = 0; i < System.Math.Abs(iterations); i++)
            {
                newSize += (iterations < 0 ? -1 : 1) * GetTickSizeStep(newSize);
            }

            return System.Math.Max(1, newSize);
        }

        /// <summary>
        /// Steps follow a 1-2-5 pattern per decade from 10 upward, e.g. 150 uses 10 and 750 uses
        /// 50; anything below 10, including zero or negatives, uses 1, and 1,000,000 and above uses
        /// 100,000.
        /// </summary>
        private static int GetTickSizeStep(int number)
        {
            int step = 1;
            if (number >= 10 && number < 20)
            {
                step = 2;
            }
            else if (number >= 20 && number < 100)
            {
                step = 5;
            }
            else if (number >= 100 && number < 200)
            {
                step = 10;
            }
            else if (number >= 200 && number < 500)
            {
                step = 20;
            }
            else if (number >= 500 && number < 1000)
            {
                step = 50;
            }
            else if (number >= 1000 && number < 2000)
            {
                step = 100;
            }
            else if (number >= 2000 && number < 5000)
            {
                step = 200;
            }
            else if (number >= 5000 && number < 10000)
            {
                step = 500;
            }
            else if (number >= 10000 && number < 20000)
            {
                step = 1000;
            }
            else if (number >= 20000 && number < 50000)
            {
                step = 2000;
            }
            else if (number >= 50000 && number < 100000)
            {
                step = 5000;
            }
            else if (number >= 100000 && number < 200000)
            {
                step = 10000;
            }
            else if (number >= 200000 && number < 500000)
            {
                step = 20000;
            }
            else if (number >= 500000 && number < 1000000)
            {
                step = 50000;
            }
            else if (number >= 1000000)
            {
                step = 100000;
            }
            return step;
        }

        /// <summary>
        /// Adds the main window's current min and max Y as manual-visibility items so saved
        /// settings carry the price scale range.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;
                settings.Add(new SettingItemDouble(Core.MinYScaleValue, MainWindow.FminFloatY) { VisibilityMode = VisibilityMode.Manual });
                settings.Add(new SettingItemDouble(Core.MaxYScaleValue, MainWindow.FmaxFloatY) { VisibilityMode = VisibilityMode.Manual });
                return settings;
            }
            set
            {
                // The scale is restored only when both items are present; SetMinMaxScale takes the
                // max value first.
                base.Settings = value;
                SettingItemDouble minItem = value.GetItemByName(Core.MinYScaleValue) as SettingItemDouble;
                if (minItem != null)
                {
                    SettingItemDouble maxItem = value.GetItemByName(Core.MaxYScaleValue) as SettingItemDouble;
                    if (maxItem != null)
                    {
                        MainWindow.SetMinMaxScale((double)maxItem.Value, (double)minItem.Value);
                    }
                }
            }
        }

        protected internal override long GetCurrentHoveredBarRightTime(int cursorPositionX)
        {
            return 0;
        }

        /// <summary>
        /// Finds the displayed profile whose rectangle contains the X (left inclusive, right
        /// exclusive) and returns its key time, or a bar time for split profiles; 0 when nothing
        /// matches.
        /// </summary>
        protected internal override long GetCurrentHoveredTime(int cursorPositionX, bool roundToBar)
        {
            if (TPOChartRenderer == null || TPOChartRenderer.DisplayedProfiles == null)
            {
                return 0;
            }
            foreach (var profileInfo in TPOChartRenderer.DisplayedProfiles)
            {   
                if (cursorPositionX >= profileInfo.Value.Rectangle.Left && cursorPositionX < profileInfo.Value.Rectangle.Right)
                {
                    if (profileInfo.Value.Profile.State == TPOChartItemState.Split || profileInfo.Value.Profile.State == TPOChartItemState.SplitAndStandard)
                    {
                        // A click in the left technical zone maps to the profile's key time rather
                        // than to a bar.
                        var technicalShift = profileInfo.Value.Profile.LeftTechnicalZoneWidth;
                        if (technicalShift > 0)
                        {
                            if (cursorPositionX >= profileInfo.Value.Rectangle.Left && cursorPositionX < profileInfo.Value.Rectangle.Left + technicalShift)
                            {
                                return profileInfo.Key.Ticks;
                            }
                        }

                        // Bar index comes from the offset past the technical zone divided by
                        // XScale, e.g. Left 100, zone 10, XScale 5, LeftIndex 40, X 137 gives 40 +
                        // 5 = 45.
                        var barIndex = profileInfo.Value.Profile.LeftIndex + (int)((cursorPositionX - profileInfo.Value.Rectangle.Left - technicalShift) / MainWindow.XScale);
                        if (barIndex < MainCashItemSeries.CashItem.historicalData.Count)
                        {
                            if (barIndex <= profileInfo.Value.Profile.RightIndex)
                            {
                                return MainCashItemSeries.CashItem.historicalData[barIndex, SeekOriginHistory.Begin].TicksLeft;
                            }
                            else 
                            {
                                // An X inside the rectangle but past the profile's last bar maps
                                // to the profile's key time.
                                return profileInfo.Key.Ticks;
                            }
                        }
                        else
                        {
                            return 0;
                        }
                    }
                    else
                    {
                        return profileInfo.Key.Ticks;
                    }
                }
            }
            return 0;
        }

        /// <summary>
        /// Profile under the cursor as of the last HandleMouseHover; null when none.
        /// </summary>
        private TPOChartItem hoveredProfile;

        /// <summary>
        /// With the mouse inside, returns the profile whose rectangle spans the cursor X; with it
        /// outside, the newest cached profile, or null if there is none.
        /// </summary>
        internal TPOChartItem GetHoveredProfile()
        {
            if (TPOChartRenderer == null || TPOChartRenderer.DisplayedProfiles == null)
            {
                return null;
            }
            if (MouseIn)
            {
                foreach (var profileInfo in TPOChartRenderer.DisplayedProfiles)
                {
                    if (CursorPosition.X >= profileInfo.Value.Rectangle.Left && CursorPosition.X < profileInfo.Value.Rectangle.Right)
                    {
                        return profileInfo.Value.Profile;
                    }
                }
            }
            else
            {
                return ((TPOChartCasheItem)cashItem).Profiles.LastOrDefault();
            }
            return null;
        }

        /// <summary>
        /// Every chart window gets a TPO converter, not only the main one.
        /// </summary>
        protected override void InitializePointsConverterForWindow(ChartWindow window, ChartCashItemSeries cashItemSeries)
        {
            window.PointsConverter = new TPOPointsConverter(window, cashItemSeries, this);
        }

        /// <summary>
        /// Converts between screen X, time and bar index using the renderer's displayed profiles,
        /// treating the first and last entries as the leftmost and rightmost. Each profile occupies
        /// a slot of its rectangle plus the profile margin.
        /// </summary>
        public class TPOPointsConverter : PointsCoverter
        {
            private readonly TPOChart tPOChart;

            public TPOPointsConverter(ChartWindow ww, ISeries series, TPOChart tpoChart)
                : base(ww, series)
            {
                tPOChart = tpoChart;
            }


            /// <summary>
            /// Inside a slot from Left to Right + margin + 1, time is interpolated linearly: Left
            /// 100, Right 139, margin 10 gives slot width 50, so X 125 maps to key time plus half
            /// the profile duration. Outside all profiles it extrapolates from the first or last
            /// slot; with no profiles, or in no slot, it returns 0.
            /// </summary>
            public override double GetDataX(double x)
            {
                if (tPOChart.TPOChartRenderer.DisplayedProfiles == null || tPOChart.TPOChartRenderer.DisplayedProfiles.Count == 0)
                {
                    return 0;
                }

                if (x < tPOChart.TPOChartRenderer.DisplayedProfiles.First().Value.Rectangle.Left)
                {
                    var first = tPOChart.TPOChartRenderer.DisplayedProfiles.First();
                    double shift = (first.Value.Rectangle.Left - x) / 
                        (first.Value.Rectangle.Right + tPOChart.TPOChartSettings.MarginBetweenProfiles + 1 - first.Value.Rectangle.Left) * 
                        (first.Value.Profile.RightTime - first.Value.Profile.LeftTime).Ticks;
                    return tPOChart.TPOChartRenderer.DisplayedProfiles.First().Value.Profile.LeftTime.Ticks - shift;
                }

                // Beyond the last rectangle, time grows past the last profile's RightTime at that
                // profile's own slot rate.
                if (x >= tPOChart.TPOChartRenderer.DisplayedProfiles.Last().Value.Rectangle.Right)
                {
                    var last = tPOChart.TPOChartRenderer.DisplayedProfiles.Last();
                    double shift = (x - last.Value.Rectangle.Right) / 
                        (last.Value.Rectangle.Right + tPOChart.TPOChartSettings.MarginBetweenProfiles + 1 - last.Value.Rectangle.Left) * 
                        (last.Value.Profile.RightTime - last.Value.Profile.LeftTime).Ticks;
                    return tPOChart.TPOChartRenderer.DisplayedProfiles.Last().Value.Profile.RightTime.Ticks + shift;
                }

                foreach (var profileInfo in tPOChart.TPOChartRenderer.DisplayedProfiles)
                {
                    if (x >= profileInfo.Value.Rectangle.Left && x <= profileInfo.Value.Rectangle.Right + tPOChart.TPOChartSettings.MarginBetweenProfiles + 1)
                    {
                        return profileInfo.Key.Ticks + (x - profileInfo.Value.Rectangle.Left) / 
                            (profileInfo.Value.Rectangle.Right + tPOChart.TPOChartSettings.MarginBetweenProfiles + 1 - profileInfo.Value.Rectangle.Left) * 
                            (profileInfo.Value.Profile.RightTime - profileInfo.Value.Profile.LeftTime).Ticks;
                    }
                }

                return 0;
            }

            public override double GetScreenX(int barIndex)
            {
                return base.GetScreenX(barIndex);
            }

            /// <summary>
            /// Inverse mapping: time within [LeftTime, RightTime) gives Left + fraction × (Width +
            /// margin). Width 40, margin 10 and the midpoint time gives Left + 25. Times before the
            /// first or from the last profile's end are extrapolated with that profile's rate.
            /// </summary>
            public override double GetScreenX(double timeX, PointConverterSettings settings = null)
            {
                if (tPOChart.TPOChartRenderer.DisplayedProfiles == null || tPOChart.TPOChartRenderer.DisplayedProfiles.Count == 0)
                {
                    return 0;
                }

                if (timeX < tPOChart.TPOChartRenderer.DisplayedProfiles.First().Value.Profile.LeftTime.Ticks)
                {
                    var first = tPOChart.TPOChartRenderer.DisplayedProfiles.First();
                    double shift = (first.Value.Profile.LeftTime.Ticks - timeX) / 
                        (first.Value.Profile.RightTime.Ticks - first.Value.Profile.LeftTime.Ticks) * 
                        (first.Value.Rectangle.Width + tPOChart.TPOChartSettings.MarginBetweenProfiles);
                    return tPOChart.TPOChartRenderer.DisplayedProfiles.First().Value.Rectangle.Left - shift;
                }

                if (timeX >= tPOChart.TPOChartRenderer.DisplayedProfiles.Last().Value.Profile.RightTime.Ticks)
                {
                    var last = tPOChart.TPOChartRenderer.DisplayedProfiles.Last();
                    double shift = (timeX - last.Value.Profile.RightTime.Ticks) / 
                        (last.Value.Profile.RightTime.Ticks - last.Value.Profile.LeftTime.Ticks) * 
                        (last.Value.Rectangle.Width + tPOChart.TPOChartSettings.MarginBetweenProfiles);
                    return tPOChart.TPOChartRenderer.DisplayedProfiles.Last().Value.Rectangle.Right + shift;
                }

                foreach (var profileInfo in tPOChart.TPOChartRenderer.DisplayedProfiles)
                {
                    if (timeX >= profileInfo.Value.Profile.LeftTime.Ticks && timeX < profileInfo.Value.Profile.RightTime.Ticks)
                    {
                        return profileInfo.Value.Rectangle.Left + 
                            (timeX - profileInfo.Value.Profile.LeftTime.Ticks) / 
                            (profileInfo.Value.Profile.RightTime.Ticks - profileInfo.Value.Profile.LeftTime.Ticks) * 
                            (profileInfo.Value.Rectangle.Width + tPOChart.TPOChartSettings.MarginBetweenProfiles);
                    }
                }

                return 0;
            }

            /// <summary>
            /// X left of the first rectangle clamps to its LeftIndex and X at or past the last
            /// Right clamps to its RightIndex; inside a slot it returns a fractional index
            /// interpolated between LeftIndex and RightIndex.
            /// </summary>
            public override double GetBarIndexByScreenX(double x)
            {
                if (tPOChart.TPOChartRenderer.DisplayedProfiles == null || tPOChart.TPOChartRenderer.DisplayedProfiles.Count == 0)
                {
                    return 0;
                }

                if (x < tPOChart.TPOChartRenderer.DisplayedProfiles.First().Value.Rectangle.Left)
                {
                    return tPOChart.TPOChartRenderer.DisplayedProfiles.First().Value.Profile.LeftIndex;
                }

                if (x >= tPOChart.TPOChartRenderer.DisplayedProfiles.Last().Value.Rectangle.Right)
                {
                    return tPOChart.TPOChartRenderer.DisplayedProfiles.Last().Value.Profile.RightIndex;
                }

                foreach (var profileInfo in tPOChart.TPOChartRenderer.DisplayedProfiles)
                {
                    if (x >= profileInfo.Value.Rectangle.Left && x <= profileInfo.Value.Rectangle.Right + tPOChart.TPOChartSettings.MarginBetweenProfiles + 1)
                    {
                        return profileInfo.Value.Profile.LeftIndex + 
                            (x - profileInfo.Value.Rectangle.Left) / (profileInfo.Value.Rectangle.Right + tPOChart.TPOChartSettings.MarginBetweenProfiles + 1 - profileInfo.Value.Rectangle.Left) * 
                            (profileInfo.Value.Profile.RightIndex - profileInfo.Value.Profile.LeftIndex);
                    }
                }

                return 0;
            }
        }
    }
}
