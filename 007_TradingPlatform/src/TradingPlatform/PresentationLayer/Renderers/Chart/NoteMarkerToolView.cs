/*
 * Places a note marker's symbol centred horizontally on the drawing's first screen point, above
 * it, with the symbol's bottom edge at that point.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class NoteMarkerToolView(DataCacheTool dataCacheTool) : SymbolNoteToolView(dataCacheTool)
{
  public override string Title => "Note marker";

  internal override PointF GetSymbolLocation()
  {
    return new PointF(
      this.screenPoints[0][0] - this.SymbolSize.Width / 2f + 0.5f,
      this.screenPoints[0][1] - this.SymbolSize.Height);
  }
}
