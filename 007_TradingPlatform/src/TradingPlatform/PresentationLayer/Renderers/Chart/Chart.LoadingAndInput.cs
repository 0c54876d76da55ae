/*
 * Draws the chart's status labels and trading tooltips, loads history into a new series and swaps
 * it into every renderer, manages overlays under licence limits, and routes mouse input. Drawing,
 * context menus and mouse events go first to the items of 낒냱냌 and then fall back to the base
 * chart. LoadInternalCancellableHistory reloads cashItem, then under lock 낒냱냑 calls
 * ReplaceCashItem, reloads overlays and raises the loading events. 낒냱나 holds the current request's
 * progress info, and LoadingNow is true while it is set. ProcessMouseDown saves a start point and
 * scale bounds, ProcessMouseMove drags relative to them, and ProcessMouseUp always resets the drag
 * state.
 */
#region Imports
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Chart.SessionManager;
using TradingPlatform.BusinessLayer.OptionCalculator;
using TradingPlatform.BusinessLayer.CashDataUtils.EsdCshHstDataMaker;
using TradingPlatform.BusinessLayer.MarketData;
using TradingPlatform.BusinessLayer.Native;
using static TradingPlatform.BusinessLayer.Quote;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.PresentationLayer.Plugins;
using Constants = TradingPlatform.PresentationLayer.Plugins.Constants;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.View;
using TradingPlatform.PresentationLayer.Renderers.Chart.BMP.BookmarkRenderers;
using TradingPlatform.PresentationLayer.Renderers.Chart.BMP.BookmarkRenderers.DallaNixRenderers;
using TradingPlatform.PresentationLayer.Renderers.Chart.DOMRenderers;
using TradingPlatform.PresentationLayer.Renderers.Chart.DetachedTradingRenderers;
using TradingPlatform.PresentationLayer.Renderers.Chart.EventTradingRenderers;
using TradingPlatform.PresentationLayer.Renderers.Chart.GridRenderers;
using TradingPlatform.PresentationLayer.Renderers.Chart.GridRenderers.Brush;
using TradingPlatform.PresentationLayer.Renderers.Chart.SessionHighLowsRenderers;
using TradingPlatform.PresentationLayer.Renderers.Chart.SessionSeparatorRenderer;
using TradingPlatform.PresentationLayer.Renderers.Chart.SessionVerticalInfoStat;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;
#endregion

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Chart : ChartBase, ICustomizable, IScrollableChart, ICrosshairable, IMvcView<ModelDataType>, TradingPlatform.BusinessLayer.Chart.IChart
    {
        #region rendering

        /// <summary>
        /// Places a label 10px in from the main window's left and top edges, plus 20px more down,
        /// so y is top + 30. Its width is the measured text width + 10, clipped to the window's
        /// right edge, and its height is 19. Each positionIndex step adds 24px (19 + 5), so index 2
        /// with top 0 gives y = 30 + 48 = 78.
        /// </summary>
        protected virtual System.Drawing.Rectangle GetStatusRect(string text, System.Drawing.Graphics gr, int positionIndex = 0)
        {
            var rect = MainWindow.ClientRectangle;

            Rectangle result = new Rectangle(rect.X + 10, rect.Y + 10, (int)gr.MeasureString(text, InfoWindowRenderer.MainFont).Width + 10, 19);
            result.Y += 20;
            
            // On a narrow window the clipped width can drop to 20 or less, and
            // DrawKeyBoardTradingStatusLabel then draws nothing for that label.
            if (result.Right > rect.Right)
                result.Width -= result.Right - rect.Right;

            result.Y += positionIndex * (result.Height + 5);
            return result;
        }

        /// <summary>
        /// Lays the visible tooltips out left to right on a row 30px above the main window's bottom
        /// edge. Each box is its text width + 10, clipped to the right edge, and the next box
        /// starts width + 5 further right. A tooltip that is hidden after UpdateVisibility takes no
        /// space.
        /// </summary>
        private void DrawTradingTooltips(Graphics gr)
        {
            var rect = MainWindow.ClientRectangle;

            int x = rect.X + 10;
            int y = rect.Bottom - 30;

            foreach (var tradingTooltip in TradingTooltips)
            {
                // The try is inside the loop, so a tooltip that throws is logged and the remaining
                // tooltips are still laid out and drawn.
                try
                {
                    tradingTooltip.UpdateVisibility();
                    if (!tradingTooltip.Visible)
                        continue;

                    Rectangle keyBoardRect = new Rectangle(x, y, (int)gr.MeasureString(tradingTooltip.LocalizedText, InfoWindowRenderer.MainFont).Width + 10, 19);
                    if (keyBoardRect.Right > rect.Right)
                        keyBoardRect.Width -= keyBoardRect.Right - rect.Right;

                    DrawKeyBoardTradingStatusLabel(gr, keyBoardRect, tradingTooltip.LocalizedText, tradingTooltip.BackgroundColor);
                    x += keyBoardRect.Width + 5;
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
        }

        /// <summary>
        /// Labels 20px wide or narrower are skipped entirely. Otherwise it draws a rounded
        /// rectangle with radius 9, filled with the given colour or, when none is given, the
        /// theme's warning colour. The text is then drawn inside it in the theme's secondary back
        /// colour, using sf.
        /// </summary>
        protected void DrawKeyBoardTradingStatusLabel(Graphics gr, Rectangle keyBoardRect, string text, Color? backgroundColor = null)
        {
            if (keyBoardRect.Width > 20)
            {
                System.Drawing.SolidBrush br = new SolidBrush(backgroundColor ?? Application.Instance.Themes.SelectedTheme.WarningColor);

                gr.DrawRoundRectangle(keyBoardRect, 9, string.Empty, br, default(Color), null, false, null, Font);

                gr.DrawString(text, InfoWindowRenderer.MainFont,
                    new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor), keyBoardRect, sf);
            }
        }
        #endregion

        #region CheckAndSetWindow
        /// <summary>
        /// Only acts when StickToEnd is set, and then aligns MainWindow.i1 to the last bar. For
        /// example, 500 bars with barsSpacingIncrement 3 gives 499 + 3 = 502.
        /// </summary>
        private void CheckAndSetStickiness()
        {
            if (MainWindow.StickToEnd)
                MainWindow.i1 = MainCashItemSeries.Count - 1 + this.barsSpacingIncrement;
        }

        #endregion


        /// <summary>
        /// The base drawing runs first, and nothing else is drawn until HasCorrectData is true. The
        /// renderer parameters are computed once and passed to each item of 낒냱냌 in list order.
        /// </summary>
        protected override void OnMainThreadDrawing(Graphics gr)
        {
            try
            {
                base.OnMainThreadDrawing(gr);
                if (!HasCorrectData)
                    return;

                var advancedParamsForRenderer = GetAdvancedParamsForRenderer(gr);

                for (int i = 0; i < 낒냱냌.Count; i++)
                {
                    낒냱냌[i].Draw(gr, HoverWindow, windowsContainer, advancedParamsForRenderer);
                }
            }
            catch
            {
            }
        }
        
        #region AlertsCache

        /// <summary>
        /// Forwards the async timer tick unchanged to 낒냱낹.
        /// </summary>
        public void OnAsyncTimer()
        {
            낒냱낹.OnAsyncTimer();
        }

        #endregion

        #region Properties

        /// <summary>
        /// Only set to true inside Dispose, after overlays, indicators, history and the model
        /// subscription have been released.
        /// </summary>
        public bool GoingToDispose
        {
            get { return 낒냱넅; }
            private set { 낒냱넅 = value; }
        }

        /// <summary>
        /// Runs when ClusterVisibleChanged fires; Dispose removes this handler. It zooms the main
        /// window in only when clusters are visible and bars are 12px wide or narrower. Wider bars,
        /// or clusters that are hidden, leave the zoom unchanged.
        /// </summary>
        private void CorrectBarsWidthForClusterHistogram()
        {
            if (!VolumeAnalysisRenderersSet.ClusterVisible || BarsWidth > 12)
                return;

            MainWindow.ZoomIn(12);
        }

        #endregion

        #region Dispose

        /// <summary>
        /// Releases resources in order. It drops the licence handler, removes overlays (a failure
        /// is logged and disposal continues), disposes history and cancels the 낒냠냯 and 낒냠낿 token
        /// sources. Next it disposes tools, indicators and drawings and unsubscribes the symbol.
        /// Only then does it set the dispose flags, null the references and detach the model and
        /// global event handlers before base.Dispose.
        /// </summary>
        public override void Dispose()
        {
            Core.Instance.Licences.LicenceRulesUpdated -= AllLicenceRule_Updated;
            try
            {
                RemoveAllOverlays();
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
            cashItem?.historicalData?.Dispose();
            낒냠냯?.Cancel();
            낒냠낿?.Cancel();
            ToolsRenderer?.Dispose();
            dataCacheToolsManagers.Dispose();

            RemoveAllIndicators(true);

            (Drawings as IDisposable)?.Dispose();

            // This must run before Model is set to null further down, because it reads
            // Model.Symbol.
            if (Model != null)
                UnsubscribeSymbol(Model.Symbol);

            VolumeAnalysisRenderersSet.ClusterVisibleChanged -= CorrectBarsWidthForClusterHistogram;
            VolumeAnalysisRenderersSet.Dispose();

            // The flags are set after the subscriptions and loads above have been stopped. From
            // here on, references such as MainWindow and windowsContainer are nulled.
            GoingToDispose = true;
            DisablePainting = true;

            if (MainWindow != null)
                MainWindow = null;

            if (SelectionRenderer != null)
            {
                SelectionRenderer.Dispose();
                SelectionRenderer = null;
            }

            ActiveOverlay = null;
            mainPriceRenderer = null;
            windowsContainer = null;

            if (EventTradingRenderer != null)
            {
                EventTradingRenderer.Dispose();
                EventTradingRenderer = null;
            }
            낒냱냌.Clear();

            NewToolStrategy = null;

            // Drawing labels with DrawKeyBoardTradingStatusLabel uses sf, so it must not run after
            // this point. DisablePainting, set above, guards that.
            sf.Dispose();

            if (Model != null)
            {
                // The handler is detached before Model.Dispose, so the model's own teardown does
                // not call back into this chart.
                Model.ModelItemChanged -= ModelItemChanged;
                Model.Dispose();
                Model = null;
            }
            if (Controller != null)
                Controller = null;

            Core.Instance.Indicators.ScriptUpdated -= onIndicatorUpdated;
            ChartCrossHairSynchronizer.Instance.Updated -= onCrosshairUpdated;
            base.Dispose();
        }

        #endregion

        /// <summary>
        /// When data is present, the first item of 낒냱냌 that returns a non-null menu wins, and that
        /// menu is returned with no position set. Otherwise the base menu is used. Without data, or
        /// when the base returns null, a default chart menu tagged ChartContextMenu is built. In
        /// those last two cases the menu is placed at the mouse location.
        /// </summary>
        public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
        {
            NativeContextMenu customContextMenu = null;


            if (HasCorrectData)
            {
                for (int i = 0; i < 낒냱냌.Count; i++)
                {
                    customContextMenu = 낒냱냌[i].GetContextMenu(e, chart);
                    if (customContextMenu != null)
                        return customContextMenu;
                }

                customContextMenu = base.GetContextMenu(e, chart);
            }

            customContextMenu = customContextMenu ?? new NativeContextMenu([]) { Items = GetDefaultChartMenu(), Tag = (Object)UiConstant.ChartContextMenu };
            customContextMenu.Position = e.Location;
            return customContextMenu;
        }

        public override bool HasCorrectData
        {
            // True only when no load is running and the main series exists with at least one bar.
            get { return !LoadingNow && MainCashItemSeries != null && !(MainCashItemSeries.Count < 1); }
        }

        /// <summary>
        /// Picks one of three messages in priority order: no instrument (or a fake one), then
        /// loading in progress, then no data found for the instrument.
        /// </summary>
        protected override void DrawNoData(Graphics gr)
        {
            if (Instrument == null || Instrument.State == BusinessObjectState.Fake)
            {
                // Only this branch also stores the message in NoDataMessage.
                DrawNoData(gr, NoDataMessage = loc._("No instrument selected"), string.Format(loc._("Press {0} or use the right click to select an instrument."), Constants.OpenSymbolList.ToString()));
                return;
            }

            if (LoadingNow)
            {
                // 낒냱나 is appended to the loading text, so its string form appears in the message.
                DrawNoData(gr, loc._("Loading ") + 낒냱나, string.Format(loc._("Retrieving data to get the chart. Press {0} to cancel."), Constants.Escape.ToString()));
                return;
            }

            DrawNoData(gr, string.Format(loc._("No {0} found."), Instrument.Name), string.Format(loc._("Try pressing {0} or switching between different calendar ranges."), Constants.RefreshData.ToString()));
        }

        public override bool CancelAction(CancelReason reason)
        {
            return CommandProcessor.Cancel(reason);
        }

        #region Loading

        /// <summary>
        /// Non-null 낒냱나 means a load is running. It is cleared in the finally block of
        /// LoadInternalCancellableHistory.
        /// </summary>
        public bool LoadingNow => 낒냱나 != null;

        /// <summary>
        /// The potentially slow Reload runs outside the lock. Cancellation is then checked twice:
        /// once before taking 낒냱냑 and again inside it. A request cancelled while waiting for the
        /// lock therefore never replaces the series.
        /// </summary>
        private void LoadInternalCancellableHistory(HistoryRequestParameters requestParameters)
        {
            try
            {
                cashItem.Reload(requestParameters);

                if (requestParameters.CancellationToken.IsCancellationRequested)
                    return;

                lock (낒냱냑)
                {
                    if (requestParameters.CancellationToken.IsCancellationRequested)
                        return;

                    // Swapping the series first means that ToBegin, the overlay reloads and the
                    // auto-fit below all work on the new data.
                    ReplaceCashItem(cashItem, requestParameters.CancellationToken, requestParameters.ForceReload);

                    ToBegin();

                    // Overlay renderers are marked invalid before LoadOverlayHistoricalData
                    // reloads them against the new main series.
                    foreach (ChartOverlay overl in Overlays)
                        overl.MainPriceRenderer.InvalidState = true;

                    LoadOverlayHistoricalData(requestParameters.ForceReload);

                    if (NewToolStrategy != null && NewToolStrategy.CurrentTool != null)
                        NewToolStrategy.Reset(NewToolStrategy.CurrentTool.Type);



                    var w = MainWindow;
                    // The auto-fit runs only for Manual or KeepInView windows. A null window fails
                    // the pattern and skips it.
                    if (w is { ScaleBehavior: ChartWindowScaleBehavior.Manual or ChartWindowScaleBehavior.KeepInView })
                        MainWindow.AutoFit(reset: false);

                    CheckAndSetDisconnectionIndex();

                    dataCacheToolsManagers.OnLoadHistoryFinish();

                    // The buffer is redrawn before the history-loaded callbacks and the
                    // LoadHistoryNewFinished and AllLoadingFinished events, so handlers see the
                    // new series already in place.
                    RedrawBuffer();
                    CallOnHistoryLoaded(requestParameters.ForceReload);
                    낒냱냅?.Invoke(cashItem, requestParameters.ForceReload);

                    낒냱낞?.Invoke();

                    // Power trades are recalculated only when visible, because they depend on the
                    // series that has just been replaced.
                    if (PowerTradesRenderer.Visible)
                    {
                        PowerTradesRenderer.ReCalculate();
                        CallOnPowerTradesVisibilityChanged(PowerTradesSettingsManager.ViewMode != PowerTradesViewMode.None, true);
                    }
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
            finally
            {
                // Clears the loading flag only if it still refers to this request's progress info.
                // If request A is followed by request B, B has set 낒냱나 to its own info, so A
                // finishing leaves the chart loading for B.
                if (낒냱나 == requestParameters.ProgressInfo)
                    낒냱나 = null;
            }

        }

        /// <summary>Factory</summary>
        protected virtual ChartCashItemSeries ChartCashItemSeriesFactory(CashItem newCashItem, Object token, bool forceReload)
        {
            // Builds the series from the model's history range and range mode and the chart's
            // cashItemSeriesSettings. Being virtual, a derived chart can supply its own series
            // type.
            return new ChartCashItemSeries(this, newCashItem, Model.HistoryFrom,
                Model.HistoryTo,
                cashItemSeriesSettings, Model.RangeMode);
        }

        /// <summary>Replace cashItem utilisé par le mainPriceRenderer.Series.</summary>
        public void ReplaceCashItem(CashItem newCashItem, CancellationToken token, bool forceReload)
        {
            // Without a model nothing is replaced, and the old series stays in use.
            if (Model == null)
                return;

            // The old series is captured before it is overwritten, so it can be disposed only
            // after every consumer below points at the new one.
            var oldSeries = mainPriceRenderer?.Series as ChartCashItemSeries;
            var newSeries = ChartCashItemSeriesFactory(newCashItem, token, forceReload);

            mainPriceRenderer.Series = newSeries;
            volumeBarsRenderer.EvnorixChartSeries = newSeries;
            // Subscribers of OnReplaceCacheItemSeries receive the new series here, after the main
            // and volume renderers but before the scroller, time scale, windows and indicators.
            낒냱넍?.Invoke(newSeries);

            windowsContainer.scrollerRenderer.Series = newSeries;
            windowsContainer.timeScaleRenderer.Series = newSeries;
            // Each window needs a fresh points converter, because screen-to-data conversion is
            // bound to the series instance.
            foreach (var window in windowsContainer.Windows)
                InitializePointsConverterForWindow(window, newSeries);

            foreach (var indicatorRenderer in IndicatorRenderers)
                indicatorRenderer.Series = newSeries;

            // Disposing last keeps the old series valid for any consumer that had not yet been
            // switched.
            oldSeries?.Dispose();

            RedrawBuffer();
        }

        /// <summary>
        /// Binds a new CashItemPointsCoverter to the window and series; derived charts can override
        /// the converter type.
        /// </summary>
        protected virtual void InitializePointsConverterForWindow(ChartWindow window, ChartCashItemSeries cashItemSeries) => window.PointsConverter = new CashItemPointsCoverter(window, cashItemSeries);

        public event Action<ChartCashItemSeries> OnReplaceCacheItemSeries
        {
            add { 낒냱넍 += value; }
            remove { 낒냱넍 -= value; }
        }

        public event Action<CashItem, bool> LoadHistoryNewFinished
        {
            add { 낒냱냅 += value; }
            remove { 낒냱냅 -= value; }
        }

        public event Action AllLoadingFinished
        {
            add { 낒냱낞 += value; }
            remove { 낒냱낞 -= value; }
        }

        public List<ChartOverlay> Overlays
        {
            get { return 낒냱낮; }
        }

        /// <summary>
        /// The setter also updates FocusedOverlay, but only when an overlay is currently focused.
        /// Setting null while focused therefore clears the focus too.
        /// </summary>
        public ChartOverlay ActiveOverlay
        {
            get { return 낒냠낒; }
            set
            {
                낒냠낒 = value;
                if (FocusedOverlay != null)
                    FocusedOverlay = value;
            }
        }

        /// <summary>
        /// The detached count is taken before the new overlay is added. With a limit of 1 and one
        /// non-active overlay already present, the count is 1, so the new one is not allowed. A
        /// rejected new overlay returns null. A restored overlay is still added, but with Allowed
        /// false.
        /// </summary>
        public ChartOverlay AddOverlaySymbol(ChartOverlay overlay, bool callUpdateOverlays, bool isRestored = false)
        {
            int overlayMaxLimit = GetOverlaysLimit();
            int detachedOverlaysCount = GetDetachedOverlaysCount();

            overlay.Allowed = detachedOverlaysCount < overlayMaxLimit;

            if (!overlay.Allowed)
            {
                string info = $"The current symbol & chart only support up to {overlayMaxLimit} overlays, but there're more overlays exist. You can check the Detach status on the Symbol code(Right Click on Symbol & Advanced Mode under the Symbol) or you can remove the addition Overlays";
                Core.Instance.Licences.OnLicenceCheckError(info, string.Empty);

                if (!isRestored)
                    return null;
            }

            // Exceptions from adding or laying out are logged, and the overlay is still returned
            // to the caller.
            try
            {
                overlayStorageRenderer.OverlaysWindows.Add(overlay.Window);
                Overlays.Add(overlay);

                CorrectPlateRenderers();

                LayoutWindowsContainers();

                // With callUpdateOverlays, every overlay is reloaded, not just the new one,
                // because LoadOverlayHistoricalData walks the whole list.
                if (callUpdateOverlays)
                    LoadOverlayHistoricalData(false);

                bg.IsDirty = true;
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e, UiConstant.CannotLoadOverlayTryAgainLater, level: LoggingLevel.Error);
            }
            return overlay;
        }

        /// <summary>
        /// Clears ActiveOverlay if it is this overlay, then disposes the overlay's history, removes
        /// its window and list entry and disposes it. Finally UpdateDetachedOverlays re-evaluates
        /// Allowed for the remaining overlays.
        /// </summary>
        public void RemoveOverlay(ChartOverlay over)
        {
            if (ActiveOverlay == over)
                ActiveOverlay = null;

            var cashItemSeries = over?.MainPriceRenderer?.Series as ChartCashItemSeries;
            if(cashItemSeries != null && cashItemSeries.CashItem != null)
                cashItemSeries.CashItem.historicalData.Dispose();

            overlayStorageRenderer.OverlaysWindows.Remove(over.Window);
            Overlays.Remove(over);

            CorrectPlateRenderers();
            over.Dispose();

            UpdateDetachedOverlays();

            bg.IsDirty = true;
        }

        public void RemoveAllOverlays()
        {
            // Works on a copy because RemoveOverlay removes entries from Overlays while the loop
            // runs.
            var tempOverlays = new List<ChartOverlay>();
            tempOverlays.AddRange(Overlays);
            foreach (ChartOverlay overlay in tempOverlays)
            {
                RemoveOverlay(overlay);
            }
        }

        /// <summary>
        /// Cancels any previous overlay load and starts a new token. Overlays reload in list order,
        /// and the loop stops early once the token is cancelled, either by a newer call or by
        /// Dispose.
        /// </summary>
        private void LoadOverlayHistoricalData(bool reset = false)
        {
            낒냠낿?.Cancel();

            낒냠낿 = new CancellationTokenSource();
            CancellationToken token = 낒냠낿.Token;
            foreach (ChartOverlay overlay in Overlays)
            {
                if (token.IsCancellationRequested)
                    return;

                overlay.Reload(reset, token);
            }
        }

        /// <summary>
        /// Any one of the five licence rules gives no limit (int.MaxValue). Otherwise a symbol
        /// allowed by AdvancedChart or Builder also gives no limit. Everything else is limited to 1
        /// overlay.
        /// </summary>
        private int GetOverlaysLimit()
        {
            var licenceRuleItem = Core.Instance.Licences.GetLicenceRuleItem(LicenceRulesConstants.Builder) ??
                                  Core.Instance.Licences.GetLicenceRuleItem(LicenceRulesConstants.Basic) ??
                                  Core.Instance.Licences.GetLicenceRuleItem(LicenceRulesConstants.Mobile) ??
                                  Core.Instance.Licences.GetLicenceRuleItem(LicenceRulesConstants.Multidevice) ??
                                  Core.Instance.Licences.GetLicenceRuleItem(LicenceRulesConstants.AdvancedChart);

            if (licenceRuleItem != null)
                return int.MaxValue;

            bool isPaidInstrument =
                Core.Instance.RulesManager.IsAllowedBySymbol(Model?.Symbol, LicenceRulesConstants.AdvancedChart) ||
                Core.Instance.RulesManager.IsAllowedBySymbol(Model?.Symbol, LicenceRulesConstants.Builder);

            if (isPaidInstrument)
                return int.MaxValue;

            return 1;
        }

        private int GetDetachedOverlaysCount()
        {
            // An overlay counts as detached when it is not the chart's active overlay, whether or not
            // it is allowed.
            return Overlays.Count(x => x != ActiveOverlay);
        }

        private void UpdateDetachedOverlays()
        {
            int overlayMaxLimit = GetOverlaysLimit();
            int detachedOverlaysCount = GetDetachedOverlaysCount();

            // Example with limit 1: when 0 overlays are detached, up to 1 disallowed one is
            // re-enabled. When 3 are detached, 3 - 1 = 2 allowed ones are disabled, taken from the
            // end of the list, so the latest additions lose permission first. When the count
            // equals the limit, the else branch takes 0 and nothing changes.
            if (detachedOverlaysCount < overlayMaxLimit)
            {
                // We try to enable detached overlays
                IEnumerable<ChartOverlay> detachedOverlaysToReactivate = Overlays
                    .Where(x => x != ActiveOverlay && x is { Allowed: false })
                    .Take(overlayMaxLimit - detachedOverlaysCount);

                foreach (ChartOverlay overlay in detachedOverlaysToReactivate)
                {
                    overlay.Allowed = true;
                }
            }
            else
            {
                // We need to disable some overlays
                IEnumerable<ChartOverlay> detachedOverlaysToDisable = Overlays
                    .Where(x => x != ActiveOverlay && x is { Allowed: true })
                    .Reverse()
                    .Take(detachedOverlaysCount - overlayMaxLimit);

                foreach (ChartOverlay overlay in detachedOverlaysToDisable)
                {
                    overlay.Allowed = false;
                }
            }
        }

        #endregion

        #region Mouse
        /// <summary>
        /// While in the Moving state, the drag runs only when no load is running and the scroller
        /// is missing or enabled. In that state the method returns before the renderers or the
        /// crosshair update are reached. Outside a drag, each item of 낒냱냌 gets the move, the base
        /// runs while result is still false, and the crosshair is then published.
        /// </summary>
        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            bool result = false;
            lastMouseMoveArgs = e;

            if (MouseState == ChartMouseState.Moving)
            {
                if (!LoadingNow && (windowsContainer.scrollerRenderer == null || windowsContainer.scrollerRenderer.Enabled))
                {
                    // The pixel offset from the press point is divided by pixels per unit (client
                    // width / im). Example: width 1000 and im 100 give 10px per unit, so a 35px
                    // drag right is 3.5. With lastMouseDownI1 200, 196.5 rounds to 196 under
                    // Math.Round's default to-even rule.
                    double num1 = (e.Location.X - 낒냠냎.X) / (double)(MainWindow.ClientRectangle.Width / MainWindow.im);
                    CheckAndSeti1((int)System.Math.Round(lastMouseDownI1 - num1));

                    var win = FocusedOverlay != null ? FocusedOverlay.Window : HoverWindow;
                    if (win is { ScaleBehavior: ChartWindowScaleBehavior.Manual or ChartWindowScaleBehavior.KeepInView })
                    {
                        // The vertical drag applies only if the press point 낒냠냎 was in the same
                        // window, or when a focused overlay's window is used for both.
                        if ((FocusedOverlay != null ? FocusedOverlay.Window : GetWindowByPoint(낒냠냎)) == win)
                        {
                            int deltaVertical = e.Location.Y - 낒냠냎.Y;
                            // Pixels are converted to data units through height / (max - min).
                            // Example: height 400 and range 20 give 20px per unit, so 40px down
                            // adds 2. The 2 is added to both bounds saved at mouse down, so the
                            // drag never accumulates across moves.
                            double deltaVerticalData = deltaVertical / ((double)win.ClientRectangle.Height / (win.FmaxFloatY - win.FminFloatY));
                            win.SetMinMaxScale(낒냠낰 + deltaVerticalData, 낒냠낣 + deltaVerticalData, cashItemSeriesSettings.DataType == ChartCashItemSeriesDataType.Log ? cashItemSeriesSettings.logDataConverter : null);
                        }
                    }
                    UpdateCursor(e);
                    base.ProcessChartDragging(e);
                    result = true;

                    e.NeedRedraw = true;
                }
                return result;
            }

            if (!result)
            {
                foreach (var renderer in 낒냱냌)
                {
                    result = renderer.ProcessMouseMove(e);
                }
            }

            if (!result)
                result = base.ProcessMouseMove(e);

            CrosshairChanged();

            return result;
        }

        /// <summary>
        /// Publishes the symbol, the hovered time (not rounded to a bar) and the main-window price,
        /// but only when data is present and the mouse is inside the chart.
        /// </summary>
        internal void CrosshairChanged()
        {
            if (!HasCorrectData)
                return;

            if (MouseIn)
                ChartCrossHairSynchronizer.Instance.Update(Model.Symbol, GetCurrentHoveredTime(CursorPosition.X, false), GetCurrentHoveredPrice(MainWindow), this);

        }

        /// <summary>
        /// Converts the cursor's screen Y to data Y. For Relative and Log series it then reverts
        /// that value to a price through the matching converter. Null settings use the enum's
        /// default value, and any data type not listed returns 0.0.
        /// </summary>
        protected internal double GetCurrentHoveredPrice(ChartWindow window)
        {
            double price = 0.0;
            switch (cashItemSeriesSettings?.DataType ?? default(ChartCashItemSeriesDataType))
            {
                case ChartCashItemSeriesDataType.Absolute:
                    price = window.PointsConverter.GetDataY(CursorPosition.Y);
                    break;
                case ChartCashItemSeriesDataType.Relative:
                    price = cashItemSeriesSettings.relativeDataConverter.Revert(window.PointsConverter.GetDataY(CursorPosition.Y));
                    break;
                case ChartCashItemSeriesDataType.Log:
                    price = cashItemSeriesSettings.logDataConverter.Revert(window.PointsConverter.GetDataY(CursorPosition.Y));
                    break;
            }
            return price;
        }

        /// <summary>
        /// With roundToBar, it finds the bar index at X and returns that bar's left time. Otherwise
        /// it returns the raw data X at the cursor, cast to long.
        /// </summary>
        protected internal virtual long GetCurrentHoveredTime(int cursorPositionX, bool roundToBar)
        {
            if (roundToBar)
            {
                var i = MainWindow.PointsConverter.GetBarIndexByScreenX(cursorPositionX);
                long leftTime = 0;
                long rightTime = 0;

                MainCashItemSeries.GetTime((int)i, ref leftTime, ref rightTime);                
                return leftTime;
            }

            return (long)MainWindow.PointsConverter.GetDataX(cursorPositionX);
        }

        /// <summary>
        /// Uses the same bar lookup as GetCurrentHoveredTime, but returns the bar's right edge
        /// time.
        /// </summary>
        protected internal virtual long GetCurrentHoveredBarRightTime(int cursorPositionX)
        {
            var i = MainWindow.PointsConverter.GetBarIndexByScreenX(cursorPositionX);
            return MainCashItemSeries.GetBarRightTime((int)i);
        }

        public bool MouseRightButtonPressed
        {
            get { return 낒냠낭; }
            set { 낒냠낭 = value; }
        }

        public bool MouseMiddleButtonPressed
        {
            get { return 낒냠넌; }
            set { 낒냠넌 = value; }
        }

        public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            // The press point is stored first, because ProcessMouseMove measures both drag offsets
            // from it.
            낒냠냎 = e.Location;

            if (e.Button == NativeMouseButtons.Right)
                MouseRightButtonPressed = true;
            else if (e.Button == NativeMouseButtons.Middle)
                MouseMiddleButtonPressed = true;

            bool result = false;

            // The first item of 낒냱냌 that handles the press stops the loop, and the base chart runs
            // only if none did.
            foreach (var renderer in 낒냱냌)
            {
                result = renderer.ProcessMouseDown(e);

                if (result)
                    break;
            }

            if (!result)
                result = base.ProcessMouseDown(e);


            bool needMouseCapture = e.NeedMouseCapture;
            if (!result)
            {
                var win = this.FocusedOverlay?.Window ?? e.Window as ChartWindow ?? MainWindow; //deltaVertical determines the adjustment when sticky, when dragging an overlay, sticky is triggered on it, but the mouse can be in another window
                bool isAvailableAreaSelected = false;

                //We only check if the window is selected to prevent issues with the area beyond the symbol name, EMA line, etc., which are part of the upper grid

                if (e.Button == NativeMouseButtons.Left && mainPriceRenderer != null && mainPriceRenderer.Series != null)
                {
                    if (win.ClientRectangle.Contains(e.Location))
                        isAvailableAreaSelected = true;


                    // Time Statistic can be considered as another Window that only operates on the X-axis, so it doesn't need to be focused, because it's a full height rectangle
                    if (!isAvailableAreaSelected && VolumeAnalysisRenderersSet.TimeStatisticRenderer.Visible)
                    {
                        if (VolumeAnalysisRenderersSet.TimeStatisticRenderer.Rectangle.Contains(e.Location))
                            isAvailableAreaSelected = true;
                    }
                }

                if (isAvailableAreaSelected)
                {
                    // These baselines let ProcessMouseMove compute each step from the press state:
                    // the horizontal index and the window's vertical bounds at press time.
                    lastMouseDownI1 = MainWindow.i1;
                    낒냠낰 = win.FmaxFloatY;
                    낒냠낣 = win.FminFloatY;
                    MouseState = ChartMouseState.Moving;
                    result = true;
                    needMouseCapture = true;
                }
            }

            // The mouse is captured either when a drag starts here or when a handler set
            // NeedMouseCapture.
            if (needMouseCapture)
                NativeControl.CaptureMouse();

            return result;
        }

        /// <summary>
        /// The first item of 낒냱냌 that handles the click wins, and the base runs only when none did.
        /// </summary>
        public override bool ProcessMouseClick(ChartMouseNativeEventArgs e)
        {
            bool result = false;
            foreach (var renderer in 낒냱냌)
            {
                result = renderer.ProcessMouseClick(e);

                if (result)
                    break;
            }

            if (!result)
                result = base.ProcessMouseClick(e);

            return result;
        }

        /// <summary>
        /// Every item of 낒냱냌 receives the release. Afterwards the button flags, the Moving state
        /// and the mouse capture are always reset, whoever handled it, so a drag started in
        /// ProcessMouseDown always ends here.
        /// </summary>
        public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
        {
            bool result = false;

            foreach (var renderer in 낒냱냌)
            {
                result = renderer.ProcessMouseUp(e);
            }

            if (!result)
                result = base.ProcessMouseUp(e);

            MouseRightButtonPressed = false;
            MouseMiddleButtonPressed = false;
            MouseState = ChartMouseState.None;
            bg.IsDirty = true;

            NativeControl.ReleaseMouseCapture();

            return result;
        }

        /// <summary>
        /// Clears the last move arguments, forwards the leave to every item and resets the shared
        /// ChartCrossHairSynchronizer.
        /// </summary>
        public override void ProcessMouseLeave(NativeMouseEventArgs e)
        {
            base.ProcessMouseLeave(e);
            lastMouseMoveArgs = null;

            foreach (var renderer in 낒냱냌)
            {
                renderer.ProcessMouseLeave(e);
            }

            ChartCrossHairSynchronizer.Instance.Reset();
        }

        /// <summary>
        /// The base handles the enter first, then every item of 낒냱냌 receives it. No handled result
        /// is returned.
        /// </summary>
        public override void ProcessMouseEnter(NativeMouseEventArgs e)
        {
            base.ProcessMouseEnter(e);

            foreach (var renderer in 낒냱냌)
            {
                renderer.ProcessMouseEnter(e);
            }
        }
        #endregion
    }
}
