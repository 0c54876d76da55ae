namespace TradingPlatform.PresentationLayer.Plugins.CustomActions;

/// <summary>Which symbols a cancel action cancels the orders of: all, the current one (of the alert), or a chosen one.</summary>
public enum SymbolFilterType
{
    All = 0,
    Current = 1,
    Symbol = 2,
}
