namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>A drawing that was added to, removed from or moved within a drawings collection.</summary>
public class DrawingEventArgs : EventArgs
{
    public IDrawing Drawing { get; }

    public DrawingEventArgs(IDrawing drawing) => this.Drawing = drawing;
}
