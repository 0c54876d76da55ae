namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

/// <summary>A view controller as its users see it (046's order entry listens to its Visible changes by this name).</summary>
public interface IViewController
{
    bool Visible { get; set; }
}

public partial class ViewController : IViewController
{
}
