namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    // Names (HTML ids, event names, setting keys) the class uses and the repository lacks: each is a marker made from its name.
    partial class SymbolLookupViewController
    {
        private const string buttonIcon = "{SymbolLookupViewController.buttonIcon}";
        private const string buttonPostfix = "{SymbolLookupViewController.buttonPostfix}";
        private const string clockButton = "{SymbolLookupViewController.clockButton}";
        private const string connectionPostfix = "{SymbolLookupViewController.connectionPostfix}";
        private const string textboxPostfix = "{SymbolLookupViewController.textboxPostfix}";
    }
}
