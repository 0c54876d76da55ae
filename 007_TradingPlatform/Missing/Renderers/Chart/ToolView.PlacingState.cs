// Chart centre: the placing and selection state the circle and comment views read under the names of
// another generation: how many of the tool's points are placed while it is drawn, and the view's selection state.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract partial class ToolView
    {
        /// <summary>How far the placing of a tool has come.</summary>
        protected enum CalculationState
        {
            /// <summary>No point is placed yet.</summary>
            None,
            /// <summary>The first point is placed; the next one follows the mouse.</summary>
            FirstReady,
            /// <summary>Two points are placed and more are to come.</summary>
            SecondReady,
            /// <summary>Three points are placed and more are to come.</summary>
            ThirdReady,
            /// <summary>All the tool's points are placed (a finished or loaded drawing).</summary>
            Ready,
        }

        /// <summary>The placing state, from the points the drawing strategy has placed so far.</summary>
        protected CalculationState calculationState
        {
            get
            {
                var tool = this.dataCacheTool;
                if (tool == null || tool.PointsInitialized >= tool.MaxPointsCount)
                    return CalculationState.Ready;
                return tool.PointsInitialized switch
                {
                    <= 0 => CalculationState.None,
                    1 => CalculationState.FirstReady,
                    2 => CalculationState.SecondReady,
                    _ => CalculationState.ThirdReady,
                };
            }
        }

        /// <summary>The view's selection state (<see cref="Selection.CurrentState"/>).</summary>
        protected SelectionState selectionState => this.selection.CurrentState;
    }
}
