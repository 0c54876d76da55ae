namespace TradingPlatform.PresentationLayer.Plugins
{
    public static partial class Resources
    {
        /// <summary>Stand-in for the resource strings the renderers read (their texts are absent): markers made from the names.</summary>
        public static class Strings
        {
            public const string EmptyChar = "{Resources.Strings.EmptyChar}";
            public const string T = "{Resources.Strings.T}";
            public const string G = "{Resources.Strings.G}";
            public const string M = "{Resources.Strings.M}";
            public const string k = "{Resources.Strings.k}";
            public const string DoubleDot = "{Resources.Strings.DoubleDot}";
            public const string NumericFormat = "{Resources.Strings.NumericFormat}";
        }
    }
}
