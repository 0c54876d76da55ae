using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using TradingPlatform.BusinessLayer.Chart;

    /// <summary>
    /// Deals with single user interaction with chart that leads to creating a new <see cref="DataCacheTool"/>.
    /// </summary>
    public interface INewToolStrategy
    {
        /// <summary>
        /// Currently created tool. New instance is created on the 1st <see cref="AddPoint"/> call.
        /// </summary>
        DataCacheTool CurrentTool { get; }

        /// <summary>
        /// The window in which the tool is being created; the documented rule is that CurrentTool
        /// is created on the first AddPoint call.
        /// </summary>
        ChartWindow ToolWindow { get; }

        /// <summary>
        /// Resets this strategy to its content at the time of construction, so it is ready to be used to
        /// create a new <see cref="DataCacheTool"/> from the same input.
        /// </summary>
        void Reset(DrawingType type);

        /// <summary>
        /// Handle mouse moving info and saves it if necessary.
        /// </summary>
        /// <returns>Can return false in case user clicks out of chart area.</returns>
        bool ProcessPosition(ChartMouseNativeEventArgs e);

        /// <summary>
        /// Handle mouse pressed info and saves it if necessary, and
        /// possibly creates a new tool if all the information is ready (e.g. all points are given).
        /// </summary>
        /// <returns>True if some tool was created and False otherwise</returns>
        bool AddPoint(ChartMouseNativeEventArgs e, bool stayInDrawingMode = true, bool forceFinished = false);

        /// <summary>
        /// Deal with save clicking.
        /// </summary>
        /// <returns>False if cannot save current state</returns>
        bool Cancel();

        /// <summary>
        /// Occurs when tool creation is canceled.
        /// </summary>
        event System.Action OnCancelToolCreation;
    }
}
