// Chart centre: the hidden string holder the sessions renderer reads its setting name and caption from
// (ressources.*); the texts are absent, so each is a marker made from its own name.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class ressources
    {
        public const string String_ShowAll = "{ressources.String_ShowAll}";
        public const string Str175 = "{ressources.Str175}";
    }
}
