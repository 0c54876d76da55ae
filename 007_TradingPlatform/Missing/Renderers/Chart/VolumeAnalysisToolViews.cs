// Chart centre: the drawings the volume-analysis set asks to reload when the chart's volume-analysis settings
// change (a VWAP drawing, a step-profile drawing). Written from the one caller: a view of such a drawing reloads its
// volume data on request. (the VWAP drawing's view is the repository's src/DrawingTools/VwapToolView.cs,
// which the caller now names; the VWAPTool written here is gone.)
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>The view of a step-profile drawing: its profiles are calculated from the drawing's symbol history.</summary>
    internal abstract class StepProfileTool : ToolView
    {
        protected StepProfileTool(DataCacheTool dataCacheTool)
            : base(dataCacheTool)
        {
        }

        /// <summary>Calculates the profiles anew (forced: even when their range and settings are unchanged).</summary>
        public abstract void Reload(bool force);
    }
}
