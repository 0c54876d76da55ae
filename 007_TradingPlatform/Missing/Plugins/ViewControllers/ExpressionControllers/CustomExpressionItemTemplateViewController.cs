namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers
{
    // Names (HTML ids, event names, setting keys) the class uses and the repository lacks: each is a marker made from its name.
    partial class CustomExpressionItemTemplateViewController
    {
        private const string ContentId = "{CustomExpressionItemTemplateViewController.ContentId}";
    }
}
