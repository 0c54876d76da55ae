namespace TradingPlatform.PresentationLayer.Plugins.CustomActions;

/// <summary>Which symbols an action acts on: the one of its alert, a chosen one, or all.</summary>
public enum CustomActionFilterType
{
    CurrentSymbol,
    SpecificSymbol,
    Universal,
}
