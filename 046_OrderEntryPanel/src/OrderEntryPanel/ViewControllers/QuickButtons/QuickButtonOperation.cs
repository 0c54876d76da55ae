/*
 * Quick button operations: set, clear, add, deduct, multiply or divide a value.
 */
namespace OrderEntryPanel.ViewControllers.QuickButtons;

public enum QuickButtonOperation
{
    SetValue,
    Clear,
    Add,
    Deduct,
    Multiply,
    Divide
}
