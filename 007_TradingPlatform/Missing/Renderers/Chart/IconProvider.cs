// Chart centre: stand-in for the hidden string holder IconProvider (the note marker's icon key); its texts are absent,
// so each member returns a marker made from its own name.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class IconProvider
    {
        public const string QuoteXMarkKey = "{IconProvider.QuoteXMarkKey}";
    }
}
