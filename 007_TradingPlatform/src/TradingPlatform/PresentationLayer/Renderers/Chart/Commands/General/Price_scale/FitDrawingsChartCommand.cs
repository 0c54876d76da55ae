/*
 * Toggles whether the chart tool renderer of one chart window takes part in price auto-scaling.
 * The window is kept for its scale behavior, which gates Enabled, and the renderer is kept for the
 * flag itself. Because the action is a plain flip, Undo and Redo both call Execute again, and the
 * undo checks require the renderer to be alive.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Price_scale
{
    public class FitDrawingsChartCommand : IChartCommand, IDisposable, ICheckable, IUndoRedo
    {
        private ChartWindow chartWindow;
        private ChartToolRenderer renderer;
        public bool IsActive
        {
            get
            {
                // A missing renderer gives a null result, which GetValueOrDefault turns into
                // false.
                bool? useInAutoScale = renderer?.UseInAutoScale;
                return useInAutoScale.GetValueOrDefault();
            }
        }
        public bool Visible
        {
            get
            {
                Chart chart = renderer?.Chart;
                return chart != null && !(chart is TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface.DomSurfaceChart) && !(chart is TradingPlatform.PresentationLayer.Renderers.Chart.TPO.TPOChart);
            }
        }
        public bool Enabled
        {
            get
            {
                // The toggle is offered only when the window scales automatically in some way,
                // that is, neither Manual nor KeepInView.
                return chartWindow.ScaleBehavior != ChartWindowScaleBehavior.Manual && chartWindow.ScaleBehavior != ChartWindowScaleBehavior.KeepInView;
            }
        }
        public string VisualName
        {
            get
            {
                return g.qf.낤낔();
            }
        }
        public FitDrawingsChartCommand(ChartWindow window)
        {
            chartWindow = (window ?? throw new ArgumentNullException(g.qf.낤냠()));
            // If GetRenderer yields null, IsActive and Visible report false and the undo checks
            // fail.
            renderer = window.GetRenderer<ChartToolRenderer>();
        }
        public void Execute()
        {
            renderer.UseInAutoScale = !renderer.UseInAutoScale;
        }
        public bool CanUndo()
        {
            ChartToolRenderer renderer = this.renderer;
            return renderer != null && renderer.IsAlive;
        }
        public void Undo()
        {
            Execute();
        }
        public bool CanRedo()
        {
            ChartToolRenderer renderer = this.renderer;
            return renderer != null && renderer.IsAlive;
        }
        public void Redo()
        {
            Execute();
        }
        public void Dispose()
        {
            chartWindow = null;
            renderer = null;
        }
    }
}
