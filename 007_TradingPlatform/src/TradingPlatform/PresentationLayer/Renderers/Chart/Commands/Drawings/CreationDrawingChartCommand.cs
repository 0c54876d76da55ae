/*
 * Starts or cancels the interactive creation of a drawing of one type through the chart's new-tool
 * strategy. Execute works as a toggle: if the strategy is already creating this type it cancels.
 * Otherwise it resets the strategy to this type and applies any preset settings to the tool being
 * created. CancelExecuting lets the host stop the long-running creation.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings
{
    public class CreationDrawingChartCommand : ILongRunningChartCommand, ICheckable
    {
        private DrawingType drawingType;
        private IList<SettingItem> settings;
        private Chart chart;

        public CreationDrawingChartCommand(Chart chart, DrawingType drawingType, IList<SettingItem> settings = null)
        {
            this.chart = chart;
            this.drawingType = drawingType;
            this.settings = settings;
        }

        public bool IsActive => chart?.NewToolStrategy?.CurrentTool != null && chart.NewToolStrategy.CurrentTool.Type == drawingType;

        public bool Visible
        {
            get
            {
                if (chart == null)
                    return false;

                return true;
            }
        }

        public bool Enabled => chart != null;


        public string VisualName => drawingType.GetDescription();

        /// <summary>
        /// The drawing type is the key, giving one command per type.
        /// </summary>
        public object Key => drawingType;

        public void Execute()
        {
            if (IsActive)
                chart.NewToolStrategy.Cancel();
            else
            {
                chart.NewToolStrategy.Reset(drawingType);
                // Settings must be applied after Reset, because Reset sets up the CurrentTool they
                // are assigned to.
                if (settings != null)
                    chart.NewToolStrategy.CurrentTool.Settings = settings;
            }
        }

        public bool CancelExecuting(CancelReason reason)
        {
            // Returns false when there is nothing to cancel, for example after Dispose.
            if (chart?.NewToolStrategy == null)
                return false;

            chart.NewToolStrategy.Cancel();

            return true;
        }

        public void Dispose()
        {
            chart = null;
        }
    }
}
