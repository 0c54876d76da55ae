namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemViewControllers;

// Absent from the repository: the Ixvevio level list's template name (a hidden resource name: a marker).
public partial class SettingItemIxvevioFibonacciLevelOptionsViewController
{
    private const string FibonacciGoldenRatioLevels = "{FibonacciGoldenRatioLevels}";
}
