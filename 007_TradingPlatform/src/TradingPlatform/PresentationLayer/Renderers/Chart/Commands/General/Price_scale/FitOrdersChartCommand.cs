/*
 * Flips whether the chart's trading tools renderer is used in price auto-scaling. Only the price
 * scale renderer is stored, and the chart and window are reached through it on every call. The
 * toggle shows only for the main price scale window on charts that are neither DOM-surface nor TPO
 * charts. It is enabled unless the window's scale behavior is Manual or KeepInView, and it undoes
 * or redoes by flipping again while the renderer is alive.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Price_scale
{
    public class FitOrdersChartCommand : IChartCommand, IDisposable, ICheckable, IUndoRedo
    {
        private ChartPriceScaleRenderer renderer;
        public bool IsActive
        {
            get
            {
                // Reads false when the chart or its trading tools renderer is absent.
                bool? useInAutoScale = renderer.Chart?.EvnorixChartTradingToolsRenderer?.UseInAutoScale;
                return useInAutoScale.GetValueOrDefault();
            }
        }
        public bool Visible
        {
            get
            {
                // Unlike the indicators toggle, which accepts any window that is not an overlay,
                // this one requires the Main window type.
                if (renderer.WindowType == ChartPriceScaleRendererWindowType.Main)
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
                return g.qf.낤냿();
            }
        }
        public FitOrdersChartCommand(ChartPriceScaleRenderer renderer)
        {
            this.renderer = (renderer ?? throw new ArgumentNullException(g.qf.낤냩()));
        }
        public void Execute()
        {
            renderer.Chart.EvnorixChartTradingToolsRenderer.UseInAutoScale = !renderer.Chart.EvnorixChartTradingToolsRenderer.UseInAutoScale;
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
