namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public abstract partial class TemplateViewController
{
    /// <summary>A view controller whose template goes at the end of the document (no parent element).</summary>
    protected TemplateViewController(IHtmlBindable bindedObject, string templateName)
        : this(bindedObject, templateName, null)
    {
    }
}
