namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions
{
    // Names (HTML id parts) the class uses and the repository lacks: each is a marker made from its name.
    partial class CustomActionsContainerTemplateViewController
    {
        private const string delimiter = "{CustomActionsContainerTemplateViewController.delimiter}";
    }
}
