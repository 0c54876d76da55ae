// Chart centre (h/chartA): the drawings the volume-analysis set asks to reload when the chart's volume-analysis settings
// change (a VWAP drawing, a step-profile drawing), absent from the repository as such: src/DrawingTools/VwapToolView.cs
// is a VWAP view of another generation (it stands on an absent VwapDataCacheTool and DrawingHelpers.VwapRenderer), and
// this generation's tool factory (DataCacheTool.Create) makes neither drawing. Written from the one caller: a view of
// such a drawing reloads its volume data on request.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>The view of a VWAP drawing: its line is calculated from the drawing's symbol history.</summary>
    internal abstract class VWAPTool : ToolView
    {
        protected VWAPTool(DataCacheTool dataCacheTool)
            : base(dataCacheTool)
        {
        }

        /// <summary>Calculates the line anew (forced: even when its range and settings are unchanged).</summary>
        public abstract void Reload(bool force);
    }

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
