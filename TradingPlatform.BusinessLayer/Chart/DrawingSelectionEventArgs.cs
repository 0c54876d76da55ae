namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>A drawing whose selection state changed.</summary>
public class DrawingSelectionEventArgs : DrawingEventArgs
{
    public DrawingSelectionState State { get; }

    public DrawingSelectionEventArgs(IDrawing drawing, DrawingSelectionState state)
        : base(drawing) => this.State = state;
}
