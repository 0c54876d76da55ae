namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    // Names (HTML ids, event names, setting keys) the class uses and the repository lacks: each is a marker made from its name.
    partial class HotInputViewController
    {
        private const string buttonPostfix = "{HotInputViewController.buttonPostfix}";
    }
}
