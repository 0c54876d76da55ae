/*
 * Tracks a tool view's selection state and a current index that starts at -1. Setting CurrentState
 * to a new value notifies the owning view; setting the same value does nothing.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public partial class Selection
{
    private SelectionState m_currentState;
    internal int CurrentIndex;
    private ToolView _drawingView;

    internal SelectionState CurrentState
    {
        get => m_currentState;
        set
        {
            if (m_currentState == value)
                return;
            m_currentState = value;
            _drawingView?.OnSelectionStateChanged(m_currentState);
        }
    }

    internal Selection(ToolView drawingView)
    {
        this.CurrentIndex = -1;
        this._drawingView = drawingView;
    }

    /// <summary>
    /// The view is notified only when the state was not already None.
    /// </summary>
    internal void Clear()
    {
        this.CurrentState = SelectionState.None;
    }
}
