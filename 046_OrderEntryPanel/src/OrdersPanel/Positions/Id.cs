/*
 * Action id strings for the positions panel: breakeven; closing all, negative, positive, long,
 * short, by symbol or selected positions; and flattening one or all.
 */
namespace OrdersPanel.Positions;

public static class Id
{
    public const string BREAKEVEN = "breakeven";
    public const string CLOSE_ALL = "closeAll";
    public const string FLATTEN_ALL = "flattenAll";
    public const string CLOSE_NEGATIVE = "closeNegative";
    public const string CLOSE_POSITIVE = "closePositive";
    /// <summary>
    /// The value is closelong with a lower-case l, so keys keep exactly the case shown.
    /// </summary>
    public const string CLOSE_LONG = "closelong";
    public const string CLOSE_SHORT = "closeShort";
    public const string CLOSE_BY_SYMBOL = "closebySymbol";
    public const string CLOSE_SELECTED = "closeSelected";
    public const string FLATTEN = "flatten";
}
