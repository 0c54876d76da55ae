// Chart centre: the members the tool renderers call on a drawing's view under names its class lacks: the
// drag state (MovementInfo, the view's Movement), the hover notifications (enter/leave/hover, the view's hover state
// kept in its selection), the hover test and the right-click state of the trading overlay.
using System.Drawing;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract partial class ToolView
    {
        internal Movement MovementInfo => this.movement;

        /// <summary>The right-click state of the view (a light click leaves the quick order entry to the view's menu).</summary>
        internal RightClickTracker RightClickTracker { get; } = new RightClickTracker();

        /// <summary>The cursor came onto the view: an unselected view shows as hovered.</summary>
        internal virtual void OnMouseEnter(ChartMouseNativeEventArgs e)
        {
            if (this.selection.CurrentState == SelectionState.None)
                this.selection.CurrentState = SelectionState.Hovered;
        }

        /// <summary>The cursor left the view: a hovered view shows as plain again.</summary>
        internal virtual void OnMouseLeave(ChartMouseNativeEventArgs e)
        {
            if (this.selection.CurrentState == SelectionState.Hovered)
                this.selection.CurrentState = SelectionState.None;
        }

        /// <summary>The cursor moved over the view it already hovered.</summary>
        internal virtual void OnMouseHover(ChartMouseNativeEventArgs e)
        {
        }

        /// <summary>Whether the cursor position can hover the view: inside the window's area (far-off coordinates clear
        /// the hover of a view).</summary>
        internal virtual bool UpdateHover(int x, int y, Rectangle screenRect) => screenRect.Contains(x, y);
    }

    /// <summary>A view's right-click state: light while a right click only opened its menu.</summary>
    internal class RightClickTracker
    {
        public bool IsLight { get; set; }
    }
}
