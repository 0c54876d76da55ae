namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder TemplateFile (its texts are absent): each member is a marker made from its name.</summary>
    internal static class TemplateFile
    {
        public const string CustomActions = "{TemplateFile.CustomActions}";
    }
}
