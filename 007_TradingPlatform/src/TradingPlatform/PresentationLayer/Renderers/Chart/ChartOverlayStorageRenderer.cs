/*
 * Draws overlay series on top of a chart's main window and routes input to them, keeping the
 * overlay windows in the public OverlaysWindows list. Draw runs per overlay in list order. It
 * syncs the scale and series settings with the main window, optionally builds a current-price
 * marker, then has the overlay window draw with its own cloned drawing parameters. Mouse,
 * context-menu and theme calls go to the base renderer first, then to every renderer of every
 * overlay window. LayoutWindows copies the main window's rectangle into each overlay, so it has to
 * run again whenever that rectangle changes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;

using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public  class ChartOverlayStorageRenderer : ChartBaseRenderer
	{
        /// <summary>
        /// Used by LayoutWindows for the main window rectangle and by Draw only for the price
        /// formatting model; Dispose sets it to null.
        /// </summary>
        private Chart chart;
        /// <summary>
        /// List order sets both drawing order and the order in which overlay renderers are offered
        /// mouse events and context menus.
        /// </summary>
        public List<ChartOverlayWindow> OverlaysWindows = new List<ChartOverlayWindow>();
        public ChartOverlayStorageRenderer(Chart chart)
        {
            this.chart = chart;
        }

        public override void Draw(Graphics gr, ChartWindow window, 
            ChartWindowsContainerBase windowsContainer,  object advParams = null)
        {
            // A cast, not a type test, so advParams must be a ChartRendererDrawingAdvancedParams
            // here. This local chart hides the field for the rest of the method.
            Chart chart = ((ChartRendererDrawingAdvancedParams)advParams).EvnorixChart;
            ChartWindow chartMainWindow = chart.MainWindow;
            for (int i = 0; i < OverlaysWindows.Count; i++)
            {
                // Overlays on the shared scale take the main window's vertical range and data type
                // so their prices line up with the main series. Every overlay, including one on
                // its own scale, takes the main chart's basis type.
                if (!OverlaysWindows[i].Overlay.SeparateScale)
                {
                    OverlaysWindows[i].SetMinMaxScale(chartMainWindow.FmaxFloatY, chartMainWindow.FminFloatY,null,false);
                    OverlaysWindows[i].Overlay.CashItemSeriesSettings.DataType = chart.cashItemSeriesSettings.DataType;
                }
                OverlaysWindows[i].Overlay.CashItemSeriesSettings.BasisType = chart.cashItemSeriesSettings.BasisType;
                
                ChartRendererDrawingAdvancedParams adv = null;
                if(advParams is ChartRendererDrawingAdvancedParams)
                {
                    // Cloned so that setting this overlay's Symbol and MainPriceRenderer does not
                    // change the parameters shared with the main chart and with the other
                    // overlays.
                    adv = (ChartRendererDrawingAdvancedParams)((ICloneable)advParams).Clone();
                    adv.Symbol = OverlaysWindows[i].Overlay.Symbol;
                    adv.MainPriceRenderer = OverlaysWindows[i].Overlay.MainPriceRenderer;
                }
                
                if (OverlaysWindows[i].Overlay.Allowed && OverlaysWindows[i].Overlay.ShowMarker)
                {
                    if (adv.Symbol != null)
                    {
                        
                        // Among separate-scale overlays, only the chart's active overlay gets a
                        // marker, since only one such scale is shown with it. Every shared-scale
                        // overlay gets one.
                        if (OverlaysWindows[i].Overlay == OverlaysWindows[i].Overlay.Chart.ActiveOverlay || OverlaysWindows[i].Overlay.SeparateScale == false )
                        {

                            ChartHistoryType historyType = OverlaysWindows[i].Overlay.HistoryType;
                            // Default defers to the symbol's own history type. Any value not
                            // matched below falls back to Bid.
                            if (historyType == ChartHistoryType.Default)
                            {
                                historyType = (ChartHistoryType)adv.Symbol.HistoryType;

                            }

                            double value;
                            switch (historyType)
                            {
                                case ChartHistoryType.ByBid:
                                    value = adv.Symbol.Bid;
                                    break;
                                case ChartHistoryType.ByAsk:
                                    value = adv.Symbol.Ask;
                                    break;
                                case ChartHistoryType.ByTrades:
                                    value = adv.Symbol.Last;
                                    break;
                                case ChartHistoryType.ByMark:
                                    value = adv.Symbol.Mark;
                                    break;
                                case ChartHistoryType.ByBidAskAverage:
                                    // For example, ask 101.0 and bid 100.0 give a marker value of
                                    // 100.5.
                                    value = (adv.Symbol.Ask + adv.Symbol.Bid) / 2;
                                    break;
                                default:
                                    value = adv.Symbol.Bid;
                                    break;
                            }

                            // The label is formatted from the raw price before any conversion. For
                            // Log the label keeps the price while value becomes the converted axis
                            // position. For Relative the label is replaced below.
                            string txt = adv.Symbol.FormatPrice(value, this.chart.Model);

                            var cashItemSeries = OverlaysWindows[i].Overlay.MainPriceRenderer.Series as ChartCashItemSeries;
                            // A series that is not a ChartCashItemSeries counts as Default, which
                            // leaves value and txt unchanged.
                            ChartCashItemSeriesDataType dataType = cashItemSeries != null
                                ? cashItemSeries.settings.DataType
                                : ChartCashItemSeriesDataType.Default;
                            switch (dataType)
                            {
                                case ChartCashItemSeriesDataType.Relative:
                                    value = cashItemSeries.settings.relativeDataConverter.Calculate(value);
                                    // Relative shows the converted value as a percentage with two
                                    // decimals, for example 2.5 becomes "2.50%".
                                    txt = value.ToString(NDT.N(2)) + NDT.I("%");
                                    break;
                                case ChartCashItemSeriesDataType.Log:
                                    value = cashItemSeries.settings.logDataConverter.Calculate(value);
                                    break;
                            }

                            // A separate-scale pointer goes into the clone, so the overlay window
                            // draws it against its own scale. A shared-scale pointer goes into the
                            // caller's parameters, so it is drawn along with the main chart's
                            // pointers.
                            if (OverlaysWindows[i].Overlay.SeparateScale)
                            {
                                adv.DrawPointers.Add(new DrawPricePointer(DrawPricePointerTypeEnum.Overlay, value,
                                    OverlaysWindows[i].Overlay.MarkerBrush, null, txt));
                            }
                            else if (advParams is ChartRendererDrawingAdvancedParams)
                            {
                                ((ChartRendererDrawingAdvancedParams)advParams).DrawPointers.Add(
                                    new DrawPricePointer(DrawPricePointerTypeEnum.Overlay, value,
                                        OverlaysWindows[i].Overlay.MarkerBrush, null, txt));
                            }
                        }
                    }
                }

                // Runs for every overlay, whether or not a marker was added.
                OverlaysWindows[i].Draw(gr, chart.windowsContainer, adv);
            }
        }

        /// <summary>
        /// The getter always returns true, so overlays always take part in auto-scaling. The setter
        /// still stores the value in the base, but that value is never read here.
        /// </summary>
        public override bool UseInAutoScale
        {
            get
            {
                return true;
            }

            set
            {
                base.UseInAutoScale = value;
            }
        }
        /// <summary>
        /// Each overlay window computes its own range. Shared-scale overlays get the main window's
        /// range again in Draw.
        /// </summary>
        public void CalculateMinMax()
        {
            for (int i = 0; i < OverlaysWindows.Count; i++)
            {
                OverlaysWindows[i].CalculateMinMax();
            }
        }
        /// <summary>
        /// The base renderer handles the event first. Only if it declines are the overlay renderers
        /// tried in list order, and the first one that returns true stops the search.
        /// </summary>
        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            bool result = base.ProcessMouseMove(e);

            if (result == false)
            {
                for (int i = 0; i < OverlaysWindows.Count; i++)
                {
                    for (int j = 0; j < OverlaysWindows[i].Renderers.Count; j++)
                    {
                        result = OverlaysWindows[i].Renderers[j].ProcessMouseMove(e);
                        if (result)
                        {
                            return result;
                        }
                    }
                }
            }

            return result;
        }
        /// <summary>
        /// Same order and first-true short circuit as ProcessMouseMove.
        /// </summary>
        public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            bool result = base.ProcessMouseDown(e);

            if (result == false)
            {
                for (int i = 0; i < OverlaysWindows.Count; i++)
                {
                    for (int j = 0; j < OverlaysWindows[i].Renderers.Count; j++)
                    {
                        result = OverlaysWindows[i].Renderers[j].ProcessMouseDown(e);
                        if (result)
                        {
                            return result;
                        }
                    }
                }
            }

            return result;
        }
        /// <summary>
        /// Same order and first-true short circuit as ProcessMouseMove.
        /// </summary>
        public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
        {
            bool result = base.ProcessMouseUp(e);

            if (result == false)
            {
                for (int i = 0; i < OverlaysWindows.Count; i++)
                {
                    for (int j = 0; j < OverlaysWindows[i].Renderers.Count; j++)
                    {
                        result = OverlaysWindows[i].Renderers[j].ProcessMouseUp(e);
                        if (result)
                        {
                            return result;
                        }
                    }
                }
            }

            return result;
        }
        /// <summary>
        /// Unlike the button and move handlers, enter is sent to every overlay renderer without
        /// stopping early.
        /// </summary>
        public override void ProcessMouseEnter(NativeMouseEventArgs e)
        {
            base.ProcessMouseEnter(e);

            for (int i = 0; i < OverlaysWindows.Count; i++)
            {
                for (int j = 0; j < OverlaysWindows[i].Renderers.Count; j++)
                {
                    OverlaysWindows[i].Renderers[j].ProcessMouseEnter(e);
                }
            }
        }

        /// <summary>
        /// Sent to every overlay renderer without stopping early, matching ProcessMouseEnter.
        /// </summary>
        public override void ProcessMouseLeave(NativeMouseEventArgs e)
        {
            base.ProcessMouseLeave(e);
            for (int i = 0; i < OverlaysWindows.Count; i++)
            {
                for (int j = 0; j < OverlaysWindows[i].Renderers.Count; j++)
                {
                    OverlaysWindows[i].Renderers[j].ProcessMouseLeave(e);
                }
            }
        }
        /// <summary>
        /// The base menu wins. Otherwise the first non-null menu from the overlay renderers, in
        /// list order, is returned, and null if none offers one.
        /// </summary>
        public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
        {
            NativeContextMenu result = base.GetContextMenu(e, chart);
            if(result == null)
            {
                for (int i = 0; i < OverlaysWindows.Count; i++)
                {
                    for (int j = 0; j < OverlaysWindows[i].Renderers.Count; j++)
                    {
                        result = OverlaysWindows[i].Renderers[j].GetContextMenu(e, chart);
                        if(result != null)
                        {
                            return result;
                        }
                    }
                }
            }

            return result;

        }

        /// <summary>
        /// Every overlay window covers exactly the main window's rectangle before its own layout
        /// runs. This reads the field chart, so it relies on the constructor's chart and must not
        /// be called after Dispose.
        /// </summary>
        public void LayoutWindows()
        {
            for (int i = 0; i < OverlaysWindows.Count; i++)
            {
                OverlaysWindows[i].Rectangle = chart.MainWindow.Rectangle;

                OverlaysWindows[i].OnLayout(null);
            }
        }

        /// <summary>
        /// The base theme is applied first, then each overlay window gets the same applyToTable
        /// flag.
        /// </summary>
        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);
            foreach (ChartOverlayWindow window in OverlaysWindows)
            {
                window.ThemeChanged(applyToTable);
            }
        }

        /// <summary>
        /// Only the chart reference is cleared here before the base cleanup runs.
        /// </summary>
        public override void Dispose()
        {
            chart = null;
            base.Dispose();
        }

	}
}
