/*
 * Holds a quick-button operation together with a numeric value.
 */
namespace OrderEntryPanel.ViewControllers.QuickButtons;

internal class QuickButtonAction
{
    public QuickButtonOperation Operation { get; set; }
    
    public double Value { get; set; }
}
