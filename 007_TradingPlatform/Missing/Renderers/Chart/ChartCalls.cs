// Chart centre: members the chart's partials call and no file holds, written from their callers.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Chart
    {
        // The trading hints: each shows while the cursor is on a trading object (order, position) of the chart and the
        // modifier keys the hint talks about are (not yet) held.
        private bool IsTradingObjectHovered => this.EvnorixChartTradingToolsRenderer?.HoverTool != null;

        private NativeModifierKeys HeldModifiers => this.ModifierKeys?.ModifierKeys ?? NativeModifierKeys.None;

        /// <summary>"Press Ctrl and click to change the price": a trading object is under the cursor, no key held.</summary>
        private bool CanShowChangePriceTooltip() => this.IsTradingObjectHovered && this.HeldModifiers == NativeModifierKeys.None;

        /// <summary>"Press Ctrl and click to change the stop limit": a stop-limit order is under the cursor, no key held.</summary>
        private bool CanShowChangeStopLimitTooltip()
            => this.EvnorixChartTradingToolsRenderer?.HoverTool is OrderTradingToolView { Order.OrderType.Behavior: OrderTypeBehavior.StopLimit }
               && this.HeldModifiers == NativeModifierKeys.None;

        /// <summary>"Press Shift to select several objects": Ctrl held (trading) over a trading object, Shift not yet.</summary>
        private bool CanShowMultipleSelectionTooltip() => this.IsTradingObjectHovered && this.HeldModifiers == NativeModifierKeys.Control;

        /// <summary>"Press Shift and Ctrl to see the open orders of other symbols": Ctrl held away from trading objects.</summary>
        private bool CanShowOtherSymbolOrdersTooltip() => !this.IsTradingObjectHovered && this.HeldModifiers == NativeModifierKeys.Control;
    }

    public partial class Utils
    {
        /// <summary>The bright (accent) colour of the selected theme.</summary>
        public static Color BrightColor => Application.Instance.Themes.SelectedTheme.AccentColor;

        /// <summary>The program has no interface dispatcher of its own: posted work runs where it is posted.</summary>
        public static readonly PostServices Services = new PostServices();

        public sealed class PostServices
        {

            public void PostWithPostToActiveWindow(Action action) => action?.Invoke();
        }
    }

    public partial class VolumeAnalysisRenderersSet
    {
        /// <summary>The renderers drawn under the price: bar statistics, profiles, step profiles, time histogram.</summary>
        internal void InitializeMainWindowRenderers()
        {
            this.chart.MainWindow.Renderers.Add(TimeStatisticRenderer);
            this.chart.MainWindow.Renderers.Add(LeftProfileRenderer);
            this.chart.MainWindow.Renderers.Add(RightProfileRenderer);
            this.chart.MainWindow.Renderers.Add(StepProfileRenderer1);
            this.chart.MainWindow.Renderers.Add(StepProfileRenderer2);
            this.chart.MainWindow.Renderers.Add(StepProfileRenderer3);
            this.chart.MainWindow.Renderers.Add(StepProfileRenderer4);
            this.chart.MainWindow.Renderers.Add(StepProfileRenderer5);
            this.chart.MainWindow.Renderers.Add(TimeHistogramRenderer);
            this.chart.MainWindow.PaddingRenderers.Add(TimeStatisticRenderer);
        }

        /// <summary>The renderers drawn over the price: the five VWAP lines.</summary>
        internal void InitializeMainWindowRenderers2() => this.AddVwapRenderers();

        /// <summary>A volume-analysis indicator came with no calculation running: starts it.</summary>
        internal void HandleCalculationFinished(bool forceRecalculate, bool forceReloadData) => this.CreateCalculationProgress(forceRecalculate, forceReloadData);

        /// <summary>Tells a volume-analysis indicator added after the calculation finished that its data is ready.</summary>
        internal void PresentOutput(IndicatorWrapper wrapper)
        {
            try
            {
                wrapper?.CallVolumeAnalysisLoaded();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, Localization.VolumeAnalysisSettingNames.VolumeAnalysisLoggerName);
            }
        }

        /// <summary>Recalculates (after a volume-analysis indicator was removed) off the calling thread.</summary>
        internal Task RecalculateVolumeAnalysisAsync() => Task.Run(() => this.RecalculateVolumeAnalysis(false, false));
    }
}
