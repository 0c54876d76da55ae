// Chart info area: the on-chart widgets' state and alignment (absent from the repository), written
// from their callers in src/ChartWidgets and src/ChartControls.
namespace ChartWidgets
{
    /// <summary>Where a widget's x lies: its left edge (Left), its right edge (Right) or, as ChartWidget.UpdateLayout
    /// reads it, half a width left of its start (Center).</summary>
    internal enum WidgetAlignment
    {
        Left,
        Right,
        Center
    }

    /// <summary>The mouse state of a chart button: Normal, Hovered (the mouse over it), Pressed (left button down on it).</summary>
    internal enum WidgetState
    {
        Normal,
        Hovered,
        Pressed
    }
}
