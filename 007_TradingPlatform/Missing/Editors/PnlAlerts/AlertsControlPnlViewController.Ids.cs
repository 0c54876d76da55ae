namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers;

/// <summary>
/// The element id suffixes of the P/L alert row's template (absent with the template): markers made from their names.
/// </summary>
partial class AlertsControlPnlViewController
{
    private const string CheckBoxId = "{AlertsControlPnlViewController.CheckBoxId}";
    private const string SymbolLookupId = "{AlertsControlPnlViewController.SymbolLookupId}";
    private const string RadioButtonSwitcherId = "{AlertsControlPnlViewController.RadioButtonSwitcherId}";
    private const string NumericId = "{AlertsControlPnlViewController.NumericId}";
    private const string OpenChart = "{AlertsControlPnlViewController.OpenChart}";
}
