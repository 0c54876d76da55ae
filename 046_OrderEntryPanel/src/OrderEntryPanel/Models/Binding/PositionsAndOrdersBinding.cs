/*
 * String keys for a positions and orders view: visibility, alignment, background color, font, pnl
 * value, color and visibility, position info and its color, and order colors and quantities per
 * side.
 */
namespace OrderEntryPanel.Models.Binding;

internal static class PositionsAndOrdersBinding
{
    public const string ORDERS_VISIBLE = "showOrders";
    /// <summary>
    /// Holds showPositions, which differs from the constant name's wording.
    /// </summary>
    public const string POSTITION_INFO_VISIBLE = "showPositions";
    public const string ALIGNMENT = "alignment";
    public const string BACKGROUND_COLOR = "backgroundColor";
    public const string FONT = "font";
    public const string PNL = "pnlValue";
    public const string PNL_COLOR = "pnlColor";
    public const string PNL_VISIBLE = "pnlVisible";
    public const string POSTITION_INFO = "positionInfo";
    public const string POSTITION_INFO_COLOR = "positionColor";
    public const string BUY_ORDER_COLOR = "buyOrderColor";
    /// <summary>
    /// The value is spelled sellOrderCollor, so a key typed by hand must copy it exactly.
    /// </summary>
    public const string SELL_ORDER_COLOR = "sellOrderCollor";
    public const string BUY_ORDER_QUANTITY = "buyOrderQuantity";
    public const string SELL_ORDER_QUANTITY = "sellOrderQuantity";
}
