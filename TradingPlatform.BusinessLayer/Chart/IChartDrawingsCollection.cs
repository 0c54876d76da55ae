namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>The drawings of a chart (or shared between charts): add, remove, find, list by symbol, and the change events.</summary>
public interface IChartDrawingsCollection
{
    event Action<DrawingEventArgs> Added;
    event Action<DrawingEventArgs> Removed;
    event Action<DrawingEventArgs> Moved;
    event Action<DrawingSelectionEventArgs> SelectionChanged;

    void Add(IDrawing drawing);
    void Remove(IDrawing drawing);
    IDrawing FindById(string drawingId);

    /// <summary>The drawings shown for the symbol (all drawings where it is null).</summary>
    List<IDrawing> GetAll(Symbol symbol = null);
}
