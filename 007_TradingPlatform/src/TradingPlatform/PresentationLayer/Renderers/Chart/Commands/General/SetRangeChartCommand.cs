/*
 * Applies a named date-time range to the chart through its MVC controller and then raises the
 * range-changed notification. Execute records the current range before applying the new one, so
 * Undo can restore it and Redo can apply the target range again. The item is checked when the
 * model's range equals this command's range, and a null range hides and disables it.
 */
using System;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General
{
    public class SetRangeChartCommand : IChartCommand, IDisposable, ICheckable, IUndoRedo
    {
        private Chart chart;
        private readonly DateTimeRange range;
        /// <summary>
        /// Filled only by Execute, so Undo depends on Execute having run first.
        /// </summary>
        private DateTimeRange oldRange;
        private readonly string name;
        public bool IsActive
        {
            get
            {
                // Compares with ==, so the result follows DateTimeRange's equality operator.
                return chart?.Model?.Range == range;
            }
        }
        public bool Visible
        {
            get
            {
                if (range != null)
                {
                    Chart chart = this.chart;
                    return chart != null && !(chart is TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface.DomSurfaceChart) && !(chart is TradingPlatform.PresentationLayer.Renderers.Chart.TPO.TPOChart);
                }
                return false;
            }
        }
        public bool Enabled
        {
            get
            {
                return range != null && chart != null;
            }
        }
        public string VisualName
        {
            get
            {
                return name;
            }
        }
        public SetRangeChartCommand(Chart chart, string rangeName, DateTimeRange range)
        {
            this.chart = chart;
            name = rangeName;
            this.range = range;
        }
        public void Execute()
        {
            // The current range must be captured before ExecuteCommand replaces it; reading it
            // afterwards would record the new range instead.
            oldRange = new DateTimeRange(chart.Model.Range);
            ExecuteCommand(range);
        }
        private void ExecuteCommand(DateTimeRange range)
        {
            chart.Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.Range), range);
            // The notification follows the controller update, so listeners see the range that was
            // just applied.
            chart.CallOnRangeChanged();
        }
        public bool CanUndo()
        {
            Chart chart = this.chart;
            return chart != null && !chart.GoingToDispose;
        }
        public void Undo()
        {
            ExecuteCommand(oldRange);
        }
        public bool CanRedo()
        {
            Chart chart = this.chart;
            return chart != null && !chart.GoingToDispose;
        }
        public void Redo()
        {
            ExecuteCommand(range);
        }
        public void Dispose()
        {
            chart = null;
        }
    }
}
