// Chart centre: more members of the string holder Constants the drawing tools read (texts absent): markers.
namespace TradingPlatform.PresentationLayer.Plugins
{
    internal static partial class Constants
    {
        public const string TopColor = "{Constants.TopColor}";
        public const string BottomColor = "{Constants.BottomColor}";
        public const string UpperDeviation = "{Constants.UpperDeviation}";
        public const string LowerDeviation = "{Constants.LowerDeviation}";
        public const string Open = "{Constants.Open}";
        public const string Close = "{Constants.Close}";
        public const string High = "{Constants.High}";
        public const string Low = "{Constants.Low}";
        public const string Median = "{Constants.Median}";
        public const string Typical = "{Constants.Typical}";
        public const string Weighted = "{Constants.Weighted}";
        public const string PriceType = "{Constants.PriceType}";
        public const string PriceTypeSetting = "{Constants.PriceTypeSetting}";
        public const string UpperLine = "{Constants.UpperLine}";
        public const string LowerLine = "{Constants.LowerLine}";
        public const string DashStyle = "{Constants.DashStyle}";
        public const string Thickness = "{Constants.Thickness}";
        public const string Text = "{Constants.Text}";
    }
}
