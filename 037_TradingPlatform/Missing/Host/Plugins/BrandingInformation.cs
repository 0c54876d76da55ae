namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>The kinds of items the branding can hide (asked through IBrandingInformation.IsItemHidden).</summary>
    public static class BrandingInformation
    {
        public enum BrandingObjectType
        {
            Indicator,
        }
    }
}
