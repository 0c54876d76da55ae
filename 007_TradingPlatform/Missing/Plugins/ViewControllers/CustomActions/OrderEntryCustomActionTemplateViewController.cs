namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions
{
    // Names (template name, HTML ids) the class uses and the repository lacks: each is a marker made from its name.
    partial class OrderEntryCustomActionTemplateViewController
    {
        private const string strategiesPlace = "{OrderEntryCustomActionTemplateViewController.strategiesPlace}";
        private const string strategyModel = "{OrderEntryCustomActionTemplateViewController.strategyModel}";
    }
}
