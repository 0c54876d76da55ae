// Chart trading overlay: the trading controls' text rectangle (TextRectangleController) draws
// its plate through Vector2D.DrawingExtensions.DrawFigure, absent from the repository; the call is joined to
// GraphicsDrawingExtensions.DrawRoundedRectangle. The caller passes no font and an empty text colour (it draws its text
// itself right after, in its text rectangle): the figure alone is meant. DrawRoundedRectangle draws the text it is
// given with the font it is given, and the text here is a hidden string (a marker, not empty), so every order plate
// threw after its glyph (a null font) and the rest of the plate (description, quantity, close button) was never laid
// out. Written from that caller: the figure, and its text only where a font comes with it.
using System.Drawing;
using DrawingHelpers;
using TradingPlatform.PresentationLayer.Renderers;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls
{
    internal static class FigureDrawing
    {
        public static void DrawFigure(Graphics graphics, Rectangle bounds, int radius, string text, Brush fillBrush, Color textColor, Pen borderPen, bool drawHighlight, StringFormat format, Font font, RectangleEdgeFilter roundedEdges, Point textLocation, int textOffsetY = 2, int textOffsetX = 0)
            => GraphicsDrawingExtensions.DrawRoundedRectangle(graphics, bounds, radius, font != null ? text : null, fillBrush, textColor, borderPen, drawHighlight, format, font, roundedEdges, textLocation, textOffsetY, textOffsetX);
    }
}
