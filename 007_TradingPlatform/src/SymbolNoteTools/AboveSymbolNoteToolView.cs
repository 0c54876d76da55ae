/*
 * Positions a note symbol so its bottom edge rests on the first anchor's screen point, centered
 * horizontally and then shifted 6 pixels right.
 */
using System.Drawing;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace SymbolNoteTools {
  internal class AboveSymbolNoteToolView : SymbolNoteToolView {
    public override string Title => g.qf.낟낶();

    public AboveSymbolNoteToolView(DataCacheTool tool) : base(tool) { }

    internal override PointF GetSymbolLocation() {
      return new PointF {
        X = screenPoints[0][0] - SymbolSize.Width / 2.0f + 6,
        Y = screenPoints[0][1] - SymbolSize.Height,
      };
    }
  }
}
