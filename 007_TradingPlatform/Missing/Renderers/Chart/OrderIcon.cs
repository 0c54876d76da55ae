// Chart centre: the order icons' characters the trading object's OCO-group button shows. The character of
// the group icon is absent from the repository: a marker made from its name stands for it.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class OrderIcon
    {
        public const string GroupFontChar = "{OrderIcon.GroupFontChar}";
    }
}
