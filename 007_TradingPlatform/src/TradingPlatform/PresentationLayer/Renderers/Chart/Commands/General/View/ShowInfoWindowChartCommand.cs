/*
 * Switches the chart's info window between a separate window and a window attached to the cursor.
 * The constructor captures the chart's renderer once, and all later reads and writes go to that
 * instance. IsActive is true only in the separate-window variant. Undo and Redo rerun Execute,
 * which swaps the variant each time.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View
{
    public class ShowInfoWindowChartCommand : IChartCommand, IUndoRedo, ICheckable
    {
        private Chart chart;
        /// <summary>
        /// Captured at construction and cleared only by Dispose, so Visible and Enabled track this
        /// field, not the chart's current property.
        /// </summary>
        private InfoWindowRenderer infoWindowRenderer;

        /// <summary>
        /// The property pattern gives false when the renderer is null or uses any variant other
        /// than SeparateWindow.
        /// </summary>
        public bool IsActive => infoWindowRenderer is { DisplayVariants: DisplayVariants.SeparateWindow };

        public ShowInfoWindowChartCommand(Chart chart)
        {
            this.chart = chart;
            // A null chart leaves this null, which makes Visible and Enabled false.
            this.infoWindowRenderer = chart?.InfoWindowRenderer;
        }

        #region IChartCommand Members

        public bool Visible => infoWindowRenderer != null;

        public bool Enabled => infoWindowRenderer != null;

        public string VisualName => "Show info window";

        public void Execute()
        {
            // SeparateWindow becomes AttachedToCursor, and any other variant becomes
            // SeparateWindow.
            infoWindowRenderer.DisplayVariants = infoWindowRenderer.DisplayVariants == DisplayVariants.SeparateWindow ? DisplayVariants.AttachedToCursor : DisplayVariants.SeparateWindow;
        }

        #endregion IChartCommand Members

        #region IUndoRedo Members

        public bool CanUndo()
        {
            return chart != null && !chart.GoingToDispose;
        }

        public void Undo()
        {
            // Example: the variant is AttachedToCursor, Execute sets SeparateWindow, and Undo sets
            // AttachedToCursor again.
            Execute();
        }

        public bool CanRedo()
        {
            return chart != null && !chart.GoingToDispose;
        }

        public void Redo()
        {
            Execute();
        }

        #endregion IUndoRedo Members

        #region IDisposable Members

        /// <summary>
        /// Both references are dropped, so CanUndo and CanRedo return false and IsActive reports
        /// false.
        /// </summary>
        public void Dispose()
        {
            this.chart = null;
            this.infoWindowRenderer = null;
        }

        #endregion IDisposable Members
    }
}
