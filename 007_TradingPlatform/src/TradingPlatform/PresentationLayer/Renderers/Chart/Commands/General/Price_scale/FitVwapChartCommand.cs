/*
 * Flips the VWAP auto-scale flag on the chart's volume analysis renderer set. Unlike the other fit
 * toggles, it is enabled only when the main window's scale behavior is exactly Auto. Before undo
 * or redo it checks the chart's GoingToDispose rather than a renderer's IsAlive. Undo and Redo
 * both call Execute, so each one flips the flag again.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Price_scale
{
    public class FitVwapChartCommand : IChartCommand, IDisposable, ICheckable, IUndoRedo
    {
        private Chart chart;
        public bool IsActive
        {
            get
            {
                // Reads false when the chart or its renderer set is missing.
                bool? vwapUseInAutoScale = chart?.VolumeAnalysisRenderersSet?.VwapUseInAutoScale;
                return vwapUseInAutoScale.GetValueOrDefault();
            }
        }
        public bool Visible
        {
            get
            {
                Chart chart = this.chart;
                return chart != null && !(chart is TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface.DomSurfaceChart) && !(chart is TradingPlatform.PresentationLayer.Renderers.Chart.TPO.TPOChart);
            }
        }
        public bool Enabled
        {
            get
            {
                ChartWindow mainWindow = chart?.MainWindow;
                // A null chart or a null main window leaves the command disabled.
                return mainWindow != null && mainWindow.ScaleBehavior == ChartWindowScaleBehavior.Auto;
            }
        }
        public string VisualName
        {
            get
            {
                return g.qf.낤낫();
            }
        }
        public FitVwapChartCommand(Chart chart)
        {
            this.chart = chart;
        }
        public void Execute()
        {
            // Reading and writing the same flag means two executions cancel out, and Undo relies
            // on this.
            chart.VolumeAnalysisRenderersSet.VwapUseInAutoScale = !chart.VolumeAnalysisRenderersSet.VwapUseInAutoScale;
        }
        public bool CanUndo()
        {
            Chart chart = this.chart;
            return chart != null && !chart.GoingToDispose;
        }
        public void Undo()
        {
            Execute();
        }
        public bool CanRedo()
        {
            Chart chart = this.chart;
            return chart != null && !chart.GoingToDispose;
        }
        public void Redo()
        {
            Execute();
        }
        public void Dispose()
        {
            chart = null;
        }
    }
}
