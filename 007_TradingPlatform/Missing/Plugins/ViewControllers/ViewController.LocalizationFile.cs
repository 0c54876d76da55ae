namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    // Named by the expression container editor: the localisation group its texts are looked up in; none set,
    // the common group.
    public partial class ViewController
    {
        protected string LocalizationFile { get; set; }
    }
}
