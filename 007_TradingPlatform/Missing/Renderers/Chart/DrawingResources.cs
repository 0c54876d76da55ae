// Chart centre: the setting names and texts the Fibonacci and fillable tools read from their resource holder
// (the name `Resources` is a namespace in this assembly, so the holder stands here under DrawingResources). Held
// hidden: each returns a marker made from its own name.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class DrawingResources
    {
        public const string Absolute = "{Resources.Absolute}";
        public const string Auto = "{Resources.Auto}";
        public const string Colors = "{Resources.Colors}";
        public const string Fill = "{Resources.Fill}";
        public const string Font = "{Resources.Font}";
        public const string HFibLevels = "{Resources.HFibLevels}";
        public const string LabelFont = "{Resources.LabelFont}";
        public const string LeftBorder = "{Resources.LeftBorder}";
        public const string Levels = "{Resources.Levels}";
        public const string Percent = "{Resources.Percent}";
        public const string Right = "{Resources.Right}";
        public const string Style = "{Resources.Style}";
        public const string VFibLevels = "{Resources.VFibLevels}";
        public const string XPosition = "{Resources.XPosition}";
    }
}
