/*
 * Flips the UseInAutoScale flag in the indicator renderer settings of the price scale renderer's
 * window. Only the renderer is stored, and the window and chart are reached through it on every
 * call. The item is hidden on overlay price scales and on DOM-surface and TPO charts, and it is
 * enabled unless the window's scale behavior is Manual or KeepInView. Undo and Redo repeat the
 * flip, and both are allowed only while the renderer is alive.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Price_scale
{
    public class FitIndicatorsChartCommand : IChartCommand, IDisposable, ICheckable, IUndoRedo
    {
        private ChartPriceScaleRenderer renderer;
        public bool IsActive
        {
            get
            {
                // A missing window or missing settings object reads as false.
                bool? useInAutoScale = renderer.Window?.indicatorRendererSettings?.UseInAutoScale;
                return useInAutoScale.GetValueOrDefault();
            }
        }
        public bool Visible
        {
            get
            {
                // Overlay windows never show this toggle, whatever the chart type is.
                if (renderer.WindowType != ChartPriceScaleRendererWindowType.Overlay)
                {
                    Chart chart = renderer.Chart;
                    return chart != null && !(chart is TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface.DomSurfaceChart) && !(chart is TradingPlatform.PresentationLayer.Renderers.Chart.TPO.TPOChart);
                }
                return false;
            }
        }
        public bool Enabled
        {
            get
            {
                return renderer.Window.ScaleBehavior != ChartWindowScaleBehavior.Manual && renderer.Window.ScaleBehavior != ChartWindowScaleBehavior.KeepInView;
            }
        }
        public string VisualName
        {
            get
            {
                return g.qf.낤냗();
            }
        }
        public FitIndicatorsChartCommand(ChartPriceScaleRenderer renderer)
        {
            // A null renderer is rejected here, so until Dispose clears it the other members
            // dereference renderer directly.
            this.renderer = (renderer ?? throw new ArgumentNullException(g.qf.낤냩()));
        }
        public void Execute()
        {
            renderer.Window.indicatorRendererSettings.UseInAutoScale = !renderer.Window.indicatorRendererSettings.UseInAutoScale;
        }
        public bool CanUndo()
        {
            ChartPriceScaleRenderer renderer = this.renderer;
            return renderer != null && renderer.IsAlive;
        }
        public void Undo()
        {
            Execute();
        }
        public bool CanRedo()
        {
            ChartPriceScaleRenderer renderer = this.renderer;
            return renderer != null && renderer.IsAlive;
        }
        public void Redo()
        {
            Execute();
        }
        public void Dispose()
        {
            renderer = null;
        }
    }
}
