// Chart centre: the drag state the tool views read and write, absent from Movement.cs.
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Movement
    {
        /// <summary>The point being dragged; -1 while none is.</summary>
        internal int ActivePointIndex { get; set; } = -1;

        /// <summary>The whole tool is being dragged (not one point).</summary>
        internal bool MoveWholeTool { get; set; }

        /// <summary>A drag is in progress.</summary>
        internal bool IsMoving { get; set; }

        internal int PrevY { get; set; }

        /// <summary>The last mouse position over the tool.</summary>
        internal Point MouseLocation { get; set; }

        /// <summary>All the tool's points are drawn (not only the main ones).</summary>
        internal bool ShowAllPoints { get; set; }
    }

    public partial class Selection
    {
        /// <summary>The point under the mouse; -1 while none is.</summary>
        internal int HoveredPointIndex { get; set; } = -1;
    }
}
