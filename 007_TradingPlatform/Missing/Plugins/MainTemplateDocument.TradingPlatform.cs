namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the template-name holder MainTemplateDocument (its texts are absent): each member is a marker
    /// made from its name.</summary>
    internal static class MainTemplateDocument
    {
        public const string TableFilterControllersConditionItemHtml = "{MainTemplateDocument.TableFilterControllersConditionItemHtml}";
    }
}
