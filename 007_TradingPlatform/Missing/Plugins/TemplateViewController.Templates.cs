namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

public abstract partial class TemplateViewController
{
    /// <summary>
    /// The id of the HTML template of a view controller (by its class name). The templates are not in the repository:
    /// the id is a marker made from the name.
    /// </summary>
    protected static string GetTemplateId(string viewControllerName) => "{Template." + viewControllerName + "}";
}
