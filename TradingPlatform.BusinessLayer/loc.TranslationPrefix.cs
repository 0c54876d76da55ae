namespace TradingPlatform.BusinessLayer
{
    public static partial class loc
    {
        /// <summary>A text put before translated setting captions (the chart's time histogram); none unless the
        /// application sets one.</summary>
        public static string TranslationPrefix { get; set; } = string.Empty;
    }
}
