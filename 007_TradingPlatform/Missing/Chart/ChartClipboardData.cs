using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>The drawings copied from a chart (shared by all charts) and the symbol they were copied from.</summary>
public class ChartClipboardData
{
    public Symbol Symbol { get; }
    public IReadOnlyList<IDrawing> Drawings { get; }

    public ChartClipboardData(Symbol symbol, IEnumerable<IDrawing> drawings)
    {
        this.Symbol = symbol;
        this.Drawings = drawings?.ToList() ?? new List<IDrawing>();
    }
}
