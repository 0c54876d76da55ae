// VWAP: the view's drawing state under the names the VWAP drawing's view (VwapToolView) reads as its
// "Tool": selection state, the moving point (-1: none) and whether the view is the one the chart draws while the user
// creates the drawing (ChartNewToolRenderer makes that view with chart id -1; the chart's own views get their chart's).
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract partial class ToolView
    {
        internal ToolViewState Tool => new(this);

        internal readonly struct ToolViewState
        {
            private readonly ToolView view;

            public ToolViewState(ToolView view) => this.view = view;

            public SelectionState CurrentState => this.view.selection.CurrentState;

            public bool IsCreating => this.view.ChartID == -1L;

            public bool IsMovedAny => this.view.movement.IsMoving;

            public int MovingPoint => this.view.movement.ActivePointIndex;
        }
    }
}
