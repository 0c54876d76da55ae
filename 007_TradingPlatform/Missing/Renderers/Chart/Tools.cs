// Chart centre: drawing-tool pieces the tools and the chart name and no file of the repository defines
// (written from their callers).
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>A drawing whose points keep their screen location when moved as a whole (texts, notes).</summary>
    public interface IFixLocationDrawing
    {
    }

    /// <summary>A drawing that is a line between two points.</summary>
    public interface ILineDrawing
    {
    }

    /// <summary>A drawing whose angle snaps in steps while a point is dragged with Alt held.</summary>
    public interface IRotationStepDrawing
    {
    }

    /// <summary>A drawing's data kept by a remove command so the undo can put the same drawing back.</summary>
    public partial class DrawingTempData
    {
        public DrawingTempData(DataCacheTool dataCacheTool)
        {
            DataCacheTool = dataCacheTool;
        }

        public DataCacheTool DataCacheTool { get; }
    }
}
