namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>Whether a drawing is under the mouse or selected on a chart (the same order as the renderers' SelectionState).</summary>
public enum DrawingSelectionState
{
    None,
    Hovered,
    Selected,
}
