namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public abstract partial class TemplateViewController
{
    /// <summary>A template instance placed at the root of the page (no parent element), as panel code (046) creates them.</summary>
    protected TemplateViewController(IHtmlBindable bindedObject, string templateName)
        : this(bindedObject, templateName, null)
    { }
}
