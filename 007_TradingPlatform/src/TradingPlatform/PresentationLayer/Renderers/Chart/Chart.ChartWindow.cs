/*
 * Part of the chart control that handles wheel input on the price axis, market-data subscriptions,
 * history reloads, and fan-out of model changes, cursors and tooltips to renderers. Wheel events
 * are mapped, through the configured action for each modifier combination, to a price zoom, a
 * price scroll or a zoom of the price scale under the pointer. When the model reports a new symbol
 * or account, the old symbol is unsubscribed, the new one is subscribed, and the value is pushed
 * to every renderer that accepts it. RefreshChart runs a cancellable history load on a background
 * task and re-arms tools and end-of-bar rendering once progress reaches 100. Cursor and tooltip
 * lookups ask the renderers in 낒냱냌 in order, and the first one that answers wins.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Concurrent;
    using System.Drawing;
    using System.Linq;
    using System.Threading;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.BusinessLayer.Native;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.View;
    using TradingPlatform.BusinessLayer.Chart.RecoveryData;
    using System.Threading.Tasks;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;
    using TradingPlatform.PresentationLayer.Plugins.Services;

    public partial class Chart : ChartBase, ICustomizable, IScrollableChart, ICrosshairable, IMvcView<ModelDataType>, BusinessLayer.Chart.IChart
    {
        /// <summary>
        /// Precedence is price zoom first, then price scroll, then a zoom over a window's price
        /// scale, and otherwise the base handler. Each wheel action applies only when the modifiers
        /// held are exactly the matching combination, so Ctrl+Alt never matches the Ctrl setting.
        /// </summary>
        public override bool ProcessMouseWheel(NativeMouseEventArgs e)
        {
            if ((Utils.ChartMouseWheelAction == ChartMouseWheelAction.PriceZoom && ModifierKeys.ModifierKeys == NativeModifierKeys.None) ||
                (Utils.ChartMouseWheelActionCTRL == ChartMouseWheelAction.PriceZoom && ModifierKeys.ModifierKeys == NativeModifierKeys.Control) ||
                (Utils.ChartMouseWheelActionShift == ChartMouseWheelAction.PriceZoom && ModifierKeys.ModifierKeys == NativeModifierKeys.Shift) ||
                (Utils.ChartMouseWheelActionShiftCtrl == ChartMouseWheelAction.PriceZoom && ModifierKeys.ModifierKeys == (NativeModifierKeys.Control | NativeModifierKeys.Shift)))
            {
                // Zooming forces the main window into manual scaling, so automatic scaling does
                // not undo the zoom on the next update.
                if (MainWindow.ScaleBehavior != ChartWindowScaleBehavior.Manual)
                {
                    MainWindow.ScaleBehavior = ChartWindowScaleBehavior.Manual;
                }

                // The zoom is applied to the main window, whatever window the pointer is over.
                ScaleWindowByMouseWheel(MainWindow, e.Delta);
                return true;
            }
            else if ((Utils.ChartMouseWheelAction == ChartMouseWheelAction.PriceScroll && ModifierKeys.ModifierKeys == NativeModifierKeys.None) ||
                     (Utils.ChartMouseWheelActionCTRL == ChartMouseWheelAction.PriceScroll && ModifierKeys.ModifierKeys == NativeModifierKeys.Control) ||
                     (Utils.ChartMouseWheelActionShift == ChartMouseWheelAction.PriceScroll && ModifierKeys.ModifierKeys == NativeModifierKeys.Shift) ||
                     (Utils.ChartMouseWheelActionShiftCtrl == ChartMouseWheelAction.PriceScroll && ModifierKeys.ModifierKeys == (NativeModifierKeys.Control | NativeModifierKeys.Shift)))
            {
                // Scrolling targets the window under the pointer, not the main window.
                var activeWindow = HoverWindow;

                // Other scale behaviors leave the range unchanged, but the event is still consumed
                // by the return below.
                if (activeWindow != null && (activeWindow.ScaleBehavior == ChartWindowScaleBehavior.Manual || activeWindow.ScaleBehavior == ChartWindowScaleBehavior.KeepInView))
                {
                    // Only one branch below can match, because it is the same modifier test that
                    // selected this path.
                    double percent = 0;

                    if (Utils.ChartMouseWheelAction == ChartMouseWheelAction.PriceScroll && ModifierKeys.ModifierKeys == NativeModifierKeys.None)
                    {
                        percent = Utils.ChartMouseWheelActionPriceScrollPercent;
                    }
                    else if (Utils.ChartMouseWheelActionCTRL == ChartMouseWheelAction.PriceScroll && ModifierKeys.ModifierKeys == NativeModifierKeys.Control)
                    {
                        percent = Utils.ChartMouseWheelActionCTRLPriceScrollPercent;
                    }
                    else if (Utils.ChartMouseWheelActionShift == ChartMouseWheelAction.PriceScroll && ModifierKeys.ModifierKeys == NativeModifierKeys.Shift)
                    {
                        percent = Utils.ChartMouseWheelActionShiftPriceScrollPercent;
                    }
                    else if (Utils.ChartMouseWheelActionShiftCtrl == ChartMouseWheelAction.PriceScroll && ModifierKeys.ModifierKeys == (NativeModifierKeys.Control | NativeModifierKeys.Shift))
                    {
                        percent = Utils.ChartMouseWheelActionShiftCtrlPriceScrollPercent;
                    }

                    // The shift is a percentage of the visible range. For example, with a range of
                    // 100..200 and percent 10, diff is 10, so a forward wheel gives 110..210.
                    double diff = (activeWindow.FmaxFloatY - activeWindow.FminFloatY) / 100d * percent;

                    // A zero delta is treated as forward here, whereas the zoom method treats zero
                    // as backward.
                    if (e.Delta < 0)
                    {
                        diff *= -1d;
                    }

                    // Both bounds move by the same amount, so the range width is kept. The log
                    // converter is passed only when the series uses a log scale.
                    activeWindow.SetMinMaxScale(activeWindow.FmaxFloatY + diff, activeWindow.FminFloatY + diff, this.cashItemSeriesSettings.DataType == ChartCashItemSeriesDataType.Log ? this.cashItemSeriesSettings.logDataConverter : null);
                }
                return true;
            }

            // Zooming by the price scale is skipped when quadratic scaling or a locked aspect
            // ratio is on, so those modes fall through to the base handler.
            foreach (ChartWindow window in this.Windows)
            {
                if (window.PriceScaleRenderer.Rectangle.Contains(e.Location) && !this.UseQuadraticScaling && !this.LockAspectRatio)
                {
                    // Keep-in-view is kept as it is, and any other automatic behavior becomes
                    // manual so the zoom persists.
                    if (window.ScaleBehavior != ChartWindowScaleBehavior.Manual && window.ScaleBehavior != ChartWindowScaleBehavior.KeepInView)
                    {
                        window.ScaleBehavior = ChartWindowScaleBehavior.Manual;
                    }

                    this.ScaleWindowByMouseWheel(window, e.Delta);
                    return true;
                }
            }

            return base.ProcessMouseWheel(e);

        }

        protected virtual void ScaleWindowByMouseWheel(ChartWindow window, double delta)
        {
            // The integer term is -1 for a forward wheel and +1 otherwise, which makes the step a
            // tenth of the range. For example, with 100..200 a forward wheel gives diff -10 and a
            // zoom-in to 110..190, and a backward wheel gives 90..210. A delta of zero counts as
            // backward.
            var diff = (window.FmaxFloatY - window.FminFloatY) / 10d * (-1 * (delta > 0 ? 120 : -120) / 120);
            window.SetMinMaxScale(window.FmaxFloatY + diff, window.FminFloatY - diff);
            // The grid panel is refreshed after the range changes, so the grid follows the new
            // scale.
            this.UpdateGridPanel();
        }

        /// <summary>
        /// The setter is private, so only this class changes the mouse state stored in 낒냠냶.
        /// </summary>
        public ChartMouseState MouseState
        {
            get { return 낒냠냶; }
            private set { 낒냠냶 = value; }
        }

        /// <summary>
        /// Serves as the single handler for quote, last, mark and day-bar events. The buffer is
        /// redrawn first, then the quote goes to 낒냱낹 when it is set.
        /// </summary>
        public void NewQuote(BusinessLayer.Symbol instrument, MessageQuote quote)
        {
            this.RedrawBuffer();
            this.낒냱낹?.ProcessQuote(instrument, quote);
        }

        private void SubscribeSymbol(BusinessLayer.Symbol symbol)
        {
            if (symbol == null) return;

            // All four market-data events share one handler, so UnsubscribeSymbol must remove the
            // same four events to detach fully.
            symbol.NewQuote += this.NewQuote;
            symbol. NewLast += this.NewQuote;
            symbol.  NewMark += this.NewQuote;
            symbol.  NewDayBar += this.NewQuote;
        }

        private void UnsubscribeSymbol(BusinessLayer.Symbol symbol)
        {
            if (symbol == null) return;

            symbol.NewQuote -= this.NewQuote;
            symbol. NewLast -= this.NewQuote;
            symbol.  NewMark -= this.NewQuote;
            symbol.  NewDayBar -= this.NewQuote;
        }

        /// <summary>
        /// Redraws the buffer and then forwards the timer tick to each optional renderer that
        /// exists.
        /// </summary>
        public virtual void TickAsync()
        {
            this.RedrawBuffer();
            this.ToolsRenderer?.TickAsync();
            this.VolumeAnalysisRenderersSet?.OnTickAsync();
            this.EndofBarRenderer?.OnTickAsync();
            this.volumeBarsRenderer?.CalculateVmaPoint();
        }

        public virtual void RefreshChart(bool reload=false)
        {
            // Any load still running is cancelled before the new token is made, even when there is
            // no instrument and the method returns early.
            if (낒냠냯 != null)
            {
                낒냠냯.Cancel();
                낒냠냯.Dispose();
            }
            낒냠냯 = new CancellationTokenSource();
            var cancellationToken = 낒냠냯.Token;
            
            // With no instrument the method stops here, after the earlier load has been cancelled
            // and before any history is requested.
            if (this.Instrument == null)
                return;

            (this.mainPriceRenderer?.Series as ChartCashItemSeries)?.DisableCashItemEvents();

            // The request is built from the model and carries the force-reload flag and the new
            // token, so cancelling 낒냠냯 stops this load.
            var qrp = this.Model.CreateHistoryRequestParameters();

            qrp.ForceReload = reload;
            qrp.CancellationToken = cancellationToken;

            // The progress object is kept so that the task below can wait until it reports
            // completion.
            낒냱나 = qrp.ProgressInfo as PercentageProgress;

            Task.Factory.StartNew(() =>
            {
                // The chart's own loader reloads the history and applies it on this background
                // thread.
                LoadInternalCancellableHistory(qrp);

                // The task polls every 50 ms until the progress reaches 100 or the token is
                // cancelled. If the request has no percentage progress, there is no wait.
                while(낒냱나 != null && 낒냱나.Percentage<100 && !cancellationToken.IsCancellationRequested)
                {
                    Task.Delay(50).Wait();
                }

                // A superseded or cancelled load does not run the follow-up work.
                if (cancellationToken.IsCancellationRequested)
                    return;
                
                // The renderer updates are posted through the services rather than run on this
                // background thread.
                Utils.Services.PostWithPostToActiveWindow(() =>
                {
                    this.ToolsRenderer?.OnDataReload();
                    this.ToolsRenderer?.ForceRecalculate();
                    this.ToolsRenderer?.ResetTimer();

                    this.EndofBarRenderer?.OnDataReload();
                    this.EndofBarRenderer?.SetDirty();

                    (this.mainPriceRenderer?.Series as ChartCashItemSeries)?.EnableCashItemEvents();
                });


            }, cancellationToken);
        }

        public virtual void OnRefreshChartCommand(bool reload = false)
        {
            this.RefreshChart(reload);
        }

        /// <summary>
        /// The event has custom accessors over the delegate field 낒냠냬, which
        /// NotifyRefreshIsRequired raises.
        /// </summary>
        public event Action RefreshIsRequired
        {
            add => 낒냠냬 += value;
            remove => 낒냠냬 -= value;
        }

        /// <summary>
        /// Does nothing when no handler is attached.
        /// </summary>
        internal void NotifyRefreshIsRequired()
        {
            낒냠냬?.Invoke();
        }
        
        /// <summary>
        /// Flips the visibility of every crosshair renderer in 낒냱냌, so a second call restores the
        /// first state.
        /// </summary>
        public void TrackCursorInvert()
        {
            foreach (ChartBaseRenderer renderer in this.낒냱냌)
            {
                if (renderer is ChartCrossHairRenderer)
                    (renderer as ChartCrossHairRenderer).Visible = !(renderer as ChartCrossHairRenderer).Visible;
            }
        }

        public void ModelItemChanged(IMvcModelItem<ModelDataType> item)
        {
            switch (item.ItemType)
            {
                case ModelDataType.Symbol:
                    // Unsubscribing before subscribing keeps exactly one subscription, even when
                    // the symbol has not changed.
                    this.UnsubscribeSymbol(this.Model.PrevSymbol);
                    this.SubscribeSymbol(this.Model.Symbol);

                    //if symbol changed - unlock aspectratio
                    if (Model.PrevSymbol != Model.Symbol && Model.PrevSymbol != null)
                        ResetLockAspectRatio();

                    if (this.windowsContainer != null)
                    {
                        // The symbol is pushed to the container's renderers, to each window's
                        // renderers, and to 낒냱냌.
                        foreach (ChartBaseRenderer renderer in this.windowsContainer.Renderers)
                        {
                            if (renderer is ICurrentSymbol)
                                (renderer as ICurrentSymbol).CurrentSymbol = this.Model.Symbol;
                        }

                        for (int i = 0; i < this.windowsContainer.Windows.Count; i++)
                        {
                            foreach (ChartBaseRenderer renderer in this.windowsContainer.Windows[i].GetAllRenderers)
                            {

                                if (renderer is ICurrentSymbol)
                                    (renderer as ICurrentSymbol).CurrentSymbol = this.Model.Symbol;
                            }
                        }

                        foreach (ChartBaseRenderer renderer in this.낒냱냌)
                        {
                            if (renderer is ICurrentSymbol)
                                (renderer as ICurrentSymbol).CurrentSymbol = this.Model.Symbol;
                        }

                        this.VolumeAnalysisRenderersSet.LeftProfileRenderer?.SynchronizeDateTimeProvider();
                        this.VolumeAnalysisRenderersSet.RightProfileRenderer?.SynchronizeDateTimeProvider();
                    }

                    // Tool caches get the new symbol even when there is no windows container.
                    if (this.ToolsRenderer != null)
                        foreach (var tool in this.ToolsRenderer.AllTools)
                            tool.dataCacheTool.Symbol = this.Model.Symbol;

                    break;
                case ModelDataType.Account:
                    // Listeners in 낒냱냏 are told first, with this.Account in the event args, and
                    // then the model account is pushed to the window renderers and to 낒냱냌.
                    this.낒냱냏?.InvokeSafely(this, new ChartEventArgs {Account = this.Account});
                    if (this.windowsContainer != null)
                    {
                        for (int i = 0; i < this.windowsContainer.Windows.Count; i++)
                        {
                            foreach (ChartBaseRenderer renderer in this.windowsContainer.Windows[i].GetAllRenderers)
                            {
                                if (renderer is ICurrentAccount)
                                    (renderer as ICurrentAccount).CurrentAccount = this.Model.Account;
                            }
                        }

                        foreach (ChartBaseRenderer renderer in this.낒냱냌)
                        {
                            if (renderer is ICurrentAccount)
                                (renderer as ICurrentAccount).CurrentAccount = this.Model.Account;
                        }
                    }
                    break;
                case ModelDataType.Style:
                    mainPriceRenderer.ChartDrawingType = this.Model.ChartDrawingType;
                    break;
                case ModelDataType.Aggregation:
                    // Auto-scale is validated before the aggregation shown in the symbol
                    // description is updated.
                    ValidateAutoScaleOnAggregationChanged();
                    SymbolDescOnChartRenderer.Aggregation = this.Model.Aggregation;
                    break;
                case ModelDataType.CustomSession:
                    // Indicators are refreshed only when all sessions are shown and only those
                    // that observe the current session container.
                    if (this.Model.ShowAllSessions)
                    {
                        foreach (ChartIndicatorRenderer renderer in this.IndicatorRenderers)
                        {
                            if (renderer.Indicator is ISessionObserverIndicator && this.CurrentSessionContainer == (renderer.Indicator as ISessionObserverIndicator).SessionContainer)
                                renderer.Indicator.Refresh();
                        }
                    }
                    break;
                default:
                    break;
            }
        }

        public override NativeCursors GetCursor(ChartMouseNativeEventArgs e)
        {
            // Renderer order in 낒냱냌 sets the priority, and the first cursor other than None is
            // used.
            foreach (ChartBaseRenderer renderer in this.낒냱냌)
            {
                var cursor = renderer.GetCursor(e);
                if (cursor != NativeCursors.None)
                    return cursor;
            }

            return base.GetCursor(e);
        }

        public override void UpdateTooltip(ChartMouseNativeEventArgs e = null)
        {
            string tooltip = null;

            // The first renderer that returns a non-null tooltip wins.
            foreach (ChartBaseRenderer renderer in this.낒냱냌)
            {
                tooltip = renderer.GetToolTip(e);
                if (tooltip != null)
                    break;
            }

            if (tooltip != null)
            {
                // An unchanged tooltip is not assigned again.
                if (tooltip == this.Tooltip) return;

                this.Tooltip = tooltip;
            }
            else
                base.UpdateTooltip(e);
        }
    }
}
