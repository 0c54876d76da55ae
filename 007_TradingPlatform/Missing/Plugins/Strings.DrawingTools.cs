// Chart centre: more members of the hidden string holder Strings the drawing tools read (texts absent):
// each returns a marker made from its own name; no text is guessed.
namespace TradingPlatform.PresentationLayer.Plugins
{
    internal static partial class Strings
    {
        public const string AB = "{Strings.AB}";
        public const string BC = "{Strings.BC}";
        public const string Butterfly = "{Strings.Butterfly}";
        public const string Comment = "{Strings.Comment}";
        public const string CrossLine = "{Strings.CrossLine}";
        public const string D = "{Strings.D}";
        public const string Start = "{Strings.Start}";
        public const string Top = "{Strings.Top}";
        public const string population = "{Strings.population}";
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Localization
{
    /// <summary>The drawing tools' setting names and texts under Localization (hidden: markers).</summary>
    internal static class Strings
    {
        public const string FontText = "{Localization.Strings.FontText}";
        public const string FontString = "{Localization.Strings.FontString}";
        public const string BilletColor = "{Localization.Strings.BilletColor}";
        public const string BorderColor = "{Localization.Strings.BorderColor}";
        public const string FillColor = "{Localization.Strings.FillColor}";
        public const string Color = "{Localization.Strings.Color}";
    }
}
