// Chart centre: the toggle button draws its body as the text rectangle it derives from does; the text in
// its body shape (Glyph) is the one TextRectangleController.Draw passes there (a hidden string: its marker).
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls
{
    internal partial class ChangableToggleButtonController
    {
        private static string Glyph => g.qf.냐();
    }
}
