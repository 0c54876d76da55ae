namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder HtmlConstants (its texts are absent): each member is a marker made from its name.</summary>
    internal static class HtmlConstants
    {
        public const string AccordionExpandedClass = "{HtmlConstants.AccordionExpandedClass}";
        public const string HasChildrenClass = "{HtmlConstants.HasChildrenClass}";
        public const string HeaderIdSuffix = "{HtmlConstants.HeaderIdSuffix}";
        public const string InnerContainerIdSuffix = "{HtmlConstants.InnerContainerIdSuffix}";
        public const string LineIdSuffix = "{HtmlConstants.LineIdSuffix}";
        public const string SeparatorButtonIdSuffix = "{HtmlConstants.SeparatorButtonIdSuffix}";
        public const string SeparatorCheckBoxIdSuffix = "{HtmlConstants.SeparatorCheckBoxIdSuffix}";
        public const string SeparatorHint = "{HtmlConstants.SeparatorHint}";
        public const string SeparatorTemplateName = "{HtmlConstants.SeparatorTemplateName}";
    }
}
