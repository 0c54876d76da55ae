/*
 * Constants for the price action controller: class names for close and drop states, a zero string,
 * and element ids for its containers, buttons, counters, sides and toolbar.
 */
namespace PriceActionPlugin.PriceActionControler;

internal static class CLASS
{
    public const string CLOSE = "close";
    public const string DROP_UP = "dropUp";
    public const string DROP_DOWN = "dropDown";
}

internal static class Const
{
    public const string ZERO_STRING = "0";
}

internal static class ID
{
    /// <summary>
    /// The same text as ID.PARENT in the instrument controller constants.
    /// </summary>
    public const string INSTRUMENTS_CONTAINER = "instrumentsContainer";

    public const string COLLAPSE_BUTTON = "collapse";
    /// <summary>
    /// The collapse button's id with a ":icon" suffix.
    /// </summary>
    public const string COLLAPSE_ICON = "collapse:icon";

    public const string ADD_SYMBOLS_BUTTON = "addSymbols";
    public const string ADD_PATTERN_BUTTON = "addPattern";

    public const string START_BUTTON = "start";
    public const string STOP_BUTTON = "stop";

    public const string INSTRUMENTS_COUNT = "instrumentsCount";
    public const string RENDER_TABLE = "renderTable";

    public const string RESULTS_COUNT = "resultsCount";

    public const string LEFT_SIDE = "leftSide";
    public const string RIGHT_SIDE = "rightSide";

    public const string TOOL_BAR = "toolBar";

}
