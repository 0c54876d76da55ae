// Chart centre: members of a drawing its views read and write, absent from DataCacheTool.cs.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract partial class DataCacheTool
    {
        /// <summary>The drawing is hidden as a whole (on every chart): its views draw and react to the mouse as little
        /// as their code says (the VIP analysis panel hides its lines through it).</summary>
        public bool IsHidden { get; set; }

        /// <summary>The screen y the drawing's line was last dragged at (a POC line keeps its height while moved).</summary>
        public int ScreenY { get; set; }
    }
}
